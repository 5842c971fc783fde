''' <summary>
''' Plays generated clips two ways. The first goes through the videoclips section of a running
''' Programa, and the second uses a bare VLC player that reports each frame to a FrameConsumer. The
''' clips come from ffmpeg at known sizes, so frame width, height, stride and aspect can be checked
''' exactly.
''' </summary>
Public Class VideosTests
    <Fact>
    Sub ElPrimerClipSuenaYAlTerminarPasaAlSiguiente()
        Dim clips As String = CarpetaNueva()
        EscribirClip(Path.Combine(clips, "a.mp4"), "320x240", 1)
        EscribirClip(Path.Combine(clips, "b.mp4"), "640x360", 1)
        Dim programa As New Programa
        Try
            carpetas_videoclips = clips

            ' From entry 0, two Lefts reach entry 2, the videoclips section.
            programa.Pulsar(Keys.Left)
            programa.Pulsar(Keys.Left)
            programa.Pulsar(Keys.Enter, True)
            Assert.IsType(Of PasaVideos)(programa.pantalla)
            Assert.True(Esperar(Function() Utilidades.vlc.isPlaying, 5000))
            ' When the first one-second clip ends, the selection moves to row 1 and the second
            ' clip starts playing.
            Assert.True(Esperar(Function() programa.pantalla.Seleccion = 1, 8000))
            Assert.True(Esperar(Function() Utilidades.vlc.isPlaying, 5000))
            programa.Pulsar(Keys.Escape, True)
            Assert.IsType(Of Calesita)(programa.pantalla)
        Finally
            programa.Cerrar()
        End Try
    End Sub

    ''' <summary>
    ''' Keeps only the last frame's sizes and a count of the frames received.
    ''' </summary>
    Private Class Fotogramas
        Implements FrameConsumer
        Public cuantos As Integer = 0
        Public ancho, alto, paso As Integer
        Public aspecto As Single

        Public Sub ConsumeFrame(ByVal width As Integer, ByVal height As Integer, ByVal stride As Integer, ByVal aspect_ratio As Single, ByVal pixels As IntPtr) Implements FrameConsumer.ConsumeFrame
            ancho = width
            alto = height
            paso = stride
            aspecto = aspect_ratio
            cuantos += 1
        End Sub
    End Class

    <Fact>
    Sub CadaFotogramaLlegaConElTamanoDelClip()
        Dim clip As String = Path.Combine(CarpetaNueva(), "c.mp4")
        EscribirClip(clip, "640x360", 1)
        Dim fotogramas As New Fotogramas
        Dim reproductor As New VLC(fotogramas)
        Try
            reproductor.addTarget(clip)
            ' Adding one clip gives a playlist of one.
            Assert.Equal(1, reproductor.playlistCount)
            reproductor.play()
            Assert.True(Esperar(Function() fotogramas.cuantos > 5, 5000))
            ' The stride is 640 × 4 bytes = 2560, which is four bytes per pixel.
            Assert.Equal({640, 360, 2560}, {fotogramas.ancho, fotogramas.alto, fotogramas.paso})
            ' 640 / 360 ≈ 1.778, checked to three decimals.
            Assert.Equal(16 / 9, fotogramas.aspecto, 3)
            ' After stopping, nothing plays, and clearing leaves zero entries.
            reproductor._stop()
            Assert.False(reproductor.playing)
            reproductor.playlistClear()
            Assert.Equal(0, reproductor.playlistCount)
        Finally
            ' Frees the player whatever the outcome.
            reproductor.Free()
        End Try
    End Sub
End Class
