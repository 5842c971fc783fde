' Draws a carousel menu. Items registered with Agregar sit on a circle of radius 2 around the
' viewer, each drawn as a textured square with a faded reflection, and the name of the front item
' is shown below them. Precargar must run before Pintar, because it builds the icon, name and
' desktop textures that Pintar binds. Animar runs once per frame: it advances the light fades and
' the opening zoom away from the desktop image, and it eases _angulo toward _nuevo_angulo, which
' Entrada moves one item step at a time. FadeOut dims the light until FadeOutFinished reports
' true; Seleccion then gives the item at the target angle, or -1000 after Escape.
Imports GRV11

Public Class Calesita
	Inherits Pantalla

	''' <summary>
	''' These four lists are index-aligned, with one entry per item. Agregar and Limpiar change all
	''' of them together, and Precargar later fills their Nothing texture slots.
	''' </summary>
	Dim texturas As New List(Of GRTexture)
	Dim nombres As New List(Of String)
	Dim iconos As New List(Of String)
	Dim texturas_nombres As New List(Of GRTexture)

	''' <summary>
	''' _angulo is the drawn rotation in degrees and _nuevo_angulo is its target; _vel and _acc are
	''' the per-frame speed and acceleration that Animar uses to move one toward the other.
	''' </summary>
	Dim _angulo As Double = 0
	Dim _vel As Double = 0
	Dim _acc As Double = 0
	Dim _nuevo_angulo As Double = 0
	Dim _luz As Double = 1

	''' <summary>
	''' Starts at 0, so the first showing plays the zoom-out from the desktop image while this
	''' counts down to -6; FadeIn sets it straight to -6, which skips that intro.
	''' </summary>
	Dim entrada_inicial As Double = 0

	Dim escritorio As Bitmap = Nothing
	Dim escritorio_textura As GRTexture = Nothing

	Dim _fadein As Boolean = False
	Dim _fadeout As Boolean = False
	Dim _fadeoutfinished As Boolean = False
	Dim _salir As Boolean = False

	''' <summary>
	''' Clearing the texture makes the next Precargar upload the new bitmap.
	''' </summary>
	Public Sub UsarEscritorio(ByVal escritorio As Bitmap)
		Me.escritorio = escritorio
		Me.escritorio_textura = Nothing
	End Sub

	Public Sub Limpiar()
		texturas.Clear()
		nombres.Clear()
		iconos.Clear()
		texturas_nombres.Clear()
	End Sub

	Public Sub Agregar(ByVal nombre As String, ByVal icono As String)
		nombres.Add(nombre)
		iconos.Add(icono)
		texturas.Add(Nothing)
		texturas_nombres.Add(Nothing)
	End Sub

	Private Function CargarTextura(ByVal gr As GR, ByVal archivo As String) As GRTexture
		Dim t As New GRTexture
		' A file that fails to load is reported and replaced by a 256x256 checkerboard, so the
		' slot still gets a texture.
		If t.LoadTextureFromFile(gr, archivo, True) = False Then
			MessageBox.Show("No puedo cargar " & archivo)
			t.CreateCheckerboardTexture(gr, 256, 256)
		End If
		Return t
	End Function

	Private Function CargarTexturaNombre(ByVal gr As GR, ByVal texto As String) As GRTexture
		' The label is white bold text centered on a transparent 512x128 bitmap; the GDI objects
		' are released once the texture has been made from it.
		Dim bmp As New Bitmap(512, 128, Imaging.PixelFormat.Format32bppArgb)
		Dim gg = Graphics.FromImage(bmp)
		Dim f As New Font("Trebuchet MS", 48, FontStyle.Bold)

		Dim texto_size As SizeF = gg.MeasureString(texto, f, New SizeF(bmp.Width, bmp.Height))
		gg.Clear(Color.Empty)
		gg.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
		gg.DrawString(texto, f, Brushes.White, CSng((bmp.Width - texto_size.ToSize.Width) / 2), CSng((bmp.Height - texto_size.ToSize.Height) / 2))
		Dim t As New GRTexture
		t.CreateTextureFromBitmap(gr, bmp, True)
		gg.Dispose()
		f.Dispose()
		bmp.Dispose()
		Return t
	End Function

	Public Overrides Sub Animar()
		' Each fade step is 0.005 per frame, so a full fade takes 200 frames. Once the fade-out
		' reaches zero, the rest of the frame, rotation included, is skipped.
		If _fadeout Then
			If Luz > 0.0 Then
				Luz -= 0.005
			Else
				_fadeout = False
				_fadeoutfinished = True
				Exit Sub
			End If
		End If
		If _fadein Then
			If Luz < 1.0 Then
				Luz += 0.005
			Else
				_fadein = False
			End If
		End If

		' During the intro the target angle grows 0.3 degrees each frame, so the carousel spins
		' while the desktop image recedes over 1200 frames.
		If entrada_inicial > -6 Then
			entrada_inicial -= 0.005
			Angulo += 0.3
		End If

		' Stopping from speed v at 0.001 per frame takes 1000*|v| frames. The angle predicted for
		' that moment, using the last acceleration, decides which way to push. Example: at rest at
		' 0 with target -90, the prediction is 0, so acc becomes -0.001 and the next angle is
		' -0.001.
		Dim delta_t = 1000 * Math.Abs(_vel)
		Dim angulo_predicho = _angulo + _vel * delta_t + 0.5 * _acc * delta_t ^ 2
		If angulo_predicho > _nuevo_angulo Then
			_acc = -0.001
		ElseIf angulo_predicho < _nuevo_angulo Then
			_acc = 0.001
		Else
			_acc = 0.0
		End If

		_vel += _acc
		_angulo += _vel
	End Sub

	Public Overrides Sub FadeIn()
		entrada_inicial = -6
		' Starts already aligned on the current selection with no motion, so that item is at the
		' front straight away.
		_angulo = -Seleccion() * 360.0 / nombres.Count
		_nuevo_angulo = _angulo
		_vel = 0.0
		_acc = 0.0
		Luz = 0.0
		_fadein = True
		_fadeoutfinished = False
	End Sub

	Public Overrides Sub FadeOut()
		_fadein = False
		_fadeout = True
	End Sub

	Public Overrides Sub Precargar(ByVal gr As GR)
		If escritorio_textura Is Nothing And Not escritorio Is Nothing Then
			escritorio_textura = New GRTexture
			escritorio_textura.CreateTextureFromBitmap(gr, escritorio, True)
		End If

		' Only empty slots are built, so repeated calls add nothing once every item has its
		' textures.
		For n As Integer = 0 To texturas.Count - 1
			If texturas(n) Is Nothing Then
				texturas(n) = CargarTextura(gr, iconos(n))
			End If
			If texturas_nombres(n) Is Nothing Then
				texturas_nombres(n) = CargarTexturaNombre(gr, nombres(n))
			End If
		Next
	End Sub

	Public Overrides Sub Pintar(ByVal gr As GR, ByVal gr_width As Integer, ByVal gr_height As Integer)
		gr.glMatrixMode(gr.GL_PROJECTION)
		gr.glLoadIdentity()
		gr.glMatrixMode(gr.GL_MODELVIEW)
		gr.glLoadIdentity()

		' A floor gradient drawn with identity matrices in screen space: the lower half of the
		' screen goes from gray (a quarter of Luz) at the bottom to black at the middle.
		gr.glDisable(gr.GL_TEXTURE_2D)
		gr.glBegin(gr.GL_QUADS)
		gr.glColor3f(Luz * 0.25, Luz * 0.25, Luz * 0.25)
		gr.glVertex3f(-1.0, -1.0, 0.0)
		gr.glVertex3f(1.0, -1.0, 0.0)
		gr.glColor3f(0.0, 0.0, 0.0)
		gr.glVertex3f(1.0, 0.0, 0.0)
		gr.glVertex3f(-1.0, 0.0, 0.0)
		gr.glEnd()
		gr.glEnable(gr.GL_TEXTURE_2D)

		gr.glMatrixMode(gr.GL_PROJECTION)
		gr.glLoadIdentity()
		gr.gluPerspective(45.0, gr_width / gr_height, 0.1, 100.0)

		If entrada_inicial > -6 Then
			gr.glPushMatrix()
			' As entrada_inicial goes from 0 to -6, the desktop quad moves up and away, and its
			' alpha, 1 + entrada_inicial/6, falls from 1 to 0.
			gr.glTranslatef(0.0, -entrada_inicial * 0.25, entrada_inicial / 2 - 1 - Math.Sqrt(2))

			Dim escritorio_width = escritorio.Width / escritorio.Height
			escritorio_textura.SetAsActiveTexture(gr)
			gr.glBegin(gr.GL_QUADS)
			gr.glColor4f(1.0, 1.0, 1.0, 1.0 + entrada_inicial / 6)
			gr.glTexCoord2f(0.0, 0.0)
			gr.glVertex3f(-escritorio_width, -1.0, 0.0)
			gr.glTexCoord2f(1.0, 0.0)
			gr.glVertex3f(escritorio_width, -1.0, 0.0)
			gr.glTexCoord2f(1.0, 1.0)
			gr.glVertex3f(escritorio_width, 1.0, 0.0)
			gr.glTexCoord2f(0.0, 1.0)
			gr.glVertex3f(-escritorio_width, 1.0, 0.0)
			gr.glEnd()

			gr.glBegin(gr.GL_QUADS)
			' The reflection under the desktop starts at a quarter of the main alpha, fades to
			' zero one unit lower, and samples only half the texture.
			gr.glColor4f(1.0, 1.0, 1.0, (1.0 + entrada_inicial / 6) * 0.25)
			gr.glTexCoord2f(0.0, 0.0)
			gr.glVertex3f(-escritorio_width, -1.0, 0.0)
			gr.glTexCoord2f(1.0, 0.0)
			gr.glVertex3f(escritorio_width, -1.0, 0.0)
			gr.glColor4f(1.0, 1.0, 1.0, 0.0)
			gr.glTexCoord2f(1.0, 0.5)
			gr.glVertex3f(escritorio_width, -2, 0.0)
			gr.glTexCoord2f(0.0, 0.5)
			gr.glVertex3f(-escritorio_width, -2, 0.0)
			gr.glEnd()
			gr.glPopMatrix()

		End If

		' This translation goes into the projection matrix and acts as the camera offset: at
		' entrada_inicial 0 it is (0, -4, 0), and at -6 it settles at (0, -1, -6).
		gr.glTranslatef(0.0, (-entrada_inicial - 6) / 2 - 1, entrada_inicial)

		gr.glMatrixMode(gr.GL_MODELVIEW)
		gr.glLoadIdentity()

		Dim xx As New List(Of Double)
		Dim yy As New List(Of Double)
		Dim tt As New List(Of GRTexture)
		For pp As Integer = 0 To nombres.Count - 1
			' Item pp sits at angle _angulo + pp*360/Count on a circle of radius 2, with yy used
			' as the depth (z) coordinate.
			xx.Add(Math.Sin((_angulo / 180) * Math.PI + (pp / nombres.Count) * 2 * Math.PI) * 2)
			yy.Add(Math.Cos((_angulo / 180) * Math.PI + (pp / nombres.Count) * 2 * Math.PI) * 2)
			tt.Add(texturas(pp))
		Next

		'Ordenamos por yy (bubble sort 'cause it's easy)
		For pp As Integer = 0 To yy.Count - 2
			' Sorting by ascending depth draws the farthest squares first, so the translucent
			' reflections blend over what lies behind them.
			For qq As Integer = pp + 1 To yy.Count - 1
				If yy(qq) < yy(pp) Then
					Dim t As Double = yy(pp) : yy(pp) = yy(qq) : yy(qq) = t
					t = xx(pp) : xx(pp) = xx(qq) : xx(qq) = t
					Dim tex As GRTexture = tt(pp) : tt(pp) = tt(qq) : tt(qq) = tex
				End If
			Next
		Next

		For pp As Integer = 0 To tt.Count - 1
			' Raises the items at the back: the front item (depth 2) gets 0 and the rear one
			' (depth -2) gets 1.
			Dim dely = (2 - yy(pp)) * 0.25
			'Espejo superior(con transparencia)
			tt(pp).SetAsActiveTexture(gr)
			gr.glBegin(gr.GL_QUADS)
			gr.glColor4f(Luz, Luz, Luz, 0.25)
			gr.glTexCoord2f(0.0, 0.0)
			gr.glVertex3f(xx(pp) - 0.5, 0.12 + dely, yy(pp))
			gr.glTexCoord2f(1.0, 0.0)
			gr.glVertex3f(xx(pp) + 0.5, 0.12 + dely, yy(pp))
			gr.glColor4f(Luz, Luz, Luz, 0.0)
			gr.glTexCoord2f(1.0, 0.5)
			gr.glVertex3f(xx(pp) + 0.5, -0.38 + dely, yy(pp))
			gr.glTexCoord2f(0.0, 0.5)
			gr.glVertex3f(xx(pp) - 0.5, -0.38 + dely, yy(pp))
			gr.glEnd()

			'Cuadrado propiamente dicho
			gr.glBegin(gr.GL_QUADS)
			gr.glColor4f(Luz, Luz, Luz, 1.0)
			gr.glTexCoord2f(0.0, 0.0)
			gr.glVertex3f(xx(pp) - 0.5, 0.0 + dely, yy(pp))
			gr.glTexCoord2f(1.0, 0.0)
			gr.glVertex3f(xx(pp) + 0.5, 0.0 + dely, yy(pp))
			gr.glTexCoord2f(1.0, 1.0)
			gr.glVertex3f(xx(pp) + 0.5, 1.0 + dely, yy(pp))
			gr.glTexCoord2f(0.0, 1.0)
			gr.glVertex3f(xx(pp) - 0.5, 1.0 + dely, yy(pp))
			gr.glEnd()
		Next

		Dim dx = 360 / nombres.Count
		' Rounds to the nearest slot: with 4 items (dx 90) and _angulo -100, 100/90 + 0.5 = 1.61,
		' which gives item 1.
		Dim seleccion_act As Integer = Fix(MiMod(-_angulo / dx + 0.5, nombres.Count))
		texturas_nombres(seleccion_act).SetAsActiveTexture(gr)
		gr.glBegin(gr.GL_QUADS)
		' The label alpha is 1 when the item is exactly in front and 0 halfway between two items.
		' For the same example, MiMod(145, 90) - 45 = 10, and 1 - 10/45 gives 0.78.
		Dim angle_error = 1.0 - Math.Abs((MiMod(-_angulo + dx / 2, dx) - dx / 2) / (dx / 2))
		gr.glColor4f(Luz, Luz, Luz, angle_error)
		gr.glTexCoord2f(0.0, 0.0)
		gr.glVertex3f(-0.75, -0.4, 2.0)
		gr.glTexCoord2f(1.0, 0.0)
		gr.glVertex3f(0.75, -0.4, 2.0)
		gr.glTexCoord2f(1.0, 1.0)
		' The label height follows the texture's height-to-width ratio over a width of 1.5.
		gr.glVertex3f(0.75, -0.4 + 1.5 * texturas_nombres(seleccion_act).GetHeight / texturas_nombres(seleccion_act).GetWidth, 2.0)
		gr.glTexCoord2f(0.0, 1.0)
		gr.glVertex3f(-0.75, -0.4 + 1.5 * texturas_nombres(seleccion_act).GetHeight / texturas_nombres(seleccion_act).GetWidth, 2.0)
		gr.glEnd()
	End Sub

	Private Property Angulo() As Double
		Get
			Return _nuevo_angulo
		End Get
		Set(ByVal value As Double)
			_nuevo_angulo = value
		End Set
	End Property

	Public Sub Siguiente()
		' Moves the target angle by one item step; Animar then eases the drawn angle over to it.
		_nuevo_angulo -= 360 / nombres.Count
	End Sub

	Public Sub Anterior()
		_nuevo_angulo += 360 / nombres.Count
	End Sub

	Private Property Luz() As Double
		Get
			Return _luz
		End Get
		Set(ByVal value As Double)
			_luz = value
		End Set
	End Property

	''' <summary>
	''' Right raises the target angle and Left lowers it. Obtener and Escape both start the
	''' fade-out, and Escape also marks the choice as cancelled.
	''' </summary>
	Public Overrides Sub Entrada(ByVal entrada As kEntradas)
		Select Case entrada
			Case kEntradas.Derecha
				Anterior()
			Case kEntradas.Izquierda
				Siguiente()
			Case kEntradas.Obtener
				FadeOut()
			Case kEntradas.Escape
				FadeOut()
				_salir = True
		End Select
	End Sub

	Public Overrides Function FadeOutFinished() As Boolean
		Return _fadeoutfinished
	End Function

	Public Overrides Function Seleccion() As Integer
		' Uses the target angle rather than the drawn one, so a choice made mid-turn reports where
		' the carousel is heading.
		If _salir = True Then Return -1000
		Dim dx = 360 / nombres.Count
		Dim seleccion_act As Integer = Fix(MiMod(-_nuevo_angulo / dx + 0.5, nombres.Count))
		Return seleccion_act
	End Function

	''' <summary>
	''' Keeps the remainder in [0, m) for negative x as well: MiMod(-1.3, 4) is (4 - 1.3) Mod 4 =
	''' 2.7.
	''' </summary>
	Private Function MiMod(ByVal x As Double, ByVal m As Double) As Double
		If x >= 0 Then Return x Mod m
		Return (m - (Math.Abs(x) Mod m)) Mod m
	End Function

End Class
