Imports System.IO
Imports GRV11

''' <summary>
''' The program's start: a borderless window over the whole screen that steps and draws the
''' current screen. Each level opened from the carousel is kept as the function that builds it
''' and the action that takes its choice, so that a level that has faded out is built anew when
''' the program returns to it.
''' </summary>
Public Class Form1
    Inherits Form

    Private gr As GR
    Private WithEvents reloj As New Timer
    Private cronometro As New Diagnostics.Stopwatch
    Private milisegundos As Long = 0
    ' True while a key or a tick is handled: a message box's modal loop inside either fires the
    ' timer again, and that tick would wait on the playlist that the first one holds.
    Private ocupado As Boolean = False

    Friend pantalla As Pantalla
    Friend playlist As New Playlist
    Private calesita As New Calesita
    Private biblioteca As New MusicLibrary

    Private niveles As New List(Of Func(Of Pantalla))
    Private elecciones As New List(Of Action(Of Integer))

    Private Shared extensiones_fotos() As String = {".jpg", ".jpeg", ".png", ".bmp", ".gif"}

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        carpetas_musica = My.Settings.Musica
        carpetas_fotos = My.Settings.Fotos
        carpetas_videoclips = My.Settings.Videoclips
        carpetas_peliculas = My.Settings.Peliculas
        CargarIdioma(My.Settings.Idioma)

        ' The desktop is captured before the window covers it; the carousel's intro flies out of it.
        Dim escritorio As New Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)
        Graphics.FromImage(escritorio).CopyFromScreen(Screen.PrimaryScreen.Bounds.Location, Point.Empty, escritorio.Size)

        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Bounds = Screen.PrimaryScreen.Bounds
        gr = New GR(Me)
        gr.glEnable(GR.GL_TEXTURE_2D)
        gr.glEnable(GR.GL_BLEND)
        gr.glBlendFunc(GR.GL_SRC_ALPHA, GR.GL_ONE_MINUS_SRC_ALPHA)

        calesita.Agregar(_T("Musica"), iconos_musica)
        calesita.Agregar(_T("Fotos"), iconos_fotos)
        calesita.Agregar(_T("Videoclips"), iconos_videoclips)
        calesita.Agregar(_T("Peliculas"), iconos_peliculas)
        calesita.UsarEscritorio(escritorio)
        niveles.Add(Function() calesita)
        elecciones.Add(AddressOf AbrirSeccion)
        ' No FadeIn the first time, so that the intro plays.
        pantalla = calesita
        pantalla.Precargar(gr)

        cronometro.Start()
        reloj.Interval = 10
        reloj.Start()
    End Sub

    ''' <summary>
    ''' The screens step once for each millisecond gone, then draw once.
    ''' </summary>
    Private Sub reloj_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles reloj.Tick
        If ocupado Then Exit Sub
        ocupado = True
        While milisegundos < cronometro.ElapsedMilliseconds
            pantalla.Animar()
            milisegundos += 1
        End While
        ' The carousel draws over the frame without clearing it.
        gr.glClear(GR.GL_COLOR_BUFFER_BIT)
        pantalla.Pintar(gr, ClientSize.Width, ClientSize.Height)
        gr.SwapBuffers()
        If pantalla.FadeOutFinished Then Seguir()
        ocupado = False
    End Sub

    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ocupado = True
        Select Case e.KeyCode
            Case Keys.Up : pantalla.Entrada(kEntradas.kUp)
            Case Keys.Down : pantalla.Entrada(kEntradas.kDown)
            Case Keys.Left : pantalla.Entrada(kEntradas.kLeft)
            Case Keys.Right : pantalla.Entrada(kEntradas.kRight)
            Case Keys.Enter : pantalla.Entrada(kEntradas.kOk)
            Case Keys.Space : pantalla.Entrada(kEntradas.kPlay)
            Case Keys.Back : pantalla.Entrada(kEntradas.kBack)
            Case Keys.Escape : pantalla.Entrada(kEntradas.kCancel)
            Case Keys.PageUp : pantalla.Entrada(kEntradas.kReverse)
            Case Keys.PageDown : pantalla.Entrada(kEntradas.kForward)
        End Select
        ocupado = False
    End Sub

    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        reloj.Stop()
        playlist.NosFuimos()
        bass.Free()
        If vlc IsNot Nothing Then vlc.Free()
    End Sub

    ''' <summary>
    ''' -1 goes back one level and -1000 back to the carousel; the carousel's -1000 closes the
    ''' program. Any other value is the row chosen on the current level.
    ''' </summary>
    Private Sub Seguir()
        Dim seleccion As Integer = pantalla.Seleccion
        If seleccion = -1000 And niveles.Count = 1 Then
            Close()
        ElseIf seleccion = -1000 Then
            Volver(1)
        ElseIf seleccion < 0 Then
            Volver(niveles.Count - 1)
        Else
            elecciones(elecciones.Count - 1)(seleccion)
        End If
    End Sub

    Private Sub Volver(ByVal nivel As Integer)
        niveles.RemoveRange(nivel, niveles.Count - nivel)
        elecciones.RemoveRange(nivel, elecciones.Count - nivel)
        Mostrar(niveles(nivel - 1)())
    End Sub

    Private Sub Abrir(ByVal crear As Func(Of Pantalla), ByVal elegir As Action(Of Integer))
        niveles.Add(crear)
        elecciones.Add(elegir)
        Mostrar(crear())
    End Sub

    Private Sub Mostrar(ByVal nueva As Pantalla)
        pantalla = nueva
        pantalla.Precargar(gr)
        pantalla.FadeIn()
    End Sub

    ''' <summary>
    ''' A list with one row per text; with covers, row i shows the picture at portadas(i).
    ''' </summary>
    Private Function Lista(ByVal titulo As String, ByVal icono As String, ByVal filas As List(Of String), Optional ByVal portadas As List(Of String) = Nothing) As Pasamanos
        Dim nueva As New Pasamanos(titulo, icono, If(portadas Is Nothing, Nothing, icono))
        For Each fila As String In filas
            nueva.Agregar(fila)
        Next
        If portadas IsNot Nothing Then nueva.SetPreviewProvider(New Portadas(portadas))
        Return nueva
    End Function

    ''' <summary>
    ''' Takes a row of filas; a row past its end (Pasamanos gives row 0 on an empty list) opens
    ''' nothing, and the level is built again.
    ''' </summary>
    Private Function Elegir(ByVal filas As ICollection, ByVal accion As Action(Of Integer)) As Action(Of Integer)
        Return Sub(fila) If fila < filas.Count Then accion(fila) Else Volver(niveles.Count)
    End Function

    ''' <summary>
    ''' The files of a folder in name order; with extensions, only those.
    ''' </summary>
    Private Function Archivos(ByVal carpeta As String, ByVal ParamArray extensiones() As String) As List(Of String)
        Dim encontrados As New List(Of String)
        For Each archivo As String In Directory.GetFiles(carpeta)
            If extensiones.Length = 0 OrElse Array.IndexOf(extensiones, Path.GetExtension(archivo).ToLower) >= 0 Then encontrados.Add(archivo)
        Next
        encontrados.Sort()
        Return encontrados
    End Function

    Private Sub AbrirSeccion(ByVal seccion As Integer)
        Select Case seccion
            Case 0
                Abrir(Function() Lista(_T("Musica"), iconos_musica, New List(Of String) From {_T("Artistas"), _T("Albumes"), _T("Temas"), _T("Al azar"), _T("Listas")}), AddressOf AbrirMusica)
            Case 1
                Dim carpetas As New List(Of String)
                Dim primeras As New List(Of String)
                Dim todas As New List(Of String)(Directory.GetDirectories(carpetas_fotos))
                todas.Sort()
                For Each carpeta As String In todas
                    Dim fotos As List(Of String) = Archivos(carpeta, extensiones_fotos)
                    If fotos.Count > 0 Then
                        carpetas.Add(carpeta)
                        primeras.Add(fotos(0))
                    End If
                Next
                Abrir(Function() Lista(_T("Fotos"), iconos_fotos, carpetas.ConvertAll(AddressOf Path.GetFileName), primeras), Elegir(carpetas, Sub(fila) AbrirPresentacion(carpetas(fila))))
            Case 2
                AbrirVideos(_T("Videoclips"), iconos_videoclips, carpetas_videoclips)
            Case 3
                AbrirVideos(_T("Peliculas"), iconos_peliculas, carpetas_peliculas)
        End Select
    End Sub

    Private Sub AbrirMusica(ByVal fila As Integer)
        Select Case fila
            Case 0
                Abrir(Function() Lista(_T("Artistas"), iconos_musica, biblioteca.Artists.ConvertAll(Function(artista) artista.Name)), Elegir(biblioteca.Artists, Sub(elegido) AbrirAlbumes(biblioteca.Artists(elegido).Name, biblioteca.Artists(elegido).Albums)))
            Case 1
                AbrirAlbumes(_T("Albumes"), biblioteca.Albums)
            Case 2
                AbrirTemas(_T("Temas"), biblioteca.Songs)
            Case 3
                If biblioteca.Songs.Count = 0 Then Volver(niveles.Count) : Exit Sub
                playlist.UsarEstosTemas(biblioteca.Songs.ConvertAll(Function(tema) tema.Path))
                playlist.PonerAlAzar()
                AbrirReproductor()
            Case 4
                Dim listas As List(Of String) = Archivos(carpetas_musica, ".m3u", ".pls")
                Abrir(Function() Lista(_T("Listas"), iconos_musica, listas.ConvertAll(AddressOf Path.GetFileNameWithoutExtension)), Elegir(listas, Sub(elegida) AbrirListaDeTemas(listas(elegida))))
        End Select
    End Sub

    Private Sub AbrirAlbumes(ByVal titulo As String, ByVal albumes As List(Of Album))
        Abrir(Function() Lista(titulo, iconos_musica, albumes.ConvertAll(Function(album) album.Title), albumes.ConvertAll(Function(album) Path.Combine(album.album_path, "folder.jpg"))), _
              Elegir(albumes, Sub(elegido) AbrirTemas(albumes(elegido).Title, albumes(elegido).Songs)))
    End Sub

    Private Sub AbrirTemas(ByVal titulo As String, ByVal temas As List(Of Song))
        Abrir(Function() Lista(titulo, iconos_musica, temas.ConvertAll(Function(tema) tema.Title)), Elegir(temas, Sub(elegido) Reproducir(temas.ConvertAll(Function(tema) tema.Path), elegido)))
    End Sub

    Private Sub AbrirListaDeTemas(ByVal archivo As String)
        Dim lista_de_temas As PlaylistFile
        If Path.GetExtension(archivo).ToLower = ".pls" Then
            lista_de_temas = New PlaylistFilePLS
        Else
            lista_de_temas = New PlaylistFileM3U
        End If
        lista_de_temas.LoadFromFile(archivo)
        If lista_de_temas.Temas.Count = 0 Then Volver(niveles.Count) : Exit Sub
        Reproducir(lista_de_temas.Temas, 0)
    End Sub

    Private Sub Reproducir(ByVal temas As List(Of String), ByVal tema As Integer)
        playlist.UsarEstosTemas(temas)
        playlist.PonerTema(tema)
        AbrirReproductor()
    End Sub

    Private Sub AbrirReproductor()
        Abrir(Function() New ReproductorMusica(playlist), Nothing)
    End Sub

    Private Sub AbrirPresentacion(ByVal carpeta As String)
        Abrir(Function()
                  Dim presentacion As New Presentacion
                  For Each foto As String In Archivos(carpeta, extensiones_fotos)
                      presentacion.Agregar(foto)
                  Next
                  Return presentacion
              End Function, Nothing)
    End Sub

    Private Sub AbrirVideos(ByVal titulo As String, ByVal icono As String, ByVal carpeta As String)
        Abrir(Function()
                  Dim videos As New PasaVideos(titulo, icono)
                  For Each video As String In Archivos(carpeta)
                      videos.Agregar(Path.GetFileNameWithoutExtension(video), video)
                  Next
                  Return videos
              End Function, Nothing)
    End Sub
End Class
