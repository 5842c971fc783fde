' Runs a menu screen that lists video clips by title beside a live preview played through the vlc
' object, and can zoom that preview to fill the view. Entrada sets the target index and the
' fullscreen target. Animar eases the displayed values toward those targets on each call, and
' Pintar draws from them and starts a clip once the list has settled. ConsumeFrame copies each
' decoded frame into a power-of-two bitmap under frame_sema and flags it, so Pintar, which holds
' the GR context, uploads it as a texture. Pintar draws the textures that Precargar creates, so
' Precargar must run first.
Imports GRV11

Public Class PasaVideos
    Inherits Pantalla
    Implements FrameConsumer

    Private titulo As String
    Private titulo_textura As GRTexture = Nothing
    Private titulo_ancho As Double
    Private icono As String
    Private icono_textura As GRTexture = Nothing
    ''' <summary>
    ''' Brightness from 0 to 1 that scales every drawn color. FadeIn and FadeOut step it by 0.005
    ''' per Animar call, so a full fade takes 200 calls.
    ''' </summary>
    Private luz As Double = 1
    Private _fadein As Boolean = False
    Private _fadeout As Boolean = False
    Private _fadeoutfinished As Boolean = False
    Private volver As Boolean = False
    Private salir As Boolean = False
    Private barra As GRTexture = Nothing
    Private flecha As GRTexture = Nothing

    Private opciones As New List(Of String)
    Private videos As New List(Of String)

    ''' <summary>
    ''' opcion is the fractional position on screen and trails nueva_opcion, the index the user
    ''' chose. Rows, the bar and the arrows are drawn from opcion; Seleccion and playback use
    ''' nueva_opcion.
    ''' </summary>
    Private opcion As Double = 0
    Private nueva_opcion As Double = 0
    Private tc As New TextoCache
    ''' <summary>
    ''' Fullscreen transition: Entrada sets PosicionFinal to 0 or 1, Animar calls Paso, and Pintar
    ''' reads Posicion, where 0 shows the menu and 1 the full view.
    ''' </summary>
    Private pantallacompleta As New MovimientoInercial(0, 0.000003)
    Private reproducir As Boolean = False

    ''' <summary>
    ''' ConsumeFrame writes these frame fields under frame_sema. frame_s and frame_t are the
    ''' fractions of the texture that the picture fills.
    ''' </summary>
    Private frame_bmp As Bitmap
    Private frame_texture As GRTexture = Nothing
    Private frame_sema As New Threading.Semaphore(1, 1)
    Private frame_update As Boolean = False
    Private frame_aspect As Single = 1
    Private frame_s, frame_t As Single
    Private play_timeout As Integer = 4000

    Public MostrarFlechas As Boolean = True

    Public Overrides Sub Animar()
        If _fadein Then
            If luz < 1 Then
                luz += 0.005
            Else
                _fadein = False
            End If
        End If

        If _fadeout Then
            If luz > 0 Then
                luz -= 0.005
            Else
                ' Playback stops only once the screen is fully dark; after that, FadeOutFinished
                ' reports True.
                StopVLC()
                _fadeout = False
                _fadeoutfinished = True
            End If
        End If

        ' Exponential easing: opcion covers 1% of the remaining gap on each call. After a one-step
        ' move it comes within 0.01 of the target in about 459 calls (0.99^459 < 0.01), and that
        ' is when Pintar starts the new clip.
        opcion = opcion * 0.99 + nueva_opcion * 0.01
        pantallacompleta.Paso()

        ' play_timeout counts Animar calls without playback: 4000 at first, 500 once playback has
        ' been seen. At zero it sends kRight through Entrada, moving to the next clip, and rearms at
        ' 4000.
        If vlc.isPlaying = True Then
            play_timeout = 500
        Else
            If play_timeout > 0 Then
                play_timeout -= 1
            Else
                play_timeout = 4000
                Entrada(kEntradas.kRight)
            End If
        End If

    End Sub

    Public Overrides Sub Entrada(ByVal entrada As kEntradas)
        Select Case entrada
            Case kEntradas.kBack
                ' Back first leaves fullscreen. Only from the list view does it fade out and make
                ' Seleccion return -1.
                If pantallacompleta.PosicionFinal = 1 Then
                    pantallacompleta.PosicionFinal = 0
                Else
                    FadeOut()
                    volver = True
                End If
            Case kEntradas.kCancel
                ' Cancel fades out and makes Seleccion return -1000.
                FadeOut()
                salir = True
            Case kEntradas.kLeft
                ' Moves are clamped to 0..Count-1. Each move flags reproducir so Pintar starts the
                ' new clip once the list stops moving. A press at either end changes nothing.
                If nueva_opcion > 0 Then
                    nueva_opcion -= 1
                    reproducir = True
                End If
            Case kEntradas.kRight
                If nueva_opcion < (opciones.Count - 1) Then
                    nueva_opcion += 1
                    reproducir = True
                End If
            Case kEntradas.kOk, kEntradas.kPlay
                pantallacompleta.PosicionFinal = 1 - pantallacompleta.PosicionFinal
        End Select
    End Sub

    Public Overrides Sub FadeIn()
        luz = 0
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
    ''' Draws textura on an axis-aligned quad with texture row 1 at y1 and row 0 at y2. Callers pass
    ''' the upper y as y1.
    ''' </summary>
    Private Sub cuadrangulo(ByVal gr As GR, ByVal textura As GRTexture, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
        textura.SetAsActiveTexture(gr)

        gr.glBegin(gr.GL_QUADS)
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

    Public Overrides Sub Pintar(ByVal gr As GR, ByVal gr_width As Integer, ByVal gr_height As Integer)
        Dim desplazamiento_de_opciones As Double
        Dim alpha As Double
        Dim k As Double

        ' Playback waits until the animation is within 0.01 of the chosen index, so scrolling
        ' quickly past several rows starts only the last clip. Entries that are directories are
        ' never played.
        If reproducir And Math.Abs(nueva_opcion - opcion) < 0.01 Then
            reproducir = False
            If My.Computer.FileSystem.DirectoryExists(videos.Item(nueva_opcion)) = False Then
                StopVLC()
                vlc.addTarget(videos.Item(nueva_opcion))
                vlc.play()
            End If
        End If

        tc.Limpiar(gr)
        gr.glMatrixMode(gr.GL_PROJECTION)
        gr.glLoadIdentity()

        gr.glMatrixMode(gr.GL_MODELVIEW)
        gr.glLoadIdentity()
        ' Scaling x by height/width makes one unit equally long on both axes, so the 2D layout
        ' keeps its shape in any window.
        gr.glScalef(gr_height / gr_width, 1, 1)
        gr.glClearColor(0, 0, 0, 0)
        gr.glClear(gr.GL_COLOR_BUFFER_BIT)

        ' Keeps the highlighted row fifth of nine visible rows, clamped at both ends. With 20
        ' entries, opcion 10 gives 6, opcion 2 gives 0, and opcion 18 gives 14, which is cut to
        ' 11. The upper clamp runs first, so with fewer than nine entries the negative result ends
        ' at 0.
        desplazamiento_de_opciones = opcion - 4
        If desplazamiento_de_opciones > (opciones.Count - 9) Then
            desplazamiento_de_opciones = opciones.Count - 9
        End If
        If desplazamiento_de_opciones < 0 Then
            desplazamiento_de_opciones = 0
        End If

        ' Draws the frame as a dim backdrop (5% of luz) over y 0 to 1, using the texture band from
        ' frame_t/2 to frame_t. A strip below, down to y -0.1, fades it to black.
        If Not frame_texture Is Nothing Then
            frame_texture.SetAsActiveTexture(gr)
            gr.glBegin(gr.GL_QUADS)
            gr.glColor4f(0.05 * luz, 0.05 * luz, 0.05 * luz, 1)
            gr.glTexCoord2f(0, frame_t / 2)
            gr.glVertex3f(-frame_aspect, 0, 0)
            gr.glTexCoord2f(frame_s, frame_t / 2)
            gr.glVertex3f(frame_aspect, 0, 0)
            gr.glTexCoord2f(frame_s, frame_t)
            gr.glVertex3f(frame_aspect, 1, 0)
            gr.glTexCoord2f(0, frame_t)
            gr.glVertex3f(-frame_aspect, 1, 0)
            gr.glEnd()
            gr.glBegin(gr.GL_QUADS)
            gr.glColor4f(0.05 * luz, 0.05 * luz, 0.05 * luz, 1)
            gr.glTexCoord2f(0, frame_t / 2)
            gr.glVertex3f(-frame_aspect, 0, 0)
            gr.glTexCoord2f(frame_s, frame_t / 2)
            gr.glVertex3f(frame_aspect, 0, 0)
            gr.glColor4f(0, 0, 0, 1)
            gr.glTexCoord2f(frame_s, frame_t * 0.45)
            gr.glVertex3f(frame_aspect, -0.1, 0)
            gr.glTexCoord2f(0, frame_t * 0.45)
            gr.glVertex3f(-frame_aspect, -0.1, 0)
            gr.glEnd()
        End If

        gr.glColor4f(1, 1, 1, luz * (1 - pantallacompleta.Posicion))
        ' Each row is 0.15 high, and the top row of the window spans y 0.6 to 0.45. The bar uses
        ' opcion instead of a row index, so it slides between rows while opcion eases.
        cuadrangulo(gr, barra, 0, desplazamiento_de_opciones * 0.15 + 0.6 - opcion * 0.15, 1.3, desplazamiento_de_opciones * 0.15 + 0.45 - opcion * 0.15)

        For i As Integer = 0 To opciones.Count - 1
            alpha = 1
            ' Rows just outside the nine-row window stay partly visible and fade. An offset of
            ' -0.3 gives alpha 0.7, and 8.3 gives 1 - 0.3 = 0.7, because Mod binds before the
            ' subtraction.
            If i - desplazamiento_de_opciones > -0.999 And i - desplazamiento_de_opciones < 8.999 Then
                If i - desplazamiento_de_opciones < 0 Then
                    alpha = 1 - Math.Abs(i - desplazamiento_de_opciones)
                End If
                If i - desplazamiento_de_opciones > 8 Then
                    alpha = 1 - Math.Abs(i - desplazamiento_de_opciones) Mod 1
                End If
                gr.glColor4f(alpha, alpha, alpha, luz * (1 - pantallacompleta.Posicion))
                cuadrangulo(gr, tc.Texto(gr, opciones.Item(i)), 0.05, desplazamiento_de_opciones * 0.15 + 0.6 - i * 0.15, 1.25, desplazamiento_de_opciones * 0.15 + 0.45 - i * 0.15)
                If MostrarFlechas Then
                    ' Arrow brightness is 1 on the row under opcion and falls linearly to 0.5 at
                    ' one row away and beyond. It is then scaled by the row's fade.
                    k = Math.Max(1 - Math.Abs(i - opcion), 0) * 0.5 + 0.5
                    k = k * alpha
                    gr.glColor4f(k, k, k, luz * (1 - pantallacompleta.Posicion))
                    cuadrangulo(gr, flecha, 1.17, desplazamiento_de_opciones * 0.15 + 0.57 - i * 0.15, 1.26, desplazamiento_de_opciones * 0.15 + 0.48 - i * 0.15)
                End If

            End If
        Next

        ' The upload happens here because it needs gr, and the semaphore keeps ConsumeFrame from
        ' rewriting frame_bmp during it. The first frame creates the texture and later frames
        ' update it. PintarVideo below uses the new picture at once, while the backdrop above
        ' shows it on the next call.
        If frame_update Then
            frame_sema.WaitOne()
            frame_update = False
            If frame_texture Is Nothing Then
                frame_texture = New GRTexture()
                frame_texture.CreateTextureFromBitmap(gr, frame_bmp, False)
            Else
                frame_texture.UpdateTextureWithBitmapData(gr, frame_bmp)
            End If
            frame_sema.Release()
        End If

        gr.glColor4f(1, 1, 1, luz * (1 - pantallacompleta.Posicion))
        ' The title quad spans x -0.5 to 1.5, which is 2 units for 512 pixels, with the text
        ' centred at 0.5, so the text starts at 0.5 - titulo_ancho/512. The icon is 0.25 wide and
        ' ends 0.025 left of that edge: a 256-pixel title starts at 0 and puts the icon from
        ' -0.275 to -0.025.
        cuadrangulo(gr, titulo_textura, -0.5, 0.9, 1.5, 0.65)
        cuadrangulo(gr, icono_textura, 0.5 - titulo_ancho / 512 - 0.275, 0.9, 0.5 - titulo_ancho / 512 - 0.025, 0.65)

        PintarVideo(gr, gr_width / gr_height, frame_texture, frame_aspect, pantallacompleta.Posicion, luz)
    End Sub

    ''' <summary>
    ''' Draws the video in perspective with its own projection and modelview matrices, pushed and
    ''' popped so the 2D matrices are restored afterwards. At transicion 0 the panel sits 1.5 to the
    ''' left, 4 further back and turned 45 degrees about the vertical axis. At 1 it is centred and
    ''' faces the camera. Nothing is drawn before the first frame arrives.
    ''' </summary>
    Private Sub PintarVideo(ByVal gr As GR, ByVal gr_aspect As Single, ByVal textura As GRTexture, ByVal aspect As Single, ByVal transicion As Single, ByVal luz As Single)
        Dim x, y, z, angulo, cos_a, sin_a As Double

        If textura Is Nothing Then Exit Sub

        gr.glMatrixMode(gr.GL_PROJECTION)
        gr.glPushMatrix()
        gr.glLoadIdentity()
        gr.gluPerspective(45, gr_aspect, 0.1, 100)

        gr.glMatrixMode(gr.GL_MODELVIEW)
        gr.glPushMatrix()
        gr.glLoadIdentity()

        textura.SetAsActiveTexture(gr)

        x = -(1 - transicion) * 1.5
        y = -1
        ' √2+1 equals 1/tan(22.5°), half of the 45-degree field of view. So at transicion 1 the
        ' panel's y range from -1 to 1 exactly fills the view height.
        z = -(Math.Sqrt(2) + 1) - (1 - transicion) * 4

        angulo = (1 - transicion) * 45 / 180 * Math.PI
        cos_a = Math.Cos(angulo)
        sin_a = Math.Sin(angulo)

        ' Reflection under the panel, from y -1 down to -2. It mirrors part of the frame and fades
        ' from a quarter of luz to black.
        gr.glBegin(gr.GL_QUADS)
        gr.glColor4f(luz * 0.25, luz * 0.25, luz * 0.25, 1)
        gr.glTexCoord2f(0, 0)
        gr.glVertex3f(x - cos_a * aspect, y, z + sin_a)
        gr.glTexCoord2f(frame_s, 0)
        gr.glVertex3f(x + cos_a * aspect, y, z - sin_a)
        gr.glColor4f(0, 0, 0, 1)
        gr.glTexCoord2f(frame_s, frame_t * 0.5)
        gr.glVertex3f(x + cos_a * aspect, y - 1, z - sin_a)
        gr.glTexCoord2f(0, frame_t * 0.5)
        gr.glVertex3f(x - cos_a * aspect, y - 1, z + sin_a)
        gr.glEnd()

        ' The picture itself, 2 units high. Texture coordinates stop at frame_s and frame_t, so
        ' the padding of the power-of-two bitmap is never shown.
        gr.glBegin(gr.GL_QUADS)
        gr.glColor4f(luz, luz, luz, 1)
        gr.glTexCoord2f(0, 0)
        gr.glVertex3f(x - cos_a * aspect, y, z + sin_a)
        gr.glTexCoord2f(frame_s, 0)
        gr.glVertex3f(x + cos_a * aspect, y, z - sin_a)
        gr.glTexCoord2f(frame_s, frame_t)
        gr.glVertex3f(x + cos_a * aspect, y + 2, z - sin_a)
        gr.glTexCoord2f(0, frame_t)
        gr.glVertex3f(x - cos_a * aspect, y + 2, z + sin_a)
        gr.glEnd()

        gr.glMatrixMode(gr.GL_PROJECTION)
        gr.glPopMatrix()
        gr.glMatrixMode(gr.GL_MODELVIEW)
        gr.glPopMatrix()
    End Sub

    ''' <summary>
    ''' Draws the text in white, centred, on a transparent 512x64 bitmap and uploads it. The
    ''' measured width in pixels is returned through ancho_texto, and the GDI objects are disposed
    ''' once the texture exists.
    ''' </summary>
    Private Function CrearTexturaTexto(ByVal gr As GR, ByVal texto As String, ByVal font As Font, ByRef ancho_texto As Double) As GRTexture
        Dim nBmp As New Bitmap(512, 64, Imaging.PixelFormat.Format32bppArgb)
        Dim tamTexto As SizeF
        Dim Resultado As GRTexture

        Dim Grafico As Graphics = Graphics.FromImage(nBmp)

        tamTexto = Grafico.MeasureString(texto, font, New SizeF(nBmp.Width, nBmp.Height))
        ancho_texto = tamTexto.Width
        Grafico.Clear(Color.Empty)
        Grafico.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        Grafico.DrawString(texto, font, Brushes.White, (nBmp.Width - tamTexto.ToSize.Width) / 2, (nBmp.Height - tamTexto.ToSize.Height) / 2)

        Resultado = New GRTexture
        Resultado.CreateTextureFromBitmap(gr, nBmp, True)
        Grafico.Dispose()
        nBmp.Dispose()
        Return Resultado
    End Function

    Public Overrides Sub Precargar(ByVal gr As GR)
        ' Each texture is built only while it is still Nothing, so repeated calls keep the
        ' existing ones. If barra.png or flecha.png fails to load, a 256x256 checkerboard is used
        ' instead.
        If titulo_textura Is Nothing Then
            titulo_textura = CrearTexturaTexto(gr, titulo, New Font("Trebuchet MS", 24, FontStyle.Bold), titulo_ancho)
        End If
        If icono_textura Is Nothing Then
            icono_textura = CargarThumbnail(gr, icono)
        End If
        If barra Is Nothing Then
            barra = New GRTexture()
            If barra.LoadTextureFromFile(gr, "barra.png", True) = False Then
                barra.CreateCheckerboardTexture(gr, 256, 256)
            End If
        End If
        If flecha Is Nothing Then
            flecha = New GRTexture()
            If flecha.LoadTextureFromFile(gr, "flecha.png", True) = False Then
                flecha.CreateCheckerboardTexture(gr, 256, 256)
            End If
        End If

        ' Starts the first entry's clip, unless it is a directory, so a preview is already playing
        ' before any key is pressed.
        If videos.Count > 0 Then
            If My.Computer.FileSystem.DirectoryExists(videos.Item(0)) = False Then
                StopVLC()
                vlc.addTarget(videos.Item(0))
                vlc.play()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calls stop in 100 ms steps until playback reports stopped, then clears the playlist until it
    ''' is empty. If no vlc object exists yet, it creates one bound to this screen instead.
    ''' </summary>
    Private Sub StopVLC()
        If Not vlc Is Nothing Then
            While vlc.playing
                vlc._stop()
                System.Threading.Thread.Sleep(100)
            End While

            While (vlc.playlistCount() > 0)
                vlc.CleanUp()
                vlc.playlistClear()
                System.Threading.Thread.Sleep(100)
            End While
        Else
            vlc = New VLC(Me)
        End If
    End Sub

    Public Overrides Function Seleccion() As Integer
        ' volver is checked before salir, and both take precedence over the current index, which
        ' is truncated to an integer.
        If volver Then Return -1
        If salir Then Return -1000

        Return Math.Truncate(nueva_opcion)
    End Function

    Public Sub New(ByVal titulo As String, ByVal icono As String)
        MyBase.New()

        ' Any existing vlc object is freed before it is replaced by one that delivers frames to
        ' this screen.
        If vlc IsNot Nothing Then vlc.Free()
        vlc = New VLC(Me)

        Me.titulo = titulo
        Me.icono = icono
    End Sub

    Public Sub Agregar(ByVal titulo As String, ByVal video As String)
        ' opciones and videos are parallel lists: the title at index i belongs to the video at
        ' index i.
        opciones.Add(titulo)
        videos.Add(video)
    End Sub

    Public Sub ConsumeFrame(ByVal width As Integer, ByVal height As Integer, ByVal stride As Integer, ByVal aspect_ratio As Single, ByVal pixels As IntPtr) Implements FrameConsumer.ConsumeFrame
        ' The temporary bitmap wraps the caller's pixel memory, so it is drawn into frame_bmp and
        ' disposed before the method returns.
        Dim frame_bmp_temp As New Bitmap(width, height, stride, Imaging.PixelFormat.Format32bppRgb, pixels)
        frame_sema.WaitOne()
        ' Reported ratios of 11/9, 3/2, 5/6 or 1, within 0.01, are shown as 4/3. Any other ratio
        ' is used as given.
        If (Math.Abs(aspect_ratio - (11 / 9)) < 0.01) Or (Math.Abs(aspect_ratio - (3 / 2)) < 0.01) Or (Math.Abs(aspect_ratio - (5 / 6)) < 0.01) Or (Math.Abs(aspect_ratio - 1) < 0.01) Then
            frame_aspect = 4 / 3
        Else
            frame_aspect = aspect_ratio
        End If
        Dim frame_bmp_width_requested As Integer = 1
        Dim frame_bmp_height_requested As Integer = 1
        Dim frame_bmp_requires_new As Boolean = False
        ' Both sides double together until each one covers the frame, so the bitmap is a square
        ' power of two: 720x576 gives 1024x1024. It is reallocated only when that size changes.
        While ((frame_bmp_width_requested < width) Or (frame_bmp_height_requested < height))
            frame_bmp_width_requested *= 2
            frame_bmp_height_requested *= 2
        End While
        If frame_bmp Is Nothing Then
            frame_bmp_requires_new = True
        Else
            If (frame_bmp.Width <> frame_bmp_width_requested) Or (frame_bmp.Height <> frame_bmp_height_requested) Then
                frame_bmp_requires_new = True
            End If
        End If
        If frame_bmp_requires_new Then
            frame_bmp = New Bitmap(frame_bmp_width_requested, frame_bmp_height_requested, Imaging.PixelFormat.Format24bppRgb)
        End If
        Dim framegraphics As Graphics = Graphics.FromImage(frame_bmp)
        framegraphics.DrawImage(frame_bmp_temp, 0, frame_bmp.Height - height)
        framegraphics.Dispose()
        frame_bmp_temp.Dispose()
        ' For 720x576 in a 1024 bitmap, frame_s = 719/1023 ≈ 0.703 and frame_t = 575/1023 ≈ 0.562.
        frame_s = (width - 1) / (frame_bmp_width_requested - 1)
        frame_t = (height - 1) / (frame_bmp_height_requested - 1)
        frame_update = True
        frame_sema.Release()
    End Sub
End Class
