Public Class InicioTests
    <Fact>
    Sub LaCalesitaGiraVuelveDeUnaSeccionYEscapeCierraElPrograma()
        Dim programa As New Programa
        Try
            Assert.IsType(Of Calesita)(programa.pantalla)
            programa.Pulsar(Keys.Left)
            Assert.Equal(1, programa.pantalla.Seleccion)
            programa.Pulsar(Keys.Right)
            programa.Pulsar(Keys.Right)
            Assert.Equal(3, programa.pantalla.Seleccion)

            ' Backspace leaves the section and the carousel fades in again on the same entry.
            carpetas_peliculas = CarpetaNueva()
            programa.Pulsar(Keys.Enter, True)
            Assert.IsType(Of PasaVideos)(programa.pantalla)
            programa.Pulsar(Keys.Back, True)
            Assert.IsType(Of Calesita)(programa.pantalla)
            Assert.Equal(3, programa.pantalla.Seleccion)

            programa.Pulsar(Keys.Escape)
            Assert.True(Esperar(Function() programa.IsDisposed, 2000))
            ' Closing freed BASS: nothing plays any more.
            Dim tema As String = Path.Combine(CarpetaNueva(), "tema.wav")
            EscribirWav(tema, 100)
            Assert.False(Utilidades.bass.Play(tema))
        Finally
            programa.Cerrar()
        End Try
    End Sub

    <Fact>
    Sub EscapeVuelveALaCalesitaDesdeCualquierNivel()
        Dim musica As String = CarpetaNueva()
        EscribirWav(Path.Combine(musica, "Artista", "Album", "01 - Uno.wav"), 1000)
        Dim programa As New Programa
        Try
            carpetas_musica = musica
            programa.Pulsar(Keys.Enter, True)
            programa.Pulsar(Keys.Enter, True)
            programa.Pulsar(Keys.Enter, True)
            Assert.IsType(Of Pasamanos)(programa.pantalla)
            programa.Pulsar(Keys.Escape, True)
            Assert.IsType(Of Calesita)(programa.pantalla)
        Finally
            programa.Cerrar()
        End Try
    End Sub
End Class
