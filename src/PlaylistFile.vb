''' <summary>
''' Defines a playlist file held as an ordered list of track paths that can be loaded, edited and
''' saved, with one subclass for M3U and one for PLS. Both subclasses read the whole file, split it
''' on carriage returns and drop a leading line feed from each line, so CRLF and CR line ends parse
''' the same way. Tema, Delete, Insert and Move take zero-based indexes into the list. Temas returns
''' that list directly, so changes made through it show up in Count and SaveToFile.
''' </summary>
Public MustInherit Class PlaylistFile
    Public MustOverride Function LoadFromFile(ByVal filename As String) As Boolean
    Public MustOverride Function SaveToFile(ByVal filename As String) As Boolean
    Public MustOverride ReadOnly Property Count() As Integer
    Default Public MustOverride ReadOnly Property Tema(ByVal index As Integer) As String
    Public MustOverride ReadOnly Property Temas() As List(Of String)
    Public MustOverride Sub Delete(ByVal index As Integer)
    Public MustOverride Sub Insert(ByVal index As Integer, ByVal tema As String)
    Public MustOverride Sub Move(ByVal source As Integer, ByVal destination As Integer)
End Class

Public Class PlaylistFileM3U
    Inherits PlaylistFile

    ''' <summary>
    ''' arch holds the paths, and extinf holds the #EXTINF line that came before each one, or "" if
    ''' there was none. Every method keeps the two lists the same length and order.
    ''' </summary>
    Dim arch As New List(Of String)
    Dim extinf As New List(Of String)

    Public Overrides Function LoadFromFile(ByVal filename As String) As Boolean
        Dim lines() As String
        Dim this_extinf As String = ""


        lines = My.Computer.FileSystem.ReadAllText(filename).Split(Chr(13))
        arch.Clear() : extinf.Clear()
        For Each line As String In lines
            line = Trim(line)
            If line.StartsWith(Chr(10)) Then line = line.Substring(1)
            ' An #EXTINF line is held, attached to the next path, then cleared, so it describes
            ' only that entry.
            If line.StartsWith("#EXTINF:") Then
                this_extinf = line
            Else
                ' Blank lines, other # directives and directory paths are skipped.
                If (line <> "") And (Not line.StartsWith("#")) And (Not My.Computer.FileSystem.DirectoryExists(line)) Then
                    ' Paths with no URL scheme, UNC prefix or drive are resolved against the
                    ' playlist's folder: a.mp3 in C:\m\list.m3u becomes C:\m\a.mp3.
                    If (Not line.Contains("://")) And (Not line.Contains("\\")) And (Not line.Contains(":\")) Then line = My.Computer.FileSystem.GetParentPath(filename) & "\" & line
                    arch.Add(line)
                    extinf.Add(this_extinf)
                    this_extinf = ""
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Inserts the copy first, then removes the original, whose index has moved up by one if it sat
    ''' at or after destination. Moving 2 to 0 in A,B,C gives C,A,B. Moving 0 to 2 gives B,A,C,
    ''' because the copy lands before the item that was at destination.
    ''' </summary>
    Public Overrides Sub Move(ByVal source As Integer, ByVal destination As Integer)
        arch.Insert(destination, arch(source))
        extinf.Insert(destination, extinf(source))
        If source < destination Then
            arch.RemoveAt(source)
            extinf.RemoveAt(source)
        Else
            arch.RemoveAt(source + 1)
            extinf.RemoveAt(source + 1)
        End If
    End Sub

    Public Overrides Function SaveToFile(ByVal filename As String) As Boolean
        Dim tempfile As String
        Dim x As Integer

        ' Writes an #EXTM3U header, then for each entry a blank line, its #EXTINF line if one was
        ' kept, and the path, all with CRLF line ends.
        tempfile = "#EXTM3U" & Chr(13) & Chr(10)
        For x = 0 To arch.Count - 1
            tempfile &= Chr(13) & Chr(10)
            If extinf.Item(x) <> "" Then tempfile &= extinf.Item(x) & Chr(13) & Chr(10)
            tempfile &= arch.Item(x) & Chr(13) & Chr(10)
        Next
        My.Computer.FileSystem.WriteAllText(filename, tempfile, False)
        Return True
    End Function

    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return arch.Count
        End Get
    End Property

    Default Public Overrides ReadOnly Property Tema(ByVal index As Integer) As String
        Get
            Return arch(index)
        End Get
    End Property

    Public Overrides ReadOnly Property Temas() As System.Collections.Generic.List(Of String)
        Get
            Return arch
        End Get
    End Property

    Public Overrides Sub Delete(ByVal index As Integer)
        arch.RemoveAt(index)
        extinf.RemoveAt(index)
    End Sub

    Public Overrides Sub Insert(ByVal index As Integer, ByVal tema As String)
        arch.Insert(index, tema)
        ' Inserted entries get an empty #EXTINF, which keeps both lists aligned, and they are
        ' saved without one.
        extinf.Insert(index, "")
    End Sub
End Class

Public Class PlaylistFilePLS
    Inherits PlaylistFile

    Dim file As New List(Of String)

    Public Overrides Function LoadFromFile(ByVal filename As String) As Boolean
        Dim this_line() As String
        Dim lines() As String

        file.Clear()
        lines = My.Computer.FileSystem.ReadAllText(filename).Split(Chr(13))
        For Each line As String In lines
            If line.StartsWith(Chr(10)) Then line = line.Substring(1)
            ' Only File lines are read; titles, lengths and the entry count are ignored. Splitting
            ' at the first = keeps any = that appears inside the path.
            If line.StartsWith("File") Then
                this_line = line.Split(New Char() {"="c}, 2)
                file.Add(this_line(1).Trim())
            End If
        Next
        Return True
    End Function

    Public Overrides Sub Move(ByVal source As Integer, ByVal destination As Integer)
        file.Insert(destination, file(source))
        If source < destination Then
            file.RemoveAt(source)
        Else
            file.RemoveAt(source + 1)
        End If
    End Sub

    Public Overrides Function SaveToFile(ByVal filename As String) As Boolean
        Dim tempfile As String
        Dim x As Integer

        ' Numbers the entries from File1, then writes NumberOfEntries, taken from the current
        ' list, and Version=2.
        tempfile = "[playlist]" & Chr(13) & Chr(10) & "NumberOfEntries=" & file.Count.ToString & Chr(13) & Chr(10)
        For x = 0 To file.Count - 1
            tempfile &= Chr(13) & Chr(10) & "File" & (x + 1).ToString & "=" & file(x)
        Next
        tempfile &= Chr(13) & Chr(10) & "Version=2" & Chr(13) & Chr(10)
        My.Computer.FileSystem.WriteAllText(filename, tempfile, False)
        Return True
    End Function

    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return file.Count
        End Get
    End Property

    Default Public Overrides ReadOnly Property Tema(ByVal index As Integer) As String
        Get
            Return file(index)
        End Get
    End Property

    Public Overrides ReadOnly Property Temas() As System.Collections.Generic.List(Of String)
        Get
            Return file
        End Get
    End Property

    Public Overrides Sub Delete(ByVal index As Integer)
        file.RemoveAt(index)
    End Sub

    Public Overrides Sub Insert(ByVal index As Integer, ByVal tema As String)
        file.Insert(index, tema)
    End Sub
End Class
