''' <summary>
''' Checks the carousel's movement, entering and leaving a section, closing on Escape, and that a
''' key handler running the message loop does not step the screen. All cases go through Programa,
''' and Cerrar always runs in Finally. PantallaConCaja replaces the live screen so its step counter
''' can be read around a key press.
''' </summary>
Public Class InicioTests
    <Fact>
    Sub LaCalesitaGiraVuelveDeUnaSeccionYEscapeCierraElPrograma()
        Dim programa As New Programa
        Try
            Assert.IsType(Of Calesita)(programa.pantalla)
            ' From 0, Left gives 1 and then two Rights give 3. Left and Right move one entry in
            ' opposite directions.
            programa.Pulsar(Keys.Left)
            Assert.Equal(1, programa.pantalla.Seleccion)
            programa.Pulsar(Keys.Right)
            programa.Pulsar(Keys.Right)
            Assert.Equal(3, programa.pantalla.Seleccion)

            ' Backspace leaves the section and the carousel fades in again on the same entry.
            carpetas_peliculas = CarpetaNueva()
            programa.Pulsar(Keys.Enter, True)
            Assert.IsType(Of PasaVideos)(programa.pantalla)
            programa.Pulsar(Keys.Back, True)
            Assert.IsType(Of Calesita)(programa.pantalla)
            Assert.Equal(3, programa.pantalla.Seleccion)

            ' The key does not change screens; the window closes, so the wait is on IsDisposed
            ' instead.
            programa.Pulsar(Keys.Escape)
            Assert.True(Esperar(Function() programa.IsDisposed, 2000))
            ' Closing freed BASS: nothing plays any more.
            Dim tema As String = Path.Combine(CarpetaNueva(), "tema.wav")
            EscribirWav(tema, 100)
            ' After closing, Play returns False. Cerrar then puts a new BASS back for the next
            ' case.
            Assert.False(Utilidades.bass.Play(tema))
        Finally
            programa.Cerrar()
        End Try
    End Sub

    ''' <summary>
    ''' A screen whose key runs the message loop for a while, as a message box does.
    ''' </summary>
    Class PantallaConCaja
        Inherits Pantalla
        ''' <summary>
        ''' Counts Animar calls, so the case can see when the program steps this screen.
        ''' </summary>
        Public pasos As Integer = 0
        ''' <summary>
        ''' Starts at -1, so a 0 after the key means the key was handled with no steps, not that it
        ''' was never handled.
        ''' </summary>
        Public pasos_durante_la_tecla As Integer = -1

        ''' <summary>
        ''' Esperar pumps messages for 200 ms, so the window's timer keeps ticking during the key.
        ''' Any step taken in that time shows up as a nonzero difference.
        ''' </summary>
        Public Overrides Sub Entrada(ByVal entrada As kEntradas)
            Dim antes As Integer = pasos
            Esperar(200)
            pasos_durante_la_tecla = pasos - antes
        End Sub

        Public Overrides Sub Animar()
            pasos += 1
        End Sub

        Public Overrides Sub FadeIn()
        End Sub
        Public Overrides Sub FadeOut()
        End Sub
        Public Overrides Sub Precargar(ByVal gr As GRV11.GR)
        End Sub
        Public Overrides Sub Pintar(ByVal gr As GRV11.GR, ByVal gr_width As Integer, ByVal gr_height As Integer)
        End Sub
        ''' <summary>
        ''' Always False, so the program never leaves this screen on its own.
        ''' </summary>
        Public Overrides Function FadeOutFinished() As Boolean
            Return False
        End Function
        Public Overrides Function Seleccion() As Integer
            Return 0
        End Function
    End Class

    <Fact>
    Sub NingunPasoCorreMientrasSeAtiendeUnaTecla()
        Dim programa As New Programa
        Try
            Dim caja As New PantallaConCaja
            ' The screen is swapped in directly, after the intro has already passed.
            programa.pantalla = caja
            programa.Pulsar(Keys.Down)
            Assert.Equal(0, caja.pasos_durante_la_tecla)
            ' Once the key is handled, the screen steps again for the time it missed.
            Assert.True(Esperar(Function() caja.pasos >= 200, 1000))
        Finally
            programa.Cerrar()
        End Try
    End Sub

    <Fact>
    Sub EscapeVuelveALaCalesitaDesdeCualquierNivel()
        Dim musica As String = CarpetaNueva()
        EscribirWav(Path.Combine(musica, "Artista", "Album", "01 - Uno.wav"), 1000)
        Dim programa As New Programa
        Try
            carpetas_musica = musica
            ' Three Enters go from the carousel to the music menu and two lists below it. A single
            ' Escape then returns straight to the carousel.
            programa.Pulsar(Keys.Enter, True)
            programa.Pulsar(Keys.Enter, True)
            programa.Pulsar(Keys.Enter, True)
            Assert.IsType(Of Pasamanos)(programa.pantalla)
            programa.Pulsar(Keys.Escape, True)
            Assert.IsType(Of Calesita)(programa.pantalla)
        Finally
            programa.Cerrar()
        End Try
    End Sub
End Class
