''' <summary>
''' Plays a list of tracks through the bass object, either in order or at random, and moves on by
''' itself when a track ends. The constructor starts a thread that polls every 100 ms and calls
''' Siguiente when playback is on and bass has stopped. The methods that read or change the list,
''' the index or the flags hold sema, so the thread and the callers take turns. cortamos marks
''' playback as stopped: it halts auto-advance, and Tema, Posicion and Total then return "", 0 and
''' 1. NosFuimos ends the polling thread.
''' </summary>
Public Class Playlist
    Private temas As New List(Of String)
    Private tema_actual As Integer
    Private al_azar As Boolean = False
    Private revisar_thread As System.Threading.Thread
    Private sema As New System.Threading.Semaphore(1, 1)
    Private cortamos As Boolean = True
    Private nos_fuimos As Boolean = False
    ''' <summary>
    ''' Folds the tick count below 2^31 so it fits the Integer seed.
    ''' </summary>
    Private rand As New Random(CInt(Now.Ticks Mod 2 ^ 31))

    Public Sub New()
        revisar_thread = New Threading.Thread(AddressOf Revisar)
        revisar_thread.Start()
    End Sub

    ''' <summary>
    ''' Replaces the list and stops playback. Nothing plays again until PonerTema or PonerAlAzar is
    ''' called.
    ''' </summary>
    Public Sub UsarEstosTemas(ByVal estos_temas As List(Of String))
        sema.WaitOne()
        bass.Close()
        cortamos = True
        temas.Clear()
        temas.AddRange(estos_temas)
        tema_actual = 0
        al_azar = False
        sema.Release()
    End Sub

    Public Sub PonerTema(ByVal este_tema As Integer)
        sema.WaitOne()
        Try
            al_azar = False
            tema_actual = este_tema
            bass.Play(temas(este_tema))
            cortamos = False
        Finally
            sema.Release()
        End Try
        System.Threading.Thread.Sleep(1)
    End Sub

    Public Sub PonerAlAzar()
        sema.WaitOne()
        al_azar = True
        cortamos = False
        Siguiente()
        sema.Release()
        System.Threading.Thread.Sleep(1)
    End Sub

    Private Sub Siguiente()
        'Este sub no verifica que no estemos cortado. Tiene que ser
        'llamado desde un lugar que si lo verifica, o desde un lugar
        'que sabe que no estamos cortados (ver por ejemplo PonerAlAzar())
        Dim este_tema_actual As Integer

        If al_azar Then
            ' With no track, shuffle stops as the end of the list does in order mode.
            If temas.Count = 0 Then bass.Close() : cortamos = True : Exit Sub
            este_tema_actual = tema_actual
            ' Draws again while it lands on the current track, unless there is only one track, so
            ' shuffle never repeats a track back to back when it has a choice.
            Do
                tema_actual = rand.Next(temas.Count)
                If tema_actual = temas.Count Then tema_actual -= 1
            Loop While (tema_actual = este_tema_actual) And (temas.Count > 1)
        Else
            tema_actual += 1
            ' In order mode, moving past the last track stops playback and sets cortamos, so
            ' Revisar stops advancing.
            If tema_actual >= temas.Count Then bass.Close() : cortamos = True : Exit Sub
        End If
        bass.Play(temas(tema_actual))
    End Sub

    Public Sub TemaAnterior()
        sema.WaitOne()
        If tema_actual > 0 Then
            tema_actual -= 1
            bass.Play(temas(tema_actual))
        End If
        sema.Release()
        System.Threading.Thread.Sleep(1)
    End Sub

    Public Sub TemaSiguiente()
        sema.WaitOne()
        If tema_actual < (temas.Count - 1) Then
            tema_actual += 1
            bass.Play(temas(tema_actual))
        End If
        sema.Release()
        System.Threading.Thread.Sleep(1)
    End Sub

    Private Sub Revisar()
        While Not nos_fuimos
            sema.WaitOne()
            If Not cortamos Then
                ' Runs only while not cut, which is the precondition Siguiente states.
                If (temas.Count > 0) And (Not bass.IsPlaying) Then Siguiente()
            End If
            sema.Release()
            System.Threading.Thread.Sleep(100)
        End While
    End Sub

    Public Sub Cortala()
        sema.WaitOne()
        bass.Close()
        cortamos = True
        sema.Release()
        System.Threading.Thread.Sleep(1)
    End Sub

    Public Sub NosFuimos()
        Cortala()
        ' Revisar leaves its loop at its next check, within about 100 ms.
        nos_fuimos = True
    End Sub

    Public Function Tema() As String
        sema.WaitOne()
        If cortamos Then
            sema.Release()
            System.Threading.Thread.Sleep(1)
            Return ""
        Else
            Tema = temas(tema_actual)
            sema.Release()
            System.Threading.Thread.Sleep(1)
        End If
    End Function

    Public Function Posicion() As Integer
        'Arroja milisegundos
        sema.WaitOne()
        If cortamos Then
            sema.Release()
            System.Threading.Thread.Sleep(1)
            Return 0
        Else
            ' Converts bass positions, counted at 44100 × 4 units per second, to milliseconds:
            ' 176400 gives 1000.
            Posicion = (bass.Position() / 44100 / 4 * 1000)
            sema.Release()
            System.Threading.Thread.Sleep(1)
        End If
    End Function

    Public Function Total() As Integer
        'Arroja milisegundos
        sema.WaitOne()
        If cortamos Then
            sema.Release()
            System.Threading.Thread.Sleep(1)
            Return 1
        Else
            Total = bass.Length / 44100 / 4 * 1000
            sema.Release()
            System.Threading.Thread.Sleep(1)
        End If
    End Function

    Public Sub Rewind(ByVal seconds As Single)
        bass.Rewind(CInt(seconds * 44100 * 4))
    End Sub

    Public Sub FastForward(ByVal seconds As Single)
        bass.FastForward(CInt(seconds * 44100 * 4))
    End Sub
End Class
