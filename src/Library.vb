''' <summary>
''' Models a music collection laid out as folders. Each subfolder of Utilidades.carpetas_musica is
''' an artist, each subfolder of an artist is an album, and each file in an album is a song. Every
''' list property scans the disk on first read, sorts the result with the CompareTo methods and
''' keeps it, so later folder changes are not seen. MusicLibrary, Artist.Songs and Artist.Albums
''' each build their own Artist and Album objects while walking the tree. The same folder can
''' therefore be represented by distinct instances, depending on which list it came from.
''' </summary>
Public Class Album
    Implements IComparable(Of Album)

    Friend album_title As String
    Friend album_path As String
    Friend album_artist As Artist

    ''' <summary>
    ''' Stays Nothing until Songs is first read; the built list is then reused on every later read.
    ''' </summary>
    Private album_songs As List(Of Song) = Nothing

    Public ReadOnly Property Title() As String
        Get
            Return album_title
        End Get
    End Property

    Public Overloads ReadOnly Property Songs() As List(Of Song)
        Get
            If album_songs Is Nothing Then
                album_songs = New List(Of Song)
                ' Only files directly in the album folder become songs, with no filter on
                ' extension.
                For Each f As String In My.Computer.FileSystem.GetFiles(album_path)
                    Dim nueva_cancion As New Song
                    nueva_cancion.song_album = Me
                    nueva_cancion.song_path = f
                    nueva_cancion.song_title = My.Computer.FileSystem.GetName(f)
                    ' Title is the file name without the text after its last dot: "01.Intro.mp3"
                    ' becomes "01.Intro", while a name without a dot is kept whole.
                    If nueva_cancion.song_title.Contains(".") Then nueva_cancion.song_title = nueva_cancion.song_title.Substring(0, nueva_cancion.song_title.LastIndexOf("."))
                    album_songs.Add(nueva_cancion)
                Next
                ' Sorted by title, with ties broken by album and then by artist through
                ' Song.CompareTo.
                album_songs.Sort()
            End If

            Return album_songs
        End Get
    End Property

    Public ReadOnly Property Artist() As Artist
        Get
            Return album_artist
        End Get
    End Property

    ''' <summary>
    ''' Albums are ordered by title using Visual Basic string comparison; equal titles fall back to
    ''' the artist name, so the result is 0 only when both the title and the artist name match.
    ''' </summary>
    Public Function CompareTo(ByVal other As Album) As Integer Implements System.IComparable(Of Album).CompareTo
        If (Me.Title < other.Title) Then Return -1
        If (Me.Title = other.Title) Then Return Me.album_artist.CompareTo(other.album_artist)
        Return 1
    End Function
End Class

Public Class Artist
    Implements IComparable(Of Artist)

    Friend artist_name As String
    Friend artist_path As String

    Private artist_albums As List(Of Album)
    Private artist_songs As List(Of Song)

    Public ReadOnly Property Name() As String
        Get
            Return artist_name
        End Get
    End Property

    ''' <summary>
    ''' Each subfolder of the artist folder becomes an album that points back to this artist; files
    ''' lying directly in the artist folder are not listed.
    ''' </summary>
    Public ReadOnly Property Albums() As List(Of Album)
        Get
            If artist_albums Is Nothing Then
                artist_albums = New List(Of Album)
                For Each d As String In My.Computer.FileSystem.GetDirectories(artist_path)
                    Dim nuevo_album As New Album
                    nuevo_album.album_artist = Me
                    nuevo_album.album_path = d
                    nuevo_album.album_title = My.Computer.FileSystem.GetName(d)
                    artist_albums.Add(nuevo_album)
                Next
                artist_albums.Sort()
            End If

            Return artist_albums
        End Get
    End Property

    ''' <summary>
    ''' Collects the files of every album subfolder into one list sorted by title. The Album objects
    ''' made here are separate from those in Albums, so comparing a song's Album with an entry of
    ''' Albums by reference finds no match.
    ''' </summary>
    Public ReadOnly Property Songs() As List(Of Song)
        Get
            If artist_songs Is Nothing Then
                artist_songs = New List(Of Song)
                For Each d As String In My.Computer.FileSystem.GetDirectories(artist_path)
                    Dim nuevo_album As New Album
                    nuevo_album.album_artist = Me
                    nuevo_album.album_path = d
                    nuevo_album.album_title = My.Computer.FileSystem.GetName(d)

                    For Each f As String In My.Computer.FileSystem.GetFiles(d)
                        Dim nueva_cancion As New Song
                        nueva_cancion.song_album = nuevo_album
                        nueva_cancion.song_path = f
                        nueva_cancion.song_title = My.Computer.FileSystem.GetName(f)
                        If nueva_cancion.song_title.Contains(".") Then nueva_cancion.song_title = nueva_cancion.song_title.Substring(0, nueva_cancion.song_title.LastIndexOf("."))

                        artist_songs.Add(nueva_cancion)
                    Next
                Next
                artist_songs.Sort()
            End If

            Return artist_songs
        End Get
    End Property

    Public Function CompareTo(ByVal other As Artist) As Integer Implements System.IComparable(Of Artist).CompareTo
        If (Me.Name < other.Name) Then Return -1
        ' Equal names return 0, which ends the tie-breaking chain of the Album and Song
        ' comparisons.
        If (Me.Name = other.Name) Then Return 0
        Return 1
    End Function
