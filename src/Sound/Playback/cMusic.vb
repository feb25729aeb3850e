Imports Un4seen.Bass

Namespace Sound.Playback
Public Class cMusic
    Enum eAudioPlayMode
        Background
        BackgroundLoop
    End Enum
    ''' <summary>
    ''' One Bass instance, created on first use of the class and shared by every caller.
    ''' </summary>
    Private Shared Player As New Bass()

    Public Shared Sub Create()
    End Sub

    Public Shared Sub Play()
    End Sub

    Public Shared Sub Play(ByVal fileLocation As String, ByVal playmode As eAudioPlayMode)
    End Sub

    Public Shared Sub [Stop]()
    End Sub

    Public Shared Sub Pause()
    End Sub
End Class
End Namespace
