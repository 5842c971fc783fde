' The native wrappers sit in a namespace of their own, so that the names bass and vlc in the
' program's code reach Utilidades' instances and not these classes.
Namespace Nativos
''' <summary>
''' Wraps the bass audio library for a single output device that the constructor opens. At most one
''' stream is open at a time, held in handle. Once Free has run, the freed flag turns every member
''' into a no-op, or makes it return 0 or False.
''' </summary>
Public Class BASS
#Region "DLL Imports"
    ''' <summary>
    ''' Compared with the upper 16 bits of BASS_GetVersion, so &amp;H204 stands for release 2.04
    ''' regardless of the minor build digits in the low word.
    ''' </summary>
    Const BASSVERSION As Integer = &H204 'current version defined by BASS
    Const BASS_OK As Integer = 0         'code for successful initialization
    Const BASS_TAG_MP4 As Integer = 7 'used by BASS_ChannelGetTags
    Const BASS_AAC_STEREO As Integer = &H4000000 'used by BASS_AAC_StreamCreateFile and BASS_MP4_StreamCreateFile
    Const BASS_POS_BYTE As Integer = 0           'used by Channel*Position and *Length functions
    Const BASS_POS_MUSIC_ORDER As Integer = 1    'used by Channel*Position and *Length functions
    Const BASS_ACTIVE_STOPPED As Integer = 0
    Const BASS_ACTIVE_PLAYING As Integer = 1
    Const BASS_ACTIVE_STALLED As Integer = 2
    Const BASS_ACTIVE_PAUSED As Integer = 3
    <System.Runtime.InteropServices.DllImport("bass")> _
    Private Shared Function BASS_Init(ByVal device As Integer, ByVal freq As Integer, ByVal flags As Integer, ByVal win As Integer, ByVal clsid As Integer) As Boolean
    End Function
    <System.Runtime.InteropServices.DllImport("bass")> _
    Private Shared Function BASS_Free() As Boolean
    End Function
    <System.Runtime.InteropServices.DllImport("bass")> _
    Private Shared Function BASS_GetVersion() As Integer
    End Function
    <System.Runtime.InteropServices.DllImport("bass")> _
    Private Shared Function BASS_ErrorGetCode() As Integer
    End Function
    ''' <summary>
    ''' The four StreamCreateFile imports share one shape: mem False makes filename a path on disk,
    ''' and offset 0 with length 0 opens the whole file. They return 0 on failure and a stream
    ''' handle otherwise. LPStr passes the name as an ANSI string.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("bass")> _
    Private Shared Function BASS_StreamCreateFile( _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Bool)> ByVal mem As Boolean, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal filename As String, _
        ByVal offset As Long, ByVal length As Long, ByVal flags As Integer) As Integer
    End Function
    ''' <summary>
    ''' The WMA, AAC and MP4 decoders come from add-on DLLs, and P/Invoke loads each DLL only on its
    ''' first call. A missing add-on therefore only fails when Play meets its extension.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("basswma")> _
    Private Shared Function BASS_WMA_StreamCreateFile( _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Bool)> ByVal mem As Boolean, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal filename As String, _
        ByVal offset As Long, ByVal length As Long, ByVal flags As Integer) As Integer
    End Function
    <System.Runtime.InteropServices.DllImport("bass_aac")> _
    Private Shared Function BASS_AAC_StreamCreateFile( _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Bool)> ByVal mem As Boolean, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal filename As String, _
        ByVal offset As Long, ByVal length As Long, ByVal flags As Integer) As Integer
    End Function
    <System.Runtime.InteropServices.DllImport("bass_aac")> _
    Private Shared Function BASS_MP4_StreamCreateFile( _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Bool)> ByVal mem As Boolean, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal filename As String, _
        ByVal offset As Long, ByVal length As Long, ByVal flags As Integer) As Integer
    End Function
    <System.Runtime.InteropServices.DllImport("bass")> _
    Private Shared Function BASS_StreamFree(ByVal handle As Integer) As Boolean
    End Function
    <System.Runtime.InteropServices.DllImport("bass")> _
    Private Shared Function BASS_ChannelPlay(ByVal handle As Integer, ByVal restart As Boolean) As Boolean
    End Function
    <System.Runtime.InteropServices.DllImport("bass")> _
    Private Shared Function BASS_ChannelStop(ByVal handle As Integer) As Boolean
    End Function
    <System.Runtime.InteropServices.DllImport("bass")> _
    Private Shared Function BASS_ChannelGetLength(ByVal handle As Integer, ByVal mode As Integer) As Long
    End Function
    <System.Runtime.InteropServices.DllImport("bass")> _
    Private Shared Function BASS_ChannelGetPosition(ByVal handle As Integer, ByVal mode As Integer) As Long
    End Function
    <System.Runtime.InteropServices.DllImport("bass")> _
    Private Shared Function BASS_ChannelSetPosition(ByVal handle As Integer, ByVal pos As Long, ByVal mode As Integer) As Boolean
    End Function
    <System.Runtime.InteropServices.DllImport("bass")> _
    Private Shared Function BASS_Pause() As Boolean
    End Function
    <System.Runtime.InteropServices.DllImport("bass")> _
    Private Shared Function BASS_Start() As Boolean
    End Function
    <System.Runtime.InteropServices.DllImport("bass")> _
    Private Shared Function BASS_SetVolume(ByVal volume As Single) As Boolean
    End Function
    <System.Runtime.InteropServices.DllImport("bass")> _
    Private Shared Function BASS_ChannelIsActive(ByVal handle As Integer) As Integer
    End Function
