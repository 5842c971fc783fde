''' <summary>
''' Defines a menu screen contract and one implementation of it. The implementation shows a list of
''' text options with a moving highlight bar and a title with an icon. When a preview provider is
''' set, it also shows a perspective row of covers. The caller adds options with Agregar, calls
''' Precargar, starts FadeIn, then calls Animar and Pintar each frame and passes input to Entrada.
''' Once FadeOutFinished turns true, Seleccion gives the result.
''' </summary>
Public MustInherit Class Pantalla
    Public MustOverride Sub FadeIn()
    Public MustOverride Sub FadeOut()
    Public MustOverride Sub Animar()
    Public MustOverride Sub Precargar(ByVal gr As GRV11.GR)
    Public MustOverride Sub Pintar(ByVal gr As GRV11.GR, ByVal gr_width As Integer, ByVal gr_height As Integer)
    Public MustOverride Sub Entrada(ByVal entrada As kEntradas)
    Public MustOverride Function FadeOutFinished() As Boolean
    Public MustOverride Function Seleccion() As Integer
End Class

Public Class Pasamanos
    Inherits Pantalla

    Private titulo As String
    Private titulo_textura As GRV11.GRTexture = Nothing
    Private titulo_ancho As Double

    Private icono As String
    Private icono_textura As GRV11.GRTexture = Nothing

    ''' <summary>
    ''' Brightness and opacity of the whole screen, moved 0.005 per Animar call, so a full fade
    ''' takes about 200 calls.
    ''' </summary>
    Private luz As Double = 1
    Private _fadein As Boolean = False
    Private _fadeout As Boolean = False
    Private _fadeoutfinished As Boolean = False
    Private volver As Boolean = False
    Private salir As Boolean = False

    Private barra As GRV11.GRTexture = Nothing
    Private flecha As GRV11.GRTexture = Nothing

    Private opciones As New List(Of String)
    ''' <summary>
    ''' opcion is the smoothed position that drawing follows; nueva_opcion is the index that input
    ''' moves.
    ''' </summary>
    Private opcion As Double = 0
    Private nueva_opcion As Double = 0

    Private tc As New TextoCache
    Public MostrarFlechas As Boolean = True

    Private pp As PreviewProvider
    Private cache As New TexturaCache

    Private cargando As String = Nothing
    Private textura_cargando As GRV11.GRTexture = Nothing

    Public Sub SetPreviewProvider(ByVal provider As PreviewProvider)
        pp = provider
        cache.PreviewProvider = pp
    End Sub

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
                _fadeout = False
                _fadeoutfinished = True
            End If
        End If

        ' Moves the shown position 1% of the remaining distance per call: going from 0 to 1, it
        ' reaches 0.01 after one call and about 0.5 after 69.
        opcion = opcion * 0.99 + nueva_opcion * 0.01
    End Sub

    Public Overrides Sub Entrada(ByVal entrada As kEntradas)
        Select Case entrada
            ' Back and cancel start the fade and set flags that override the index in Seleccion;
            ' select and play only fade, so the index is returned.
            Case kEntradas.Volver
                FadeOut()
                volver = True
            Case kEntradas.Cancelar
                FadeOut()
                salir = True
            Case kEntradas.Arriba
                If nueva_opcion > 0 Then nueva_opcion -= 1
            Case kEntradas.Abajo
                If nueva_opcion < opciones.Count - 1 Then nueva_opcion += 1
            Case kEntradas.Seleccionar, kEntradas.Play
                FadeOut()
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
    ''' Draws a texture stretched over the rectangle, with y1 at the top and y2 at the bottom,
    ''' tinted by the current color; a missing texture draws nothing.
    ''' </summary>
    Private Sub cuadrangulo(ByVal gr As GRV11.GR, ByVal textura As GRV11.GRTexture, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
        If textura Is Nothing Then Exit Sub
        textura.SetAsActiveTexture(gr)
        gr.glBegin(gr.GL_QUADS)
        gr.glTexCoord2f(0, 0) ' +Z
        gr.glVertex3f(x1, y2, 0) ' izq abajo
        gr.glTexCoord2f(1, 0) ' +Z
        gr.glVertex3f(x2, y2, 0) ' der abajo
        gr.glTexCoord2f(1, 1) ' +Z
        gr.glVertex3f(x2, y1, 0) ' der arriba
        gr.glTexCoord2f(0, 1) ' +Z
        gr.glVertex3f(x1, y1, 0) ' izq arriba
        gr.glEnd()
    End Sub

    Public Overrides Sub Pintar(ByVal gr As GRV11.GR, ByVal gr_width As Integer, ByVal gr_height As Integer)
        tc.Limpiar(gr)

        gr.glMatrixMode(gr.GL_PROJECTION)
        gr.glLoadIdentity()
        gr.glMatrixMode(gr.GL_MODELVIEW)
        gr.glLoadIdentity()
        ' Shrinks x by height/width so that a unit has the same length on both axes; at 800×600
        ' the visible x range becomes about -1.33 to 1.33.
        gr.glScalef(gr_height / gr_width, 1, 1)

        gr.glClearColor(0, 0, 0, 0)
        gr.glClear(gr.GL_COLOR_BUFFER_BIT)

        ' a is the first row shown, keeping the selection about four rows down; with 20 options
        ' and opcion 15 it is capped at 11, and it never goes below 0.
        Dim a As Double = opcion - 4
        If a > opciones.Count - 9 Then a = opciones.Count - 9
        If a < 0 Then a = 0

        ' Portadas
        If Not pp Is Nothing Then
            cache.Limpiar(gr)

            gr.glMatrixMode(gr.GL_PROJECTION)
            gr.glPushMatrix()
            gr.glLoadIdentity()
            gr.gluPerspective(45, gr_width / gr_height, 0.1, 100)
            gr.glMatrixMode(gr.GL_MODELVIEW)
            gr.glPushMatrix()
            gr.glLoadIdentity()

            ' Covers are drawn from one before the current option to four after it, clipped to the
            ' list; the cache is also asked for the entries just outside that range.
            Dim principio As Integer = CInt(Math.Truncate(opcion) - 1)
            Dim fin As Integer = CInt(Math.Truncate(opcion) + 4)
            If principio < 0 Then principio = 0
            If fin >= opciones.Count Then fin = opciones.Count - 1
            cache.Textura(gr, principio)
            If principio > 0 Then cache.Textura(gr, principio - 1)
            If fin < opciones.Count - 1 Then cache.Textura(gr, fin + 1)

            ' Goes from the farthest cover to the nearest, so nearer covers are drawn over farther
            ' ones.
            For i As Integer = fin To principio Step -1
                Dim luz_local As Double
                Dim alpha As Double
                ' Passed covers keep luz and fade out; for opcion 5.3, cover 5 has alpha 0.7.
                ' Covers ahead darken by a quarter per step, so cover 7 at opcion 5 gets half of
                ' luz.
                If i < opcion Then
                    luz_local = luz
                    alpha = 1 - (opcion - i)
                Else
                    luz_local = (1 - (i - opcion) / 4) * luz
                    alpha = 1
                End If
                Dim textura As GRV11.GRTexture = cache.Textura(gr, i)
                If textura Is Nothing Then textura = textura_cargando
                If Not textura Is Nothing Then
                    ' Each later option sits 0.5 units deeper than the one before; passed covers
                    ' turn 45 degrees per unit of distance, which splits the 0.25 half width into
                    ' x and z offsets.
                    Dim alejado As Double = -(2 + i * 0.5 - opcion * 0.5)
                    Dim alto As Double = -0.2
                    Dim horizontal As Double = -0.5
                    Dim angulo As Double = 0
                    If i < opcion Then angulo = (opcion - i) * 45 / 180 * Math.PI
                    Dim horizontal_dif As Double = Math.Cos(angulo) * 0.25
                    Dim alejado_dif As Double = Math.Sin(angulo) * 0.25
                    textura.SetAsActiveTexture(gr)
                    gr.glColor4f(luz_local * 0.25, luz_local * 0.25, luz_local * 0.25, alpha)
                    ' Reflection: the lower half of the texture is drawn upside down below the
                    ' cover, shading from a quarter of the brightness at its top edge to black.
                    gr.glBegin(gr.GL_QUADS)
                    gr.glTexCoord2f(0, 0) ' +Z
                    gr.glVertex3f(horizontal - horizontal_dif, alto, alejado + alejado_dif) ' izq arriba
                    gr.glTexCoord2f(1, 0) ' +Z
                    gr.glVertex3f(horizontal + horizontal_dif, alto, alejado - alejado_dif) ' der arriba
                    gr.glColor4f(0, 0, 0, alpha)
                    gr.glTexCoord2f(1, 0.5) ' +Z
                    gr.glVertex3f(horizontal + horizontal_dif, alto - 0.25, alejado - alejado_dif) ' der abajo
                    gr.glTexCoord2f(0, 0.5) ' +Z
                    gr.glVertex3f(horizontal - horizontal_dif, alto - 0.25, alejado + alejado_dif) ' izq abajo
                    gr.glEnd()

                    gr.glBegin(gr.GL_QUADS)
                    gr.glColor4f(luz_local, luz_local, luz_local, alpha)
                    gr.glTexCoord2f(0, 0) ' +Z
                    gr.glVertex3f(horizontal - horizontal_dif, alto, alejado + alejado_dif)
                    gr.glTexCoord2f(1, 0) ' +Z
                    gr.glVertex3f(horizontal + horizontal_dif, alto, alejado - alejado_dif)
                    gr.glTexCoord2f(1, 1) ' +Z
                    gr.glVertex3f(horizontal + horizontal_dif, alto + 0.5, alejado - alejado_dif)
                    gr.glTexCoord2f(0, 1) ' +Z
                    gr.glVertex3f(horizontal - horizontal_dif, alto + 0.5, alejado + alejado_dif)
                    gr.glEnd()
                End If
            Next

            gr.glMatrixMode(gr.GL_PROJECTION)
            gr.glPopMatrix()
            gr.glMatrixMode(gr.GL_MODELVIEW)
            gr.glPopMatrix()

        End If

        gr.glColor4f(1, 1, 1, luz)
        ' The bar sits at the smoothed position; rows are 0.15 units apart, counting down from 0.6
        ' relative to row a.
        cuadrangulo(gr, barra, 0, a * 0.15 + 0.6 - opcion * 0.15, 1.3, a * 0.15 + 0.45 - opcion * 0.15)

        For i As Integer = 0 To opciones.Count - 1
            Dim intensidad As Double = 1
            ' Only rows from just above row a to just past offset 8 are drawn; partly visible rows
            ' dim by their offset, so offset 8.4 gives intensity 0.6 and offset -0.3 gives 0.7.
            If i - a > -0.999 And i - a < 8.999 Then
                If i - a < 0 Then
                    intensidad = 1 - Math.Abs(i - a)
                End If
                If i - a > 8 Then
                    intensidad = 1 - Math.Abs(i - a) Mod 1
                End If

                gr.glColor4f(intensidad, intensidad, intensidad, luz)
                cuadrangulo(gr, tc.Texto(gr, opciones(i)), 0.05, a * 0.15 + 0.6 - i * 0.15, 1.25, a * 0.15 + 0.45 - i * 0.15)

                If MostrarFlechas Then
                    ' Arrows are at full brightness on the current row and drop to half brightness
                    ' one row away or more, then are scaled by the row's intensity.
                    Dim intensidad_local As Double = Math.Max(1 - Math.Abs(i - opcion), 0) * 0.5 + 0.5
                    intensidad_local *= intensidad
                    gr.glColor4f(intensidad_local, intensidad_local, intensidad_local, luz)
                    cuadrangulo(gr, flecha, 1.17, a * 0.15 + 0.57 - i * 0.15, 1.26, a * 0.15 + 0.48 - i * 0.15)
                    gr.glColor4f(1, 1, 1, luz)
                End If
            End If
        Next

        gr.glColor4f(1, 1, 1, luz)
        cuadrangulo(gr, titulo_textura, -0.5, 0.9, 1.5, 0.65)
        ' The title texture spans x from -0.5 to 1.5, that is 2 units for 512 pixels, with the
        ' text centered at 0.5; 0.5 - titulo_ancho/512 is the text's left edge, and the icon ends
        ' 0.025 before it.
        cuadrangulo(gr, icono_textura, 0.5 - titulo_ancho / 512 - 0.275, 0.9, 0.5 - titulo_ancho / 512 - 0.025, 0.65)
    End Sub

    ''' <summary>
    ''' Draws the text in white, centered on a transparent 512×64 bitmap, uploads it as a texture
    ''' and returns the measured text width in pixels through ancho_texto.
    ''' </summary>
    Private Function CrearTexturaTexto(ByVal gr As GRV11.GR, ByVal texto As String, ByVal font As Drawing.Font, ByRef ancho_texto As Double) As GRV11.GRTexture
        Dim bm As New Drawing.Bitmap(512, 64, Drawing.Imaging.PixelFormat.Format32bppArgb)
        Dim g As Drawing.Graphics = Drawing.Graphics.FromImage(bm)

        Dim s As Drawing.SizeF = g.MeasureString(texto, font, New Drawing.SizeF(bm.Width, bm.Height))
        ancho_texto = s.Width

        g.Clear(Drawing.Color.Empty)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        g.DrawString(texto, font, Drawing.Brushes.White, CSng((bm.Width - s.ToSize.Width) / 2), CSng((bm.Height - s.ToSize.Height) / 2))
        Dim textura As New GRV11.GRTexture
        textura.CreateTextureFromBitmap(gr, bm, True)
        g.Dispose()
        bm.Dispose()
        Return textura
    End Function

    ''' <summary>
    ''' Needs the graphics context; each texture is built only once, and a missing bar or arrow
    ''' image is replaced by a checkerboard.
    ''' </summary>
    Public Overrides Sub Precargar(ByVal gr As GRV11.GR)
        If titulo_textura Is Nothing Then
            titulo_textura = CrearTexturaTexto(gr, titulo, New Drawing.Font("Trebuchet MS", 24, Drawing.FontStyle.Bold), titulo_ancho)
        End If
        If icono_textura Is Nothing Then
            icono_textura = Utilidades.CargarThumbnail(gr, icono)
        End If
        If barra Is Nothing Then
            barra = New GRV11.GRTexture
            If Not barra.LoadTextureFromFile(gr, "barra.png", True) Then barra.CreateCheckerboardTexture(gr, 256, 256)
        End If
        If flecha Is Nothing Then
            flecha = New GRV11.GRTexture
            If Not flecha.LoadTextureFromFile(gr, "flecha.png", True) Then flecha.CreateCheckerboardTexture(gr, 256, 256)
        End If
        If Not cargando Is Nothing And textura_cargando Is Nothing Then
            textura_cargando = New GRV11.GRTexture
            textura_cargando.LoadTextureFromFile(gr, cargando, True)
        End If
    End Sub

    Public Overrides Function Seleccion() As Integer
        If volver Then Return -1
        If salir Then Return -1000
        Return CInt(Math.Truncate(nueva_opcion))
    End Function

    Public Sub New(ByVal titulo As String, ByVal icono As String, Optional ByVal cargando As String = Nothing)
        Me.titulo = titulo
        Me.icono = icono
        Me.cargando = cargando
    End Sub

    Public Sub Agregar(ByVal titulo As String)
        opciones.Add(titulo)
    End Sub
End Class
