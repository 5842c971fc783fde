''' <summary>
''' Takes each decoded video frame: 32-bit RGB rows of stride bytes at pixels, valid only during
''' the call.
''' </summary>
Public Interface FrameConsumer
    ''' <summary>
    ''' Called once per shown frame with the values the player class below sets: the stride is width
    ''' * 4, and aspect_ratio is width over height in pixels. For example, 1280 by 720 gives a
    ''' stride of 5120 and a ratio of about 1.78.
    ''' </summary>
    Sub ConsumeFrame(ByVal width As Integer, ByVal height As Integer, ByVal stride As Integer, ByVal aspect_ratio As Single, ByVal pixels As IntPtr)
End Interface

Namespace Nativos
''' <summary>
''' Plays the first path of its play list through libvlc and hands every frame to the consumer.
''' </summary>
Public Class VLC
#Region "DLL Imports"
    ''' <summary>
    ''' These are the callback shapes that libvlc_video_set_callbacks and
    ''' libvlc_video_set_format_callbacks take. Lock hands out plane pointers and returns a picture
    ''' id, unlock follows decoding, and display asks for the picture to be shown. Format settles
    ''' chroma and size and returns a buffer count, and cleanup ends what format set up.
    ''' </summary>
    Private Delegate Function LockCallback(ByVal opaque As IntPtr, ByVal planes As IntPtr) As IntPtr
    Private Delegate Sub UnlockCallback(ByVal opaque As IntPtr, ByVal picture As IntPtr, ByVal planes As IntPtr)
    Private Delegate Sub DisplayCallback(ByVal opaque As IntPtr, ByVal picture As IntPtr)
    Private Delegate Function FormatCallback(ByRef opaque As IntPtr, ByVal chroma As IntPtr, ByRef width As Integer, ByRef height As Integer, ByVal pitches As IntPtr, ByVal lines As IntPtr) As Integer
    Private Delegate Sub CleanupCallback(ByVal opaque As IntPtr)

    ''' <summary>
    ''' These are entry points of the libvlc shared library. Each handle they return (instance,
    ''' media, player) is given back through its matching release call.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("libvlc")> _
    Private Shared Function libvlc_new(ByVal argc As Integer, ByVal argv As IntPtr) As IntPtr
    End Function
    <System.Runtime.InteropServices.DllImport("libvlc")> _
    Private Shared Sub libvlc_release(ByVal instance As IntPtr)
    End Sub
    ''' <summary>
    ''' libvlc_media_new_path takes a local file path, not a URL, and the string is marshalled as a
    ''' null-terminated byte string.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("libvlc")> _
    Private Shared Function libvlc_media_new_path(ByVal instance As IntPtr, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal path As String) As IntPtr
    End Function
    <System.Runtime.InteropServices.DllImport("libvlc")> _
    Private Shared Sub libvlc_media_release(ByVal media As IntPtr)
    End Sub
    <System.Runtime.InteropServices.DllImport("libvlc")> _
    Private Shared Function libvlc_media_player_new(ByVal instance As IntPtr) As IntPtr
    End Function
    <System.Runtime.InteropServices.DllImport("libvlc")> _
    Private Shared Sub libvlc_media_player_release(ByVal player As IntPtr)
    End Sub
    <System.Runtime.InteropServices.DllImport("libvlc")> _
    Private Shared Sub libvlc_media_player_set_media(ByVal player As IntPtr, ByVal media As IntPtr)
    End Sub
    <System.Runtime.InteropServices.DllImport("libvlc")> _
    Private Shared Function libvlc_media_player_play(ByVal player As IntPtr) As Integer
    End Function
    <System.Runtime.InteropServices.DllImport("libvlc")> _
    Private Shared Sub libvlc_media_player_stop(ByVal player As IntPtr)
    End Sub
    <System.Runtime.InteropServices.DllImport("libvlc")> _
    Private Shared Function libvlc_media_player_is_playing(ByVal player As IntPtr) As Integer
    End Function
    <System.Runtime.InteropServices.DllImport("libvlc")> _
    Private Shared Function libvlc_video_get_size(ByVal player As IntPtr, ByVal num As Integer, ByRef width As Integer, ByRef height As Integer) As Integer
    End Function
    ''' <summary>
    ''' The opaque value given here comes back as the first argument of lock, unlock and display.
    ''' Zero is passed because the callbacks are instance methods and reach their state through Me.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("libvlc")> _
    Private Shared Sub libvlc_video_set_callbacks(ByVal player As IntPtr, ByVal lock As LockCallback, ByVal unlock As UnlockCallback, ByVal display As DisplayCallback, ByVal opaque As IntPtr)
    End Sub
    <System.Runtime.InteropServices.DllImport("libvlc")> _
    Private Shared Sub libvlc_video_set_format_callbacks(ByVal player As IntPtr, ByVal setup As FormatCallback, ByVal cleanup As CleanupCallback)
    End Sub
#End Region
    ''' <summary>
    ''' These are the handles this object owns. The instance and player live until Free, and the
    ''' media only until the next play, CleanUp or Free.
    ''' </summary>
    Dim instancia As IntPtr
    Dim player As IntPtr
    Dim media As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' These are the paths queued by addTarget. play opens only lista(0) and never removes it, so
    ''' to play another clip the list is cleared before the new path is added.
    ''' </summary>
    Dim lista As New List(Of String)
    Dim consumidor As FrameConsumer

    ''' <summary>
    ''' The frame buffer that the format callback sizes, and its picture size.
    ''' </summary>
    Dim buffer As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Format sets these before the first frame, and Display reads them to describe the buffer.
    ''' </summary>
    Dim ancho, alto As Integer

    ' Kept in fields so the collector leaves them alive while libvlc holds them.
    Dim lock_cb As LockCallback = AddressOf Lock
    Dim unlock_cb As UnlockCallback = AddressOf Unlock
    Dim display_cb As DisplayCallback = AddressOf Display
    Dim format_cb As FormatCallback = AddressOf Format
    Dim cleanup_cb As CleanupCallback = AddressOf LiberarBuffer

    ''' <summary>
    ''' Creates a libvlc instance with no arguments and one player. It then registers the frame and
    ''' format callbacks before any media is set, so every clip this player plays is decoded into
    ''' memory rather than into a window of its own.
    ''' </summary>
    Sub New(ByVal consumidor As FrameConsumer)
        Me.consumidor = consumidor
        instancia = libvlc_new(0, IntPtr.Zero)
        If instancia = IntPtr.Zero Then Throw New Exception("VLC: libvlc could not start")
        player = libvlc_media_player_new(instancia)
        libvlc_video_set_callbacks(player, lock_cb, unlock_cb, display_cb, IntPtr.Zero)
        libvlc_video_set_format_callbacks(player, format_cb, cleanup_cb)
    End Sub

    ''' <summary>
    ''' Asks for RV32 at the clip's own size, one buffer of width * 4 by height bytes.
    ''' </summary>
    Private Function Format(ByRef opaque As IntPtr, ByVal chroma As IntPtr, ByRef width As Integer, ByRef height As Integer, ByVal pitches As IntPtr, ByVal lines As IntPtr) As Integer
        ' Writes the four ASCII bytes of the RV32 fourcc into the 4-byte chroma buffer that libvlc
        ' passes, replacing the decoder's chroma so that libvlc converts to 32-bit pixels.
        System.Runtime.InteropServices.Marshal.Copy(System.Text.Encoding.ASCII.GetBytes("RV32"), 0, chroma, 4)
        ' The sizes handed in can carry the decoder's padding rows; the track's own size is asked for.
        libvlc_video_get_size(player, 0, width, height)
        ' This runs each time libvlc sets up video output, so these follow the current clip. For
        ' example, a 640 by 360 clip gives ancho 640, alto 360, a pitch of 2560 and a buffer of
        ' 921600 bytes.
        ancho = width
        alto = height
        ' pitches and lines are arrays with one entry per plane. RV32 has a single plane, so only
        ' entry 0 is written.
        System.Runtime.InteropServices.Marshal.WriteInt32(pitches, width * 4)
        System.Runtime.InteropServices.Marshal.WriteInt32(lines, height)
        buffer = System.Runtime.InteropServices.Marshal.AllocHGlobal(width * 4 * height)
        ' The return value is the number of picture buffers: 1 tells libvlc that one buffer serves
        ' every frame, and 0 would refuse the format.
        Return 1
    End Function

    ''' <summary>
    ''' This is the cleanup callback: it frees the buffer that Format allocated when libvlc ends
    ''' that video output, and zeroes the field so it no longer holds the freed address.
    ''' </summary>
    Private Sub LiberarBuffer(ByVal opaque As IntPtr)
        System.Runtime.InteropServices.Marshal.FreeHGlobal(buffer)
        buffer = IntPtr.Zero
    End Sub

    ''' <summary>
    ''' Gives libvlc the one buffer as plane 0 to decode into. The returned picture id, Zero here,
    ''' comes back as the picture argument of Unlock and Display, which both ignore it.
    ''' </summary>
    Private Function Lock(ByVal opaque As IntPtr, ByVal planes As IntPtr) As IntPtr
        System.Runtime.InteropServices.Marshal.WriteIntPtr(planes, buffer)
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' Left empty because there is a single buffer and nothing to hand back.
    ''' </summary>
    Private Sub Unlock(ByVal opaque As IntPtr, ByVal picture As IntPtr, ByVal planes As IntPtr)
    End Sub

    ''' <summary>
    ''' ancho * 4 matches the pitch written in Format. For example, ancho 640 and alto 360 give a
    ''' stride of 2560 and a ratio of about 1.78.
    ''' </summary>
    Private Sub Display(ByVal opaque As IntPtr, ByVal picture As IntPtr)
        consumidor.ConsumeFrame(ancho, alto, ancho * 4, CSng(ancho / alto), buffer)
    End Sub

    ''' <summary>
    ''' Only queues the path; nothing starts until play.
    ''' </summary>
    Sub addTarget(ByVal path As String)
        lista.Add(path)
    End Sub

    ''' <summary>
    ''' Does nothing when the list is empty; otherwise it opens lista(0), sets it on the player and
    ''' starts it.
    ''' </summary>
    Sub play()
        If lista.Count = 0 Then Exit Sub
        ' Drops this object's reference to the previous media, while the player keeps its own
        ' until set_media replaces it.
        CleanUp()
        media = libvlc_media_new_path(instancia, lista(0))
        libvlc_media_player_set_media(player, media)
        libvlc_media_player_play(player)
    End Sub

    ''' <summary>
    ''' Stops playback but keeps the media and the queued paths, so play can start lista(0) again.
    ''' </summary>
    Sub _stop()
        libvlc_media_player_stop(player)
    End Sub

    ReadOnly Property isPlaying() As Boolean
        Get
            Return libvlc_media_player_is_playing(player) <> 0
        End Get
    End Property

    ReadOnly Property playing() As Boolean
        Get
            Return isPlaying
        End Get
    End Property

    Function playlistCount() As Integer
        Return lista.Count
    End Function

    ''' <summary>
    ''' Clears only the queue, so the current media keeps playing until _stop or the next play.
    ''' </summary>
    Sub playlistClear()
        lista.Clear()
    End Sub

    ''' <summary>
    ''' A second call does nothing, since media is already Zero.
    ''' </summary>
    Sub CleanUp()
        If media = IntPtr.Zero Then Exit Sub
        libvlc_media_release(media)
        media = IntPtr.Zero
    End Sub

    ''' <summary>
    ''' Stops playback, then releases the media, the player and finally the instance that the player
    ''' was made from. player is zeroed last so that a second Free returns at once.
    ''' </summary>
    Sub Free()
        If player = IntPtr.Zero Then Exit Sub
        libvlc_media_player_stop(player)
        CleanUp()
        libvlc_media_player_release(player)
        libvlc_release(instancia)
        player = IntPtr.Zero
    End Sub
End Class
End Namespace
