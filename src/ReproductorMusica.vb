' Shows the playlist's current track as a text texture, a seek bar and an album cover with a
' mirrored reflection, all tinted by a brightness value that fades in and out. Pintar calls
' ActualizarTexturas every frame, and that method rebuilds the textures only when the track's
' names or the cover path change. Animar steps the brightness and the cover crossfade. Entrada
' forwards keys to the Playlist.
Imports GRV11

Public Class ReproductorMusica
    Inherits Pantalla

    ''' <summary>
    ''' Brightness, used as the vertex colour of every quad. At 0.005 per Animar call, a full fade
    ''' takes about 200 calls.
    ''' </summary>
    Private luz As Double = 0
    Private _fadein As Boolean = False
    Private _fadeout As Boolean = False
    Private _fadeoutfinished As Boolean = False

    Private tema_actual As String = ""
    Private album_actual As String = ""
    Private artista_actual As String = ""
    Private tema_textura As GRTexture

    Private pl As Playlist

    Private seekbar_textura As GRTexture
    Private seekpt_textura As GRTexture

    Private tapa_textura As GRTexture = Nothing
    Private tapa_actual As String = ""
    Private tapa_textura_anterior As GRTexture = Nothing
    ''' <summary>
    ''' Cover crossfade progress, from 1 just after a cover change down to 0. At 0.002 per Animar
    ''' call it takes about 500 calls.
    ''' </summary>
    Private tapa_transicion As Double = 1

    Public Sub New(ByVal playlist As Playlist)
        pl = playlist
    End Sub

    Public Overrides Sub Animar()
        If _fadein Then
            If luz < 1 Then
                luz += 5 / 1000
            Else
                _fadein = False
            End If
        End If

        If _fadeout Then
            If luz > 0 Then
                luz -= 5 / 1000
            Else
                _fadeout = False
                _fadeoutfinished = True
            End If
        End If

        If tapa_transicion > 0 Then
            tapa_transicion -= 2 / 1000
        End If
    End Sub

    Public Overrides Sub Entrada(ByVal entrada As kEntradas)
        Select Case entrada
            Case kEntradas.kLeft
                Me.FadeOut()

            Case kEntradas.kUp
                pl.TemaAnterior()

            Case kEntradas.kDown
                pl.TemaSiguiente()

            Case kEntradas.kReverse
                pl.Rewind(5.0)

            Case kEntradas.kForward
                pl.FastForward(5.0)

        End Select

    End Sub

    Public Overrides Sub FadeIn()
        _fadein = True
    End Sub

    Public Overrides Sub FadeOut()
        _fadein = False
        _fadeout = True
    End Sub

    Public Overrides Function FadeOutFinished() As Boolean
        Return _fadeoutfinished
    End Function

    ''' <summary>
    ''' The track path is read as artist folder, album folder, file. A path ending in
    ''' Artista\Album\01 - Tema.mp3 gives tema "Tema", album "Album", artista "Artista" and a cover
    ''' path of Album\folder.jpg.
    ''' </summary>
    Private Sub ActualizarTexturas(ByVal gr As GR)
        Dim tema As String = pl.Tema

        If tema <> "" Then
            Dim album, artista, tema_tapa As String
            album = My.Computer.FileSystem.GetParentPath(tema)
            artista = My.Computer.FileSystem.GetParentPath(album)
            tema_tapa = My.Computer.FileSystem.GetParentPath(tema) + "\folder.jpg"

            tema = NombreDelTema(My.Computer.FileSystem.GetName(tema))
            album = My.Computer.FileSystem.GetName(album)
            artista = My.Computer.FileSystem.GetName(artista)

            If tema <> tema_actual Or album <> album_actual Or artista <> artista_actual Then

                If Not My.Computer.FileSystem.FileExists(tema_tapa) Then
                    tema_tapa = iconos_musica
                End If

                ' Tracks from the same album share a cover, so the cover is reloaded and
                ' crossfaded only when its path changes. The older previous texture is freed
                ' before it is replaced.
                If tapa_actual <> tema_tapa Then
                    tapa_actual = tema_tapa
                    If Not tapa_textura_anterior Is Nothing Then tapa_textura_anterior.DisposeOfTextureAndData(gr)
                    tapa_textura_anterior = tapa_textura

                    tapa_textura = New GRTexture
                    tapa_textura.LoadTextureFromFile(gr, tema_tapa, True)
                    tapa_transicion = 1.0
                End If

                tema_actual = tema
                album_actual = album
                artista_actual = artista

                Dim tema_bitmap As New System.Drawing.Bitmap(512, 128, Imaging.PixelFormat.Format32bppArgb)
                Dim tema_graphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(tema_bitmap)
                tema_graphics.Clear(System.Drawing.Color.Empty)

                tema_graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                tema_graphics.DrawString(tema, New System.Drawing.Font("Trebuchet MS", 32, Drawing.FontStyle.Bold), Drawing.Brushes.White, 0, 0)
                tema_graphics.DrawString(album, New System.Drawing.Font("Trebuchet MS", 24, Drawing.FontStyle.Bold), Drawing.Brushes.White, 0, 48)
                tema_graphics.DrawString(artista, New System.Drawing.Font("Trebuchet MS", 24, Drawing.FontStyle.Bold), Drawing.Brushes.White, 0, 88)

                If Not tema_textura Is Nothing Then tema_textura.DisposeOfTextureAndData(gr)
                tema_textura = New GRTexture
                tema_textura.CreateTextureFromBitmap(gr, tema_bitmap, True)
                tema_graphics.Dispose()
                tema_bitmap.Dispose()

            End If
        Else
            ' With no track, the fade-out is started only once. If brightness is already 0,
            ' finished is reported here without waiting for Animar.
            If Not _fadeout Then
                Me.FadeOut()
                If luz = 0 Then
                    _fadeoutfinished = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the cover centred on (x, y) with a reflection below it. The lower quad runs from the
    ''' cover's bottom edge down half a size and samples the texture from that same edge row to its
    ''' middle. It therefore mirrors the half nearest the edge, fading from a quarter of opacidad to
    ''' transparent.
    ''' </summary>
    Private Sub PintarTapa(ByVal gr As GR, ByVal textura As GRTexture, ByVal x As Double, ByVal y As Double, ByVal size As Double, ByVal opacidad As Double)
        If textura Is Nothing Then Exit Sub
        textura.SetAsActiveTexture(gr)

        gr.glBegin(GR.GL_QUADS)
        gr.glColor4f(luz, luz, luz, 1 / 4 * opacidad)

        gr.glTexCoord2f(0, 0)
        gr.glVertex3f(x - size / 2, y - size / 2, 0)

        gr.glTexCoord2f(1, 0)
        gr.glVertex3f(x + size / 2, y - size / 2, 0)

        gr.glColor4f(luz, luz, luz, 0)

        gr.glTexCoord2f(1, 0.5)
        gr.glVertex3f(x + size / 2, y - size, 0)

        gr.glTexCoord2f(0, 0.5)
        gr.glVertex3f(x - size / 2, y - size, 0)

        gr.glEnd()

        gr.glBegin(GR.GL_QUADS)
        gr.glColor4f(luz, luz, luz, opacidad)

        gr.glTexCoord2f(0, 0)
        gr.glVertex3f(x - size / 2, y - size / 2, 0)

        gr.glTexCoord2f(1, 0)
        gr.glVertex3f(x + size / 2, y - size / 2, 0)

        gr.glTexCoord2f(1, 1)
        gr.glVertex3f(x + size / 2, y + size / 2, 0)

        gr.glTexCoord2f(0, 1)
        gr.glVertex3f(x - size / 2, y + size / 2, 0)

        gr.glEnd()
    End Sub

    Public Overrides Sub Pintar(ByVal gr As GR, ByVal gr_width As Integer, ByVal gr_height As Integer)
        gr.glClearColor(0, 0, 0, 0)
        gr.glClear(GR.GL_COLOR_BUFFER_BIT)

        gr.glMatrixMode(GR.GL_PROJECTION)
        gr.glLoadIdentity()

        gr.glMatrixMode(GR.GL_MODELVIEW)
        gr.glLoadIdentity()

        ' Scaling x by height/width makes one unit the same length on both axes, with y spanning
        ' -1 to 1. At 1920x1080 the scale is 0.5625, so x spans about -1.78 to 1.78.
        gr.glScalef(gr_height / gr_width, 1.0, 1.0)

        Me.ActualizarTexturas(gr)

        gr.glColor4f(luz, luz, luz, 1)

        cuadrangulo(gr, tema_textura, -0.2, 0.225, 1.3, -0.15)

        ' Seek bar
        cuadrangulo(gr, seekbar_textura, 0, -0.25, 1, -0.3125)

        ' Seek cursor
        Dim pos_pl As Integer = pl.Posicion
        Dim total_pl As Integer = pl.Total

        If total_pl <= 0 Then total_pl = 1
        If pos_pl < 0 Then pos_pl = 0
        If pos_pl > total_pl Then pos_pl = total_pl

        ' The cursor is 0.0625 wide, so its left edge reaches at most 0.9375 and its right edge
        ' stops at the bar's end at 1. Position 30 of 120 puts the left edge at 0.234375.
        Dim cF As Double = (pos_pl / total_pl) * 0.9375 ' no desborda!
        cuadrangulo(gr, seekpt_textura, cF, -0.25, cF + 0.0625, -0.3125)

        ' Tapas
        If tapa_transicion > 0 Then
            PintarTapa(gr, tapa_textura_anterior, -0.75, 0.15, 0.35 + 0.35 * tapa_transicion, tapa_transicion)
        End If
        PintarTapa(gr, tapa_textura, -0.75, 0.15, 0.7 + 0.7 * tapa_transicion, 1 - tapa_transicion)
    End Sub

    ''' <summary>
    ''' y2 gets texture v = 0 and y1 gets v = 1, so callers pass the upper edge as y1.
    ''' </summary>
    Sub cuadrangulo(ByVal gr As GR, ByVal textura As GRTexture, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
        If textura Is Nothing Then Exit Sub
        textura.SetAsActiveTexture(gr)

        gr.glBegin(GR.GL_QUADS)

        gr.glTexCoord2f(0, 0)
        gr.glVertex3f(x1, y2, 0)

        gr.glTexCoord2f(1, 0)
        gr.glVertex3f(x2, y2, 0)

        gr.glTexCoord2f(1, 1)
        gr.glVertex3f(x2, y1, 0)

        gr.glTexCoord2f(0, 1)
        gr.glVertex3f(x1, y1, 0)

        gr.glEnd()
    End Sub
    ''' <summary>
    ''' Loads the seek bar images and builds the first track textures. An empty playlist at this
    ''' point marks the screen finished at once.
    ''' </summary>
    Public Overrides Sub Precargar(ByVal gr As GR)
        seekbar_textura = New GRTexture
        seekbar_textura.LoadTextureFromFile(gr, "seekbar.png", True)

        seekpt_textura = New GRTexture
        seekpt_textura.LoadTextureFromFile(gr, "seekpt.png", True)

        Me.ActualizarTexturas(gr)
    End Sub

    Public Overrides Function Seleccion() As Integer
        Return -1
    End Function
End Class
