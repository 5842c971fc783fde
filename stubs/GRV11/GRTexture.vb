' Stand-in for the GRV11 wrapper's GRTexture: a GL texture made from a System.Drawing image, its
' bottom row uploaded first so that t = 0 is the picture's bottom edge.
Public Class GRTexture
    Private Const GL_LIB As String = "libGL.so.1"
    Private Const GL_RGBA As Integer = &H1908
    Private Const GL_BGRA As Integer = &H80E1
    Private Const GL_UNSIGNED_BYTE As Integer = &H1401
    Private Const GL_TEXTURE_MIN_FILTER As Integer = &H2801
    Private Const GL_TEXTURE_MAG_FILTER As Integer = &H2800
    Private Const GL_LINEAR As Integer = &H2601

    <DllImport(GL_LIB)> Private Shared Sub glGenTextures(ByVal n As Integer, ByRef textures As Integer)
    End Sub
    <DllImport(GL_LIB)> Private Shared Sub glDeleteTextures(ByVal n As Integer, ByRef textures As Integer)
    End Sub
    <DllImport(GL_LIB)> Private Shared Sub glBindTexture(ByVal target As Integer, ByVal texture As Integer)
    End Sub
    <DllImport(GL_LIB)> Private Shared Sub glTexParameteri(ByVal target As Integer, ByVal name As Integer, ByVal value As Integer)
    End Sub
    <DllImport(GL_LIB)> Private Shared Sub glTexImage2D(ByVal target As Integer, ByVal level As Integer, ByVal internalformat As Integer, ByVal width As Integer, ByVal height As Integer, ByVal border As Integer, ByVal format As Integer, ByVal type As Integer, ByVal pixels As Byte())
    End Sub

    Private id As Integer = 0
    Private width As Integer = 0
    Private height As Integer = 0

    ''' <summary>
    ''' The stand-in reads every image the same way, whatever the flag.
    ''' </summary>
    Public Sub CreateTextureFromBitmap(ByVal gr As GR, ByVal image As Image, ByVal flag As Boolean)
        If id = 0 Then
            glGenTextures(1, id)
            glBindTexture(GR.GL_TEXTURE_2D, id)
            glTexParameteri(GR.GL_TEXTURE_2D, GL_TEXTURE_MIN_FILTER, GL_LINEAR)
            glTexParameteri(GR.GL_TEXTURE_2D, GL_TEXTURE_MAG_FILTER, GL_LINEAR)
        End If
        UpdateTextureWithBitmapData(gr, image)
    End Sub

    Public Sub UpdateTextureWithBitmapData(ByVal gr As GR, ByVal image As Image)
        Using copia As New Bitmap(image.Width, image.Height, Imaging.PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(copia)
                g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                g.DrawImage(image, 0, 0, image.Width, image.Height)
            End Using
            Dim datos As Imaging.BitmapData = copia.LockBits(New Rectangle(0, 0, copia.Width, copia.Height), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
            width = copia.Width
            height = copia.Height
            ' Rows go bottom first.
            Dim filas(datos.Stride * height - 1) As Byte
            For y As Integer = 0 To height - 1
                Marshal.Copy(IntPtr.Add(datos.Scan0, (height - 1 - y) * datos.Stride), filas, y * datos.Stride, datos.Stride)
            Next
            copia.UnlockBits(datos)
            glBindTexture(GR.GL_TEXTURE_2D, id)
            glTexImage2D(GR.GL_TEXTURE_2D, 0, GL_RGBA, width, height, 0, GL_BGRA, GL_UNSIGNED_BYTE, filas)
        End Using
    End Sub

    ''' <summary>
    ''' False when the file is missing or is not a picture.
    ''' </summary>
    Public Function LoadTextureFromFile(ByVal gr As GR, ByVal file As String, ByVal flag As Boolean) As Boolean
        Try
            Using stream As System.IO.Stream = System.IO.File.OpenRead(file), image As Image = Image.FromStream(stream)
                CreateTextureFromBitmap(gr, image, flag)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub CreateCheckerboardTexture(ByVal gr As GR, ByVal w As Integer, ByVal h As Integer)
        Using bm As New Bitmap(w, h)
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    bm.SetPixel(x, y, If(((x \ 32) + (y \ 32)) Mod 2 = 0, Color.White, Color.Gray))
                Next
            Next
            CreateTextureFromBitmap(gr, bm, True)
        End Using
    End Sub

    Public Sub CreateBlankTexture(ByVal gr As GR, ByVal w As Integer, ByVal h As Integer)
        Using bm As New Bitmap(w, h)
            Using g As Graphics = Graphics.FromImage(bm)
                g.Clear(Color.Black)
            End Using
            CreateTextureFromBitmap(gr, bm, True)
        End Using
    End Sub

    Public Sub SetAsActiveTexture(ByVal gr As GR)
        glBindTexture(GR.GL_TEXTURE_2D, id)
    End Sub

    Public Sub DisposeOfTextureAndData(ByVal gr As GR)
        If id <> 0 Then glDeleteTextures(1, id)
        id = 0
    End Sub

    Public Function GetWidth() As Integer
        Return width
    End Function

    Public Function GetHeight() As Integer
        Return height
    End Function
End Class
