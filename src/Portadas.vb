''' <summary>
''' Gives a list the picture of each row from a path per row: an album's folder.jpg or a folder's
''' first photo. A path with no file behind it, or with a file that is not a picture, gives the
''' music icon, and so does a row past the list, which Pasamanos asks for when the list is empty.
''' </summary>
Public Class Portadas
    Implements PreviewProvider

    Private archivos As List(Of String)

    Public Sub New(ByVal archivos As List(Of String))
        Me.archivos = archivos
    End Sub

    Public Function GetPreview(ByVal index As Integer) As System.Drawing.Image Implements PreviewProvider.GetPreview
        If index < archivos.Count AndAlso System.IO.File.Exists(archivos(index)) Then
            Try
                Return New System.Drawing.Bitmap(archivos(index))
            Catch ex As ArgumentException
            End Try
        End If
        Return New System.Drawing.Bitmap(iconos_musica)
    End Function
End Class
