' Caches textures for integer indices and fetches pictures from a PreviewProvider on a worker
' thread, one at a time. Textura returns Nothing until a picture is ready, so callers ask again on
' later frames. A finished picture is adopted and uploaded on the caller's thread at the start of
' the next Textura call.
Imports System.Threading
Imports GRV11

Public Class TexturaCache
    Private indices As New List(Of Integer)
    Private texturas As New List(Of GRTexture)
    Private usados As New List(Of Boolean)
    Public PreviewProvider As PreviewProvider
    Public DefaultTexture As String = iconos_musica

    Private cargador_ready As Boolean
    Private cargador_index As Integer
    Private cargador_img As System.Drawing.Image = Nothing
    Private th As Thread = Nothing

    Private Sub Cargador()
        Me.cargador_img = Me.PreviewProvider.GetPreview(Me.cargador_index)
        Me.cargador_ready = True
    End Sub

    Private Sub Cargar(ByVal index As Integer)
        cargador_index = index
        Me.cargador_ready = False
        th = New Thread(New ThreadStart(AddressOf Cargador))
        th.Start()
    End Sub

    ''' <summary>
    ''' Uses the same mark-and-sweep as TextoCache.Limpiar, keyed by index.
    ''' </summary>
    Public Sub Limpiar(ByVal gr As GR)
        For i As Integer = indices.Count - 1 To 0 Step -1
            If Not usados.Item(i) Then
                usados.RemoveAt(i)
                texturas.Item(i).DisposeOfTextureAndData(gr)
                texturas.RemoveAt(i)
                indices.RemoveAt(i)
            Else
                usados.Item(i) = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' While th is set, a load is in flight. Requests for any other index return Nothing and are
    ''' not queued. The slot frees only when the result is adopted at the top of this method.
    ''' </summary>
    Public Function Textura(ByVal gr As GR, ByVal indice As Integer) As GRTexture
        If cargador_ready Then
            indices.Add(cargador_index)
            usados.Add(True)

            Dim t As GRTexture = New GRTexture
            t.CreateTextureFromBitmap(gr, Me.cargador_img, False)
            texturas.Add(t)

            cargador_ready = False
            th = Nothing
        End If

        Dim x As Integer = indices.IndexOf(indice)
        If x >= 0 Then
            usados.Item(x) = True
            Return texturas.Item(x)
        End If

        If th Is Nothing Then
            Cargar(indice)
        End If

        Return Nothing
    End Function
End Class

''' <summary>
''' Gives TexturaCache the picture for one row; called on its worker thread.
''' </summary>
Public Interface PreviewProvider
    Function GetPreview(ByVal index As Integer) As System.Drawing.Image
End Interface
