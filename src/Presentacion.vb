' Runs a photo slideshow in which each photo slowly zooms out over a cycle of Animar calls, and
' the next photo fades in over it during the first quarter of the cycle. Animar only advances the
' clock and raises cargar_foto. Pintar, which holds the GR context, swaps the textures. A worker
' thread decodes and resizes the next photo into shared fields while the current one is shown.
' Precargar must start the first load, from a non-empty list, before Pintar asks for it.
Imports System.Threading
Imports GRV11

Public Class Presentacion
    Inherits Pantalla

    Private fotos As New List(Of String)
    Private foto1 As GRTexture = Nothing
    Private foto2 As GRTexture = Nothing
    ''' <summary>
    ''' Progress through the current cycle, from 0 to 1. Starting at 1 makes the first Animar call
    ''' move straight to photo 0.
    ''' </summary>
    Private transicion As Double = 1
    Private foto As Integer = -1
    Private cargar_foto As Boolean = False

    Private WithEvents preloader As Thread

    Private preloader_foto As String
    Private preloader_textura As System.Drawing.Bitmap
    Private preloader_listo As Boolean

    ''' <summary>
    ''' Runs on the worker thread. Both sides double together until they cover the photo or one of
    ''' them reaches MAX_TEXTURE_SIZE, so the bitmap is always square: 800x600 gives 1024x1024 and
    ''' 300x200 gives 512x512. The photo is stretched to fill it.
    ''' </summary>
    Private Sub PreloaderProc()
        Dim foto_bm As System.Drawing.Bitmap
        Try
            foto_bm = New System.Drawing.Bitmap(preloader_foto)
        Catch ex As Exception
            ' A missing or unreadable photo is shown as a black one for its cycle.
            foto_bm = New System.Drawing.Bitmap(1, 1)
        End Try

        Dim gr_x, gr_y As Integer

        gr_x = 1
        gr_y = 1
        While (gr_x < foto_bm.Width Or gr_y < foto_bm.Height) And gr_x < MAX_TEXTURE_SIZE And gr_y < MAX_TEXTURE_SIZE
            gr_x *= 2
            gr_y *= 2
        End While

        preloader_textura = New System.Drawing.Bitmap(gr_x, gr_y, Imaging.PixelFormat.Format24bppRgb)
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(preloader_textura)
        g.DrawImage(foto_bm, _
                    New System.Drawing.RectangleF(0, 0, gr_x, gr_y), _
                        New System.Drawing.RectangleF(0, 0, foto_bm.Width, foto_bm.Height), _
                        Drawing.GraphicsUnit.Pixel)
        g.Dispose()
        foto_bm.Dispose()

        ' Set last, because ObtenerFotoPrecargada reads the bitmap as soon as it sees this flag.
        preloader_listo = True
    End Sub

    Private Sub PrecargarFoto(ByVal foto As String)
        preloader_listo = False
        preloader_foto = foto
        preloader = New Thread(AddressOf PreloaderProc)
        preloader.Priority = ThreadPriority.AboveNormal
        preloader.Start()
    End Sub

    ''' <summary>
    ''' Blocks the render thread, yielding with Sleep(0), until the worker is done, then uploads the
    ''' bitmap through gr. It must run before the next PrecargarFoto, which reuses the same shared
    ''' fields.
    ''' </summary>
    Private Function ObtenerFotoPrecargada(ByVal gr As GR)
        While Not preloader_listo
            Thread.Sleep(0)
        End While

        Dim r As New GRTexture
        r.CreateTextureFromBitmap(gr, preloader_textura, False)
        preloader_textura.Dispose()

        Return r
    End Function

    Private Sub Log(ByVal texto As String)
        Dim sw As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter("presentacion.log", True)
        sw.WriteLine(texto)
        sw.Close()
    End Sub

    Public Sub Agregar(ByVal foto As String)
        fotos.Add(foto)
    End Sub

    Public Overrides Sub Animar()
        ' A cycle takes about 4000 calls. On its last step the index moves on and Pintar is told
        ' to swap textures.
        If transicion >= (1 - 1 / 4000) Then
            foto += 1
            transicion = 0

            cargar_foto = True
        Else
            transicion += 1 / 4000
        End If
    End Sub

    Public Overrides Sub Entrada(ByVal entrada As kEntradas)
        If entrada = kEntradas.kLeft Then
            foto = fotos.Count + 1
        End If
    End Sub

    Public Overrides Sub FadeIn()

    End Sub

    Public Overrides Sub FadeOut()

    End Sub

    Public Overrides Function FadeOutFinished() As Boolean
        ' True once the index is past the list. It is also true half-way through the cycle after
        ' the last photo, by which time the blank texture has fully faded in.
        Return foto > fotos.Count Or (foto = fotos.Count And transicion > 0.5)
    End Function

    Public Overrides Sub Pintar(ByVal gr As GR, ByVal gr_width As Integer, ByVal gr_height As Integer)
        gr.glMatrixMode(GR.GL_PROJECTION)
        gr.glLoadIdentity()

        gr.glMatrixMode(GR.GL_MODELVIEW)
        gr.glLoadIdentity()

        gr.glClearColor(0, 0, 0, 0)
        gr.glClear(GR.GL_COLOR_BUFFER_BIT)

        If cargar_foto Then
            cargar_foto = False
            If Not (foto1 Is Nothing) Then foto1.DisposeOfTextureAndData(gr)
            foto1 = foto2
            If foto < fotos.Count Then
                foto2 = ObtenerFotoPrecargada(gr)

                If foto < fotos.Count - 1 Then
                    PrecargarFoto(fotos(foto + 1))
                End If
            Else
                foto2 = New GRTexture
                foto2.CreateBlankTexture(gr, 256, 256)
            End If
        End If

        ' The quad from -1 to +1 fills the viewport. The texture margin shrinks from 1/40 by
        ' transicion/20 and reaches 1/80 at transicion 0.25, so the photo appears to zoom out.
        If Not (foto1 Is Nothing) And transicion <= 0.25 Then
            foto1.SetAsActiveTexture(gr)

            gr.glBegin(GR.GL_QUADS)
            gr.glColor3f(1, 1, 1)

            gr.glTexCoord2f(1 / 40 - transicion / 20, 1 / 40 - transicion / 20)
            gr.glVertex3f(-1, -1, 0)

            gr.glTexCoord2f(39 / 40 + transicion / 20, 1 / 40 - transicion / 20)
            gr.glVertex3f(+1, -1, 0)

            gr.glTexCoord2f(39 / 40 + transicion / 20, 39 / 40 + transicion / 20)
            gr.glVertex3f(+1, +1, 0)

            gr.glTexCoord2f(1 / 40 - transicion / 20, 39 / 40 + transicion / 20)
            gr.glVertex3f(-1, +1, 0)
            gr.glEnd()
        End If

        If Not (foto2 Is Nothing) Then
            ' Fades in over the first quarter of the cycle: transicion 0.125 gives an opacity of
            ' 0.5.
            Dim t_opacidad As Double = 1
            If transicion < 0.25 Then
                t_opacidad = transicion / 0.25
            End If

            foto2.SetAsActiveTexture(gr)

            gr.glBegin(GR.GL_QUADS)
            gr.glColor4f(1, 1, 1, t_opacidad)

            ' The margin goes from 3/40 at transicion 0 to 1/40 at transicion 1, which is where
            ' foto1 starts in the next cycle, so the zoom continues across the swap.
            gr.glTexCoord2f(3 / 40 - transicion / 20, 3 / 40 - transicion / 20)
            gr.glVertex3f(-1, -1, 0)

            gr.glTexCoord2f(37 / 40 + transicion / 20, 3 / 40 - transicion / 20)
            gr.glVertex3f(+1, -1, 0)

            gr.glTexCoord2f(37 / 40 + transicion / 20, 37 / 40 + transicion / 20)
            gr.glVertex3f(+1, +1, 0)

            gr.glTexCoord2f(3 / 40 - transicion / 20, 37 / 40 + transicion / 20)
            gr.glVertex3f(-1, +1, 0)
            gr.glEnd()
        End If
    End Sub

    Public Overrides Sub Precargar(ByVal gr As GR)
        PrecargarFoto(fotos.Item(0))
    End Sub

    Public Overrides Function Seleccion() As Integer
        Return -1
    End Function

End Class
