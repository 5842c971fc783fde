' Lets a screen ask for a texture of a string on every pass without rendering it again. Texto
' returns the cached texture or draws a new one. Calling Limpiar between passes frees the textures
' that were not asked for in the latest pass. All texture work goes through the GR context passed
' in.
Imports GRV11

''' <summary>
''' Caches one text texture per string. The three lists are parallel and share indices. Limpiar
''' drops and frees entries not requested since the previous Limpiar and clears the marks on the
''' rest.
''' </summary>
Public Class TextoCache
    Private textos As New List(Of String)
    Private texturas As New List(Of GRTexture)
    Private usados As New List(Of Boolean)

    Public Sub Limpiar(ByVal gr As GR)
        ' Walks backwards so that RemoveAt never shifts an entry not yet visited. Each texture is
        ' disposed before it is dropped from the list.
        For i As Integer = textos.Count - 1 To 0 Step -1
            If Not usados.Item(i) Then
                usados.RemoveAt(i)
                texturas.Item(i).DisposeOfTextureAndData(gr)
                texturas.RemoveAt(i)
                textos.RemoveAt(i)
            Else
                usados.Item(i) = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Renders onto a 512x64 bitmap. Measuring with a 4096-wide layout gives the full text width,
    ''' which is returned in ancho_texto. Centred text measured at 200x37 starts at (156, 13.5).
    ''' Otherwise the text starts at x 1 and is still centred vertically.
    ''' </summary>
    Private Function CrearTexturaTexto(ByVal gr As GR, ByVal texto As String, ByVal font As System.Drawing.Font, ByRef ancho_texto As Double, Optional ByVal centrado As Boolean = True) As GRTexture
        Dim tema_bitmap As New System.Drawing.Bitmap(512, 64, Imaging.PixelFormat.Format32bppArgb)
        Dim tema_graphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(tema_bitmap)

        Dim tama_texto As Drawing.SizeF = tema_graphics.MeasureString(texto, font, New System.Drawing.SizeF(4096, tema_bitmap.Height))
        ancho_texto = tama_texto.Width
        tema_graphics.Clear(System.Drawing.Color.Empty)

        tema_graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        If centrado Then
            tema_graphics.DrawString(texto, font, Drawing.Brushes.White, (tema_bitmap.Width - tama_texto.ToSize.Width) / 2, (tema_bitmap.Height - tama_texto.ToSize.Height) / 2)
        Else
            tema_graphics.DrawString(texto, font, Drawing.Brushes.White, 1, (tema_bitmap.Height - tama_texto.ToSize.Height) / 2)
        End If

        Dim txt As New GRTexture
        txt.CreateTextureFromBitmap(gr, tema_bitmap, True)
        tema_graphics.Dispose()
        tema_bitmap.Dispose()

        Return txt
    End Function

    Public Function Texto(ByVal gr As GR, ByVal decime As String)
        Dim ancho_texto As Double
        ' Lookup is by exact string equality. A miss renders left-aligned 24-point bold text and
        ' appends to all three lists, so their indices stay aligned.
        Dim x As Integer = textos.IndexOf(decime)

        If x >= 0 Then
            usados.Item(x) = True
            Return texturas.Item(x)
        Else
            textos.Add(decime)
            usados.Add(True)

            Dim txt As GRTexture = CrearTexturaTexto(gr, decime, New System.Drawing.Font("Trebuchet MS", 24, Drawing.FontStyle.Bold), ancho_texto, False)
            texturas.Add(txt)

            Return txt
        End If
    End Function
End Class
