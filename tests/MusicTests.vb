Imports pSnowDodger2.Sound.Playback
Imports Xunit

Public Class MusicTests
    ''' <summary>
    ''' Runs the calls with standard error caught, and returns the stand-in device's lines.
    ''' </summary>
    Private Shared Function DeviceLines(ByVal calls As Action) As String()
        Dim device As New IO.StringWriter()
        Dim stderr = Console.Error
        Console.SetError(device)
        Try
            calls()
        Finally
            ' Restored in Finally so that a throwing call cannot leave later tests writing into
            ' the capture.
            Console.SetError(stderr)
        End Try
        ' With no output, RemoveEmptyEntries yields an empty array rather than one blank entry.
        Return device.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub PlayPauseResumeAndStopReachTheDevice()
        Dim file = IO.Path.GetTempFileName()
        Try
            Dim lines = DeviceLines(Sub()
                                        cMusic.Create()
                                        cMusic.Play(file, cMusic.eAudioPlayMode.BackgroundLoop)
                                        cMusic.Pause()
                                        cMusic.Play()
                                        cMusic.Stop()
                                        cMusic.Play(file, cMusic.eAudioPlayMode.Background)
                                    End Sub)
            Assert.Equal({"plays in a loop", "pauses", "plays in a loop", "stops", "plays once"}.Select(Function(action) "[Bass stand-in] " & action & ": " & file), lines)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub PlayOfAMissingFilePlaysNothing()
        Dim lines = DeviceLines(Sub()
                                    cMusic.Create()
                                    cMusic.Play(IO.Path.Combine(IO.Path.GetTempPath(), "no such music.mp3"), cMusic.eAudioPlayMode.BackgroundLoop)
                                    cMusic.Play()
                                End Sub)
        Assert.Empty(lines)
    End Sub
End Class
