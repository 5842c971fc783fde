''' <summary>
''' Calls the program's shared helpers and the Pasamanos list directly, without a window. It covers
''' the language file lookup, how song names are trimmed from file names, and how the list clamps
''' its selection and signals going back or leaving.
''' </summary>
Public Class ReglasTests
    <Fact>
    Sub ElArchivoDeIdiomaTraduceCadaTextoDelMenu()
        CargarIdioma("Espanol")
        ' The keys are given without accents and in a different case from the translations
        ' returned.
        Assert.Equal("Música", _T("Musica"))
        Assert.Equal("Al azar", _T("al azar"))
        Assert.Equal("Listas", _T("Listas"))
        ' An unknown key comes back upper-cased.
        Assert.Equal("NADA", _T("nada"))
    End Sub

    <Fact>
    Sub ElNombreDelTemaPierdeNumeroGuionYExtension()
        Assert.Equal("Tema", NombreDelTema("01 - Tema.mp3"))
        ' The track number is removed whether or not there are spaces around the dash. A name that
        ' is only a number stays whole.
        Assert.Equal("Tema", NombreDelTema("07-Tema.wav"))
        Assert.Equal("1999", NombreDelTema("1999.mp3"))
        ' Only the last extension goes, and a name with no dot is left unchanged.
        Assert.Equal("a.b", NombreDelTema("a.b.mp3"))
        Assert.Equal("Sinpunto", NombreDelTema("Sinpunto"))
    End Sub

    <Fact>
    Sub ElPasamanosNoSaleDeSusFilasYDistingueVolverDeSalir()
        Dim lista As New Pasamanos("t", iconos_musica)
        lista.Agregar("a")
        lista.Agregar("b")
        ' Up at row 0 stays at 0. Two Downs from 0 stop at the last row, 1.
        lista.Entrada(kEntradas.kUp)
        Assert.Equal(0, lista.Seleccion)
        lista.Entrada(kEntradas.kDown)
        lista.Entrada(kEntradas.kDown)
        Assert.Equal(1, lista.Seleccion)
        ' Back gives -1, meaning return one level. Cancel gives -1000, meaning leave, even on a
        ' list with no rows.
        lista.Entrada(kEntradas.kBack)
        Assert.Equal(-1, lista.Seleccion)
        Dim otra As New Pasamanos("t", iconos_musica)
        otra.Entrada(kEntradas.kCancel)
        Assert.Equal(-1000, otra.Seleccion)
    End Sub
End Class