#End Region
    ''' <summary>
    ''' Set once by Free and never cleared, so this instance stays unusable afterwards.
    ''' </summary>
    Dim freed As Boolean = False
    ''' <summary>
    ''' Zero means no stream is open, which is the value every member checks before touching the
    ''' native handle.
    ''' </summary>
    Dim handle As Integer = 0
    Sub New(ByVal hwnd As Integer)
        ' Example: a reported version of &H02040000 or higher in the low word shifts right by 16
        ' to &H204, which passes this check.
        If BASS_GetVersion() >> 16 <> BASSVERSION Then
            Throw New Exception("BASS: dll version incorrect, I want 2.04 version")
        End If
        ' Device -1 asks for the default output, at 44100 Hz, tied to the window whose handle the
        ' caller passes in.
        If BASS_Init(-1, 44100, 0, hwnd, 0) = False Then
            Throw New Exception("BASS: Failed to initialize device.")
        End If
    End Sub
    Sub Free()
        ' Makes repeated calls harmless, because the native BASS_Free runs at most once.
        If freed Then Exit Sub
        BASS_Free()
        freed = True
    End Sub
    Function Play(ByVal filename As String) As Boolean
        If freed Then Return False
        ' Stops and frees the previous stream first, so a new Play never leaks the old handle.
        If handle <> 0 Then Me.Close()
        ' ToLower makes "Song.WMA" select ".wma", and anything unlisted, such as ".mp3" or a name
        ' with no extension, goes to the core decoder.
        Dim ex As String = IO.Path.GetExtension(filename).ToLower()
        Select Case ex
            Case ".wma"
                handle = BASS_WMA_StreamCreateFile(False, filename, 0, 0, 0)
            Case ".aac"
                handle = BASS_AAC_StreamCreateFile(False, filename, 0, 0, 0)
            Case ".m4a"
                handle = BASS_MP4_StreamCreateFile(False, filename, 0, 0, 0)
            Case Else
                handle = BASS_StreamCreateFile(False, filename, 0, 0, 0)
        End Select
        ' BASS_ErrorGetCode is read before any other BASS call, so the code shown belongs to the
        ' create call that just failed.
        If handle = 0 Then
            MessageBox.Show("BASS error: " & BASS_ErrorGetCode().ToString())
            Return False
        Else
            ' restart True starts the stream from its beginning, and Play reports the result of
            ' that start call.
            Return BASS_ChannelPlay(handle, True)
        End If
    End Function
    Sub Close()
        If freed Then Exit Sub
        If handle = 0 Then Exit Sub
        ' The channel is stopped before its stream is freed, and handle is then reset so the other
        ' members see no open stream.
        BASS_ChannelStop(handle)
        BASS_StreamFree(handle)
        handle = 0
    End Sub
    ''' <summary>
    ''' Reports the position in bytes of decoded audio, not in time. It returns 0 when nothing is
    ''' open or after Free.
    ''' </summary>
    Function Position() As Long
        If freed Or handle = 0 Then Return 0
        Return BASS_ChannelGetPosition(handle, BASS_POS_BYTE)
    End Function
    ''' <summary>
    ''' Like Position, this counts bytes, which lets callers compare the two values directly, for
    ''' example to compute progress.
    ''' </summary>
    Function Length() As Long
        If freed Or handle = 0 Then Return 0
        Return BASS_ChannelGetLength(handle, BASS_POS_BYTE)
    End Function
    ''' <summary>
    ''' A paused or stalled channel also counts as not playing here, because only the exact playing
    ''' state returns True.
    ''' </summary>
    Function IsPlaying() As Boolean
        If freed Or handle = 0 Then Return False
        Return BASS_ChannelIsActive(handle) = BASS_ACTIVE_PLAYING
    End Function
    ''' <summary>
    ''' Reuses FastForward with the sign flipped, so Rewind(4000) moves the position back 4000
    ''' bytes.
    ''' </summary>
    Sub Rewind(ByVal bytes As Integer)
        FastForward(-bytes)
    End Sub
    Sub FastForward(ByVal bytes As Integer)
        If freed Or handle = 0 Then Exit Sub
        ' The new position is the current byte position plus the offset. For example, 1000 plus
        ' 500 seeks to byte 1500, and 1000 minus 300 seeks to byte 700.
        BASS_ChannelSetPosition(handle, BASS_ChannelGetPosition(handle, BASS_POS_BYTE) + bytes, BASS_POS_BYTE)
    End Sub

End Class
End Namespace