End Class

''' <summary>
''' Each of the three lists rescans the music folder on its own, and none shares objects with the
''' others.
''' </summary>
Public Class MusicLibrary
    Private library_artists As List(Of Artist) = Nothing
    Private library_albums As List(Of Album) = Nothing
    Private library_songs As List(Of Song) = Nothing

    Public ReadOnly Property Artists() As List(Of Artist)
        Get
            If library_artists Is Nothing Then
                library_artists = New List(Of Artist)
                ' Only subfolders of the music folder count as artists; loose files there are
                ' skipped.
                For Each d As String In My.Computer.FileSystem.GetDirectories(Utilidades.carpetas_musica)
                    Dim nuevo_artista As New Artist
                    nuevo_artista.artist_name = My.Computer.FileSystem.GetName(d)
                    nuevo_artista.artist_path = d
                    library_artists.Add(nuevo_artista)
                Next
                library_artists.Sort()
            End If
            Return library_artists
        End Get
    End Property

    Public ReadOnly Property Albums() As List(Of Album)
        Get
            If library_albums Is Nothing Then
                library_albums = New List(Of Album)
                ' Albums of all artists are gathered into one list, each linked to an Artist built
                ' for this walk.
                For Each d As String In My.Computer.FileSystem.GetDirectories(Utilidades.carpetas_musica)
                    Dim nuevo_artista As New Artist
                    nuevo_artista.artist_name = My.Computer.FileSystem.GetName(d)
                    nuevo_artista.artist_path = d

                    For Each a As String In My.Computer.FileSystem.GetDirectories(d)
                        Dim nuevo_album As New Album
                        nuevo_album.album_artist = nuevo_artista
                        nuevo_album.album_path = a
                        nuevo_album.album_title = My.Computer.FileSystem.GetName(a)
                        library_albums.Add(nuevo_album)
                    Next
                Next
                library_albums.Sort()
            End If
            Return library_albums
        End Get
    End Property

    Public ReadOnly Property Songs() As List(Of Song)
        Get
            If library_songs Is Nothing Then
                library_songs = New List(Of Song)
                ' Walks all three levels; a file counts as a song only when it sits inside an
                ' album folder, two levels below the music folder.
                For Each d As String In My.Computer.FileSystem.GetDirectories(Utilidades.carpetas_musica)
                    Dim nuevo_artista As New Artist
                    nuevo_artista.artist_name = My.Computer.FileSystem.GetName(d)
                    nuevo_artista.artist_path = d

                    For Each a As String In My.Computer.FileSystem.GetDirectories(d)
                        Dim nuevo_album As New Album
                        nuevo_album.album_artist = nuevo_artista
                        nuevo_album.album_path = a
                        nuevo_album.album_title = My.Computer.FileSystem.GetName(a)

                        For Each f As String In My.Computer.FileSystem.GetFiles(a)
                            Dim nueva_cancion As New Song
                            nueva_cancion.song_album = nuevo_album
                            nueva_cancion.song_path = f
                            nueva_cancion.song_title = My.Computer.FileSystem.GetName(f)
                            If nueva_cancion.song_title.Contains(".") Then nueva_cancion.song_title = nueva_cancion.song_title.Substring(0, nueva_cancion.song_title.LastIndexOf("."))

                            library_songs.Add(nueva_cancion)
                        Next
                    Next
                Next
                library_songs.Sort()
            End If
            Return library_songs
        End Get
    End Property
End Class

Public Class Song
    Implements IComparable(Of Song)

    Friend song_title As String
    Friend song_path As String
    Friend song_album As Album

    ''' <summary>
    ''' Songs are ordered by title; equal titles defer to the album order, so two songs named
    ''' "Intro" on albums "A" and "B" sort with album "A" first.
    ''' </summary>
    Public Function CompareTo(ByVal other As Song) As Integer Implements System.IComparable(Of Song).CompareTo
        If (Me.Title < other.Title) Then Return -1
        If (Me.Title = other.Title) Then Return song_album.CompareTo(other.song_album)
        Return 1
    End Function

    Public ReadOnly Property Title() As String
        Get
            Return song_title
        End Get
    End Property

    Public ReadOnly Property Path() As String
        Get
            Return song_path
        End Get
    End Property

    Public ReadOnly Property Artist() As Artist
        Get
            ' Reached through the album, so a song always reports the artist of the Album object
            ' it was built with.
            Return song_album.album_artist
        End Get
    End Property

    Public ReadOnly Property Album() As Album
        Get
            Return song_album
        End Get
    End Property
End Class
