''' <summary>
''' Loads a key=value translation file into two parallel lists and looks keys up case-insensitively;
''' an unknown key comes back uppercased.
''' </summary>
Public Class Idioma
    Private claves As New List(Of String)
    Private traduccion As New List(Of String)

    Public Sub New(ByVal archivo As String)
        Dim texto As String = My.Computer.FileSystem.ReadAllText(archivo)
        For Each linea In texto.Split(vbCrLf)
            Dim partes As String() = linea.Split("=")
            ' Lines without exactly one "=" are skipped, so a value cannot contain "=".
            If partes.Length = 2 Then
                claves.Add(partes(0).Trim.ToUpper)
                traduccion.Add(partes(1).Trim)
            End If
        Next
    End Sub

    Public Function T(ByVal clave As String)
        clave = clave.ToUpper
        If claves.Contains(clave) Then
            Return traduccion(claves.IndexOf(clave))
        Else
            Return clave
        End If
    End Function
End Class
