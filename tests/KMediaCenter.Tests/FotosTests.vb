''' <summary>
''' Drives the photo section through the program's own key handling, then steps a slideshow by hand
''' with no program around it. The first case builds a folder tree with a real photo, a fake one and
''' a picture-less folder, and walks carousel, rows, slideshow and back. The second counts animation
''' steps until the fade to black ends. Each Programa is closed in Finally so the next case starts
''' clean.
''' </summary>
Public Class FotosTests
    <Fact>
    Sub CadaCarpetaConFotosEsUnaFilaYLeftCortaLaPresentacion()
        Dim fotos As String = CarpetaNueva()
        EscribirFoto(Path.Combine(fotos, "Casa", "a.jpg"), 800, 600)
        EscribirFoto(Path.Combine(fotos, "Viaje", "b.jpg"), 300, 500)
        ' A file that is not a picture is Viaje's cover and its first photo.
        File.WriteAllText(Path.Combine(fotos, "Viaje", "a.jpg"), "no es una foto")
        Directory.CreateDirectory(Path.Combine(fotos, "Notas"))
        File.WriteAllText(Path.Combine(fotos, "Notas", "nota.txt"), "")
        Dim programa As New Programa
        Try
            carpetas_fotos = fotos

            ' From carousel entry 0, Left moves to entry 1, which Enter opens as the photo rows.
            programa.Pulsar(Keys.Left)
            programa.Pulsar(Keys.Enter, True)
            ' Three Downs from row 0 would pass the last row, but the selection stops at it.
            For i As Integer = 1 To 3
                programa.Pulsar(Keys.Down)
            Next
            ' Notas holds no picture, so Viaje is the last row.
            Assert.Equal(1, programa.pantalla.Seleccion)
            ' Viaje's first file is not a picture, and the slideshow still opens.
            programa.Pulsar(Keys.Enter, True)
            Assert.IsType(Of Presentacion)(programa.pantalla)
            ' Left cuts the slideshow and returns to the rows, and Backspace then returns to the
            ' carousel.
            programa.Pulsar(Keys.Left, True)
            Assert.IsType(Of Pasamanos)(programa.pantalla)
            programa.Pulsar(Keys.Back, True)
            Assert.IsType(Of Calesita)(programa.pantalla)
        Finally
            programa.Cerrar()
        End Try
    End Sub

    <Fact>
    Sub LaPresentacionTerminaEnNegroUnCuartoDeCicloDespuesDeLaUltimaFoto()
        Dim carpeta As String = CarpetaNueva()
        Dim presentacion As New Presentacion
        For Each foto As String In {"a.jpg", "b.jpg"}
            EscribirFoto(Path.Combine(carpeta, foto), 640, 480)
            presentacion.Agregar(Path.Combine(carpeta, foto))
        Next
        Dim gr As GRV11.GR = NuevoGR()
        presentacion.Precargar(gr)
        Dim pasos As Integer = 0
        ' The 20000 cap ends the loop even if the fade-out never finishes. Painting every 100
        ' steps exercises Pintar without slowing the count.
        While Not presentacion.FadeOutFinished And pasos < 20000
            presentacion.Animar()
            pasos += 1
            If pasos Mod 100 = 0 Then presentacion.Pintar(gr, 640, 360)
        End While
        ' Two photos of 4000 steps each, then half of the black one.
        Assert.InRange(pasos, 10000, 10100)
        ' A finished slideshow reports -1 as its selection.
        Assert.Equal(-1, presentacion.Seleccion)
    End Sub
End Class
