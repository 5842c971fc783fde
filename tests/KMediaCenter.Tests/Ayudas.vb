''' <summary>
''' What the tests share: folders of generated media, and the program's window with keys pressed
''' as a user would while its timer runs.
''' </summary>
Module Ayudas
    Function CarpetaNueva() As String
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), "kmc-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(carpeta)
        Return carpeta
    End Function

    ''' <summary>
    ''' A silent 16-bit stereo PCM WAV file.
    ''' </summary>
    Sub EscribirWav(ByVal archivo As String, ByVal milisegundos As Integer, Optional ByVal frecuencia As Integer = 44100)
        Directory.CreateDirectory(Path.GetDirectoryName(archivo))
        Dim datos As Integer = (frecuencia * milisegundos \ 1000) * 4
        Using w As New BinaryWriter(File.Create(archivo))
            w.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            w.Write(36 + datos)
            w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            w.Write(16)
            w.Write(CShort(1))
            w.Write(CShort(2))
            w.Write(frecuencia)
            w.Write(frecuencia * 4)
            w.Write(CShort(4))
            w.Write(CShort(16))
            w.Write(Text.Encoding.ASCII.GetBytes("data"))
            w.Write(datos)
            w.Write(New Byte(datos - 1) {})
        End Using
    End Sub

    Sub EscribirFoto(ByVal archivo As String, ByVal ancho As Integer, ByVal alto As Integer)
        Directory.CreateDirectory(Path.GetDirectoryName(archivo))
        Using foto As New Bitmap(ancho, alto)
            Graphics.FromImage(foto).Clear(Color.Orange)
            foto.Save(archivo, Imaging.ImageFormat.Jpeg)
        End Using
    End Sub

    ''' <summary>
    ''' A test-pattern clip made by ffmpeg.
    ''' </summary>
    Sub EscribirClip(ByVal archivo As String, ByVal tamano As String, ByVal segundos As Integer)
        Directory.CreateDirectory(Path.GetDirectoryName(archivo))
        Dim ffmpeg As Process = Process.Start(New ProcessStartInfo("ffmpeg", String.Format("-loglevel error -y -f lavfi -i testsrc=size={0}:rate=25:duration={1} -pix_fmt yuv420p ""{2}""", tamano, segundos, archivo)) With {.UseShellExecute = False})
        ffmpeg.WaitForExit()
    End Sub

    ''' <summary>
    ''' Runs the window's timer until the condition holds or the time is up.
    ''' </summary>
    Function Esperar(ByVal condicion As Func(Of Boolean), ByVal milisegundos As Integer) As Boolean
        Dim reloj As Stopwatch = Stopwatch.StartNew
        While Not condicion() And reloj.ElapsedMilliseconds < milisegundos
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
        Return condicion()
    End Function

    Sub Esperar(ByVal milisegundos As Integer)
        Esperar(Function() False, milisegundos)
    End Sub

    ''' <summary>
    ''' A window with a GL context, for the screens driven without the program's start.
    ''' </summary>
    Function NuevoGR() As GRV11.GR
        Dim ventana As New Form With {.Size = New Size(640, 360)}
        ventana.Show()
        Return New GRV11.GR(ventana)
    End Function
End Module

''' <summary>
''' The program's start, shown, past its intro, with keys pressed through its own KeyDown.
''' </summary>
Class Programa
    Inherits Form1

    Sub New()
        Show()
        Esperar(1400)
    End Sub

    ''' <summary>
    ''' With cambia, waits for the screen that the key leads to, and for its fade-in.
    ''' </summary>
    Sub Pulsar(ByVal tecla As Keys, Optional ByVal cambia As Boolean = False)
        Dim antes As Pantalla = pantalla
        OnKeyDown(New KeyEventArgs(tecla))
        If cambia Then
            Assert.True(Esperar(Function() pantalla IsNot antes, 3000), "no screen followed " & tecla.ToString)
            Esperar(300)
        Else
            Esperar(30)
        End If
    End Sub

    ''' <summary>
    ''' Called whatever the test's outcome, so that the playlist's thread ends. Closing frees BASS;
    ''' the next test gets a live one.
    ''' </summary>
    Sub Cerrar()
        If Not IsDisposed Then Close()
        Utilidades.bass = New BASS(0)
    End Sub
End Class
