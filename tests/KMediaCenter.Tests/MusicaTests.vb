''' <summary>
''' Exercises music playback in two ways. The first goes through Programa's key handling from the
''' carousel down to a playing song, for both library browsing and M3U lists. The second calls
''' Playlist, the M3U and PLS readers and Portadas directly. The WAV files are silent and built to
''' exact lengths, so Total and Posicion can be checked in milliseconds. Each case that starts sound
''' ends it in Finally, through Cerrar or NosFuimos.
''' </summary>
Public Class MusicaTests
    <Fact>
    Sub DeArtistaAAlbumATemaSuenaYSeVuelveALaLista()
        Dim musica As String = CarpetaNueva()
        Dim album As String = Path.Combine(musica, "Artista", "Album")
        ' Ten-second songs are still playing when their position and length are checked.
        EscribirWav(Path.Combine(album, "01 - Uno.wav"), 10000)
        EscribirWav(Path.Combine(album, "02 - Dos.wav"), 10000)
        Dim programa As New Programa
        Try
            carpetas_musica = musica

            programa.Pulsar(Keys.Enter, True)
            programa.Pulsar(Keys.Enter, True)
            programa.Pulsar(Keys.Enter, True)
            ' The fourth Enter opens the album's song list. Down selects its second row, and Enter
            ' plays it.
            programa.Pulsar(Keys.Enter, True)
            programa.Pulsar(Keys.Down)
            programa.Pulsar(Keys.Enter, True)
            Assert.IsType(Of ReproductorMusica)(programa.pantalla)
            Assert.Equal(Path.Combine(album, "02 - Dos.wav"), programa.playlist.Tema)

            ' In the player, Up moves from song 02 back to song 01.
            programa.Pulsar(Keys.Up)
            Assert.Equal(Path.Combine(album, "01 - Uno.wav"), programa.playlist.Tema)
            ' PageDown moves a song that has just started to somewhere between 5 and 7 seconds.
            ' Total matches the 10000 ms written.
            programa.Pulsar(Keys.PageDown)
            Assert.InRange(programa.playlist.Posicion, 5000, 7000)
            Assert.Equal(10000, programa.playlist.Total)

            ' Left goes back to the song list while the song plays on.
            programa.Pulsar(Keys.Left, True)
            Assert.IsType(Of Pasamanos)(programa.pantalla)
            Assert.Equal(Path.Combine(album, "01 - Uno.wav"), programa.playlist.Tema)
        Finally
            programa.Cerrar()
        End Try
    End Sub

    <Fact>
    Sub UnaListaM3USuenaDesdeSuPrimerTemaYAlAzarTomaUnTemaDeLaBiblioteca()
        Dim musica As String = CarpetaNueva()
        EscribirWav(Path.Combine(musica, "Artista", "Album", "01 - Uno.wav"), 10000)
        EscribirWav(Path.Combine(musica, "Artista", "Album", "02 - Dos.wav"), 10000)
        ' The list names the songs in reverse order, with paths relative to the library folder.
        File.WriteAllText(Path.Combine(musica, "lista.m3u"), "#EXTM3U" & vbCrLf & "Artista/Album/02 - Dos.wav" & vbCrLf & "Artista/Album/01 - Uno.wav" & vbCrLf)
        Dim programa As New Programa
        Try
            carpetas_musica = musica

            programa.Pulsar(Keys.Enter, True)
            ' Four Downs from row 0 reach the Listas row. Enter opens the lists, and a second
            ' Enter plays lista.m3u from its first line, song 02.
            For i As Integer = 1 To 4
                programa.Pulsar(Keys.Down)
            Next
            programa.Pulsar(Keys.Enter, True)
            programa.Pulsar(Keys.Enter, True)
            Assert.IsType(Of ReproductorMusica)(programa.pantalla)
            Assert.EndsWith("02 - Dos.wav", programa.playlist.Tema)

            programa.Pulsar(Keys.Left, True)
            programa.Pulsar(Keys.Back, True)
            ' After returning to the music menu, three Downs reach Al azar.
            For i As Integer = 1 To 3
                programa.Pulsar(Keys.Down)
            Next
            programa.Pulsar(Keys.Enter, True)
            Assert.IsType(Of ReproductorMusica)(programa.pantalla)
            ' The random pick can be either song, so only the album folder is checked.
            Assert.StartsWith(Path.Combine(musica, "Artista", "Album"), programa.playlist.Tema)
        Finally
            programa.Cerrar()
        End Try
    End Sub

    <Fact>
    Sub EnUnaBibliotecaVaciaElegirNoAbreNadaYSeQuedaEnLaLista()
        Dim programa As New Programa
        Try
            carpetas_musica = CarpetaNueva()
            ' A list file with no lines leaves the Listas section with nothing to play.
            File.WriteAllText(Path.Combine(carpetas_musica, "vacia.m3u"), "")
            programa.Pulsar(Keys.Enter, True)
            programa.Pulsar(Keys.Enter, True)
            ' Artistas is empty: Enter builds it again.
            programa.Pulsar(Keys.Enter, True)
            Assert.IsType(Of Pasamanos)(programa.pantalla)
            programa.Pulsar(Keys.Back, True)
            For i As Integer = 1 To 3
                programa.Pulsar(Keys.Down)
            Next
            ' Al azar with no songs stays in the music menu, one level above the carousel.
            programa.Pulsar(Keys.Enter, True)
            Assert.IsType(Of Pasamanos)(programa.pantalla)
            Assert.Equal("", programa.playlist.Tema)
            ' So does a list file with no songs, in the Listas list.
            For i As Integer = 1 To 4
                programa.Pulsar(Keys.Down)
            Next
            programa.Pulsar(Keys.Enter, True)
            programa.Pulsar(Keys.Enter, True)
            Assert.IsType(Of Pasamanos)(programa.pantalla)
            Assert.Equal("", programa.playlist.Tema)
            ' Two Backspaces go from the Listas list to the menu, then to the carousel.
            programa.Pulsar(Keys.Back, True)
            programa.Pulsar(Keys.Back, True)
            Assert.IsType(Of Calesita)(programa.pantalla)
        Finally
            programa.Cerrar()
        End Try
    End Sub

    <Fact>
    Sub ElOrdenSigueAlTerminarCadaTemaYSeCortaTrasElUltimo()
        Dim carpeta As String = CarpetaNueva()
        Dim temas As New List(Of String) From {Path.Combine(carpeta, "a.wav"), Path.Combine(carpeta, "b.wav")}
        EscribirWav(temas(0), 300)
        ' Song b has the same 300 ms at half the sample rate, so Total is the same for both.
        EscribirWav(temas(1), 300, 22050)
        Dim largo As String = Path.Combine(carpeta, "largo")
        EscribirWav(largo, 2000)
        Dim lista As New Playlist
        Try
            lista.UsarEstosTemas(temas)
            ' With no further call, song a ends and b starts within two seconds. After b ends,
            ' Tema is empty and Total is 1.
            lista.PonerTema(0)
            Assert.Equal(300, lista.Total)
            Assert.True(Esperar(Function() lista.Tema = temas(1), 2000))
            Assert.Equal(300, lista.Total)
            Assert.True(Esperar(Function() lista.Tema = "", 2000))
            Assert.Equal(1, lista.Total)
            ' A new list stops the song and waits for one of its own to be chosen.
            lista.PonerTema(0)
            lista.UsarEstosTemas(New List(Of String) From {largo, largo})
            Esperar(300)
            Assert.Equal("", lista.Tema)
            ' A choice past the list fails alone, and a name with no extension plays.
            Assert.Throws(Of ArgumentOutOfRangeException)(Sub() lista.PonerTema(2))
            lista.PonerTema(0)
            Assert.Equal(largo, lista.Tema)
            ' An empty list gives PonerAlAzar nothing to pick, so Tema stays empty.
            lista.UsarEstosTemas(New List(Of String))
            lista.PonerAlAzar()
            Assert.Equal("", lista.Tema)
        Finally
            ' Stops the list whatever the outcome.
            lista.NosFuimos()
        End Try
    End Sub

    <Fact>
    Sub LasListasM3UYPLSSeLeenYSeGuardan()
        Dim carpeta As String = CarpetaNueva()
        Dim m3u As String = Path.Combine(carpeta, "lista.m3u")
        ' The #EXTINF and blank lines do not become entries. The backslash path is taken relative
        ' to the list's folder, and the URL is kept as written.
        File.WriteAllText(m3u, "#EXTM3U" & vbCrLf & "#EXTINF:3,Uno" & vbCrLf & "Album\01 - Uno.wav" & vbCrLf & vbCrLf & "http://radio/2" & vbCrLf)
        Dim lista As New PlaylistFileM3U
        Assert.True(lista.LoadFromFile(m3u))
        Assert.Equal(New List(Of String) From {carpeta & "\Album\01 - Uno.wav", "http://radio/2"}, lista.Temas)
        Assert.True(lista.SaveToFile(m3u))
        ' Saving writes absolute paths, keeps the #EXTINF line above its entry, and puts a blank
        ' line between entries.
        Assert.Equal("#EXTM3U" & vbCrLf & vbCrLf & "#EXTINF:3,Uno" & vbCrLf & carpeta & "\Album\01 - Uno.wav" & vbCrLf & vbCrLf & "http://radio/2" & vbCrLf, File.ReadAllText(m3u))

        Dim pls As String = Path.Combine(carpeta, "lista.pls")
        ' File2 comes before File1, and one value itself holds an =. Entries load in file order,
        ' and the value is split at the first =.
        File.WriteAllText(pls, "[playlist]" & vbCrLf & "File2=/b.wav" & vbCrLf & "Title2=B" & vbCrLf & "File1=/x=1/a.wav" & vbCrLf)
        Dim otra As New PlaylistFilePLS
        Assert.True(otra.LoadFromFile(pls))
        Assert.Equal(New List(Of String) From {"/b.wav", "/x=1/a.wav"}, otra.Temas)
        ' A save followed by a load gives back the same two entries.
        Assert.True(otra.SaveToFile(pls))
        Assert.True(otra.LoadFromFile(pls))
        Assert.Equal(New List(Of String) From {"/b.wav", "/x=1/a.wav"}, otra.Temas)
    End Sub

    <Fact>
    Sub LaPortadaEsElFolderJpgDelAlbumOElIconoDeMusica()
        Dim carpeta As String = CarpetaNueva()
        Dim tapa As String = Path.Combine(carpeta, "folder.jpg")
        EscribirFoto(tapa, 30, 20)
        Dim portadas As New Portadas(New List(Of String) From {tapa, Path.Combine(carpeta, "falta", "folder.jpg")})
        ' An existing folder.jpg is used at its own size. A missing one falls back to the music
        ' icon.
        Assert.Equal(New Size(30, 20), portadas.GetPreview(0).Size)
        Assert.Equal(New Bitmap(iconos_musica).Size, portadas.GetPreview(1).Size)
        ' An empty list still asks for its first row.
        Assert.Equal(New Bitmap(iconos_musica).Size, New Portadas(New List(Of String)).GetPreview(0).Size)
    End Sub
End Class
