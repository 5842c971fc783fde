' Holds shared settings and helpers: the icon file names and the texture size cap, the media
' folder settings, the BASS and VLC objects, and the loaded language. It also has functions that
' tidy track names and load images into textures through a GR context.
Imports GRV11

Module Utilidades
    Public Const iconos_musica = "musique.png"
    Public Const iconos_peliculas = "movie.png"
    Public Const iconos_fotos = "fotos.png"
    Public Const iconos_videoclips = "videoclips.png"
    ''' <summary>
    ''' Largest texture side used by the loaders. Presentacion stops doubling at this size, and
    ''' CargarTextura shrinks larger images to it.
    ''' </summary>
    Public Const MAX_TEXTURE_SIZE = 1024

    Public carpetas_musica As String = Nothing
    Public carpetas_fotos As String = Nothing
    Public carpetas_videoclips As String = Nothing
    Public carpetas_peliculas As String = Nothing

    Public bass As New BASS(0)
    Public vlc As VLC = Nothing
    Public _idioma As Idioma

    Public Sub CargarIdioma(ByVal nombre As String)
        _idioma = New Idioma(nombre & ".lng")
    End Sub

    ''' <summary>
    ''' Looks up clave in the language loaded by CargarIdioma, which must run first.
    ''' </summary>
    Public Function _T(ByVal clave As String)
        Return _idioma.T(clave)
    End Function

    ''' <summary>
    ''' Strips the extension and a leading two-digit track number followed by a space or dash, then
    ''' a leading "- ". "01 - Tema.mp3" and "07-Tema.mp3" both give "Tema". A name with no "."
    ''' keeps all of it.
    ''' </summary>
    Public Function NombreDelTema(ByVal tema As String) As String
        NombreDelTema = My.Computer.FileSystem.GetName(tema)
        ' Cuts at the last dot, so "a.b.mp3" gives "a.b".
        If NombreDelTema.Contains(".") Then NombreDelTema = NombreDelTema.Substring(0, NombreDelTema.LastIndexOf("."))
        ' Three characters are needed before positions 0 to 2 can be indexed.
        If NombreDelTema.Length < 3 Then Return NombreDelTema

        If NombreDelTema.Substring(0, 1) >= "0" And _
           NombreDelTema.Substring(0, 1) <= "9" And _
           NombreDelTema.Substring(1, 1) >= "0" And _
           NombreDelTema.Substring(1, 1) <= "9" And _
           (NombreDelTema.Substring(2, 1) = " " Or NombreDelTema.Substring(2, 1) = "-") Then
            NombreDelTema = NombreDelTema.Substring(3)
            If NombreDelTema.Length < 2 Then Return NombreDelTema

            If NombreDelTema.Substring(0, 2) = "- " Then
                NombreDelTema = NombreDelTema.Substring(2)
            End If
        End If
    End Function

    ''' <summary>
    ''' Images under MAX_TEXTURE_SIZE on both sides are uploaded as they are. Otherwise the longer
    ''' side becomes 1024 and the other side keeps the ratio, rounded to an integer: 3000x2000 gives
    ''' 1024x683. An image exactly 1024 wide is also redrawn, at the same size.
    ''' </summary>
    Public Function CargarTextura(ByVal gr As GR, ByVal archivo As String) As GRTexture
        Dim bm_base As New System.Drawing.Bitmap(archivo)
        Dim txtr As New GRTexture

        If bm_base.Width < MAX_TEXTURE_SIZE And bm_base.Height < MAX_TEXTURE_SIZE Then
            txtr.CreateTextureFromBitmap(gr, bm_base, True)
        Else
            Dim gr_x, gr_y As Integer

            gr_x = MAX_TEXTURE_SIZE
            gr_y = MAX_TEXTURE_SIZE
            If bm_base.Width > bm_base.Height Then
                gr_y = MAX_TEXTURE_SIZE * bm_base.Height / bm_base.Width
            Else
                gr_x = MAX_TEXTURE_SIZE * bm_base.Width / bm_base.Height
            End If

            Dim bm_new As New System.Drawing.Bitmap(gr_x, gr_y, Imaging.PixelFormat.Format32bppArgb)
            Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bm_new)
            g.DrawImage(bm_base, _
                        New System.Drawing.RectangleF(0, 0, gr_x, gr_y), _
                            New System.Drawing.RectangleF(0, 0, bm_base.Width, bm_base.Height), _
                            Drawing.GraphicsUnit.Pixel)

            txtr.CreateTextureFromBitmap(gr, bm_new, True)
            g.Dispose()
            bm_new.Dispose()
        End If
        bm_base.Dispose()

        Return txtr
    End Function

    Public Function CargarThumbnail(ByVal gr As GR, ByVal archivo As String) As GRTexture
        Dim bm As New System.Drawing.Bitmap(archivo)
        Dim txtr As New GRTexture

        ' The thumbnail is always 100x100, so the image's aspect ratio is not kept.
        Dim miniatura As System.Drawing.Image = bm.GetThumbnailImage(100, 100, Nothing, Nothing)
        txtr.CreateTextureFromBitmap(gr, miniatura, True)
        miniatura.Dispose()
        bm.Dispose()

        Return txtr
    End Function
End Module
