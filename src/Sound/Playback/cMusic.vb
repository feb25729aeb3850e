' Wraps one BASS playback stream kept in shared state. Create initialises the default output
' device at 44100 Hz and must run before any stream call. Play with a file frees the current
' stream, then opens and starts the new one. The parameterless Play, Stop and Pause act on
' whichever stream is current.
Imports Un4seen.Bass

Namespace Sound.Playback
Public Class cMusic
    Enum eAudioPlayMode
        Background
        BackgroundLoop
    End Enum
    Private Shared Player As New Bass()
    ''' <summary>
    ''' The stream that the last Play opened, 0 when none.
    ''' </summary>
    Private Shared Stream As Integer

    Public Shared Sub Create()
        Bass.BASS_Init(-1, 44100, BASSInit.BASS_DEVICE_DEFAULT, IntPtr.Zero)
    End Sub

    Public Shared Sub Play()
        Bass.BASS_ChannelPlay(Stream, False)
    End Sub

    Public Shared Sub Play(ByVal fileLocation As String, ByVal playmode As eAudioPlayMode)
        Bass.BASS_StreamFree(Stream)
        ' BackgroundLoop maps to BASS_SAMPLE_LOOP, so the file repeats; Background plays it once.
        Stream = Bass.BASS_StreamCreateFile(fileLocation, 0, 0, If(playmode = eAudioPlayMode.BackgroundLoop, BASSFlag.BASS_SAMPLE_LOOP, BASSFlag.BASS_DEFAULT))
        Bass.BASS_ChannelPlay(Stream, False)
    End Sub

    Public Shared Sub [Stop]()
        Bass.BASS_ChannelStop(Stream)
    End Sub

    Public Shared Sub Pause()
        Bass.BASS_ChannelPause(Stream)
    End Sub
End Class
End Namespace
