' Stand-in for the BASS audio library's .NET wrapper (Un4seen.Bass), which no registry here serves.
' It decodes and sounds nothing: it keeps the streams that the program opens and acts as the output
' device, writing one line on standard error for each thing the device does.

Public Enum BASSFlag
    BASS_DEFAULT = 0
    BASS_SAMPLE_LOOP = 4
End Enum

Public Enum BASSInit
    BASS_DEVICE_DEFAULT = 0
End Enum

Public NotInheritable Class Bass
    Private Shared Initialised As Boolean
    Private Shared LastHandle As Integer
    ''' <summary>
    ''' Each open stream's handle, with its file and whether it loops.
    ''' </summary>
    Private Shared Streams As New Dictionary(Of Integer, KeyValuePair(Of String, Boolean))

    Public Shared Function BASS_Init(ByVal device As Integer, ByVal freq As Integer, ByVal flags As BASSInit, ByVal win As IntPtr) As Boolean
        If Initialised Then Return False
        Initialised = True
        Return True
    End Function

    ''' <summary>
    ''' Returns 0 before BASS_Init or when the file does not exist, else a new stream's handle.
    ''' </summary>
    Public Shared Function BASS_StreamCreateFile(ByVal file As String, ByVal offset As Long, ByVal length As Long, ByVal flags As BASSFlag) As Integer
        If Not Initialised OrElse Not IO.File.Exists(file) Then Return 0
        LastHandle += 1
        Streams(LastHandle) = New KeyValuePair(Of String, Boolean)(file, (flags And BASSFlag.BASS_SAMPLE_LOOP) <> 0)
        Return LastHandle
    End Function

    Public Shared Function BASS_ChannelPlay(ByVal handle As Integer, ByVal restart As Boolean) As Boolean
        If Not Streams.ContainsKey(handle) Then Return False
        Return Device(handle, If(Streams(handle).Value, "plays in a loop", "plays once"))
    End Function

    Public Shared Function BASS_ChannelPause(ByVal handle As Integer) As Boolean
        Return Device(handle, "pauses")
    End Function

    Public Shared Function BASS_ChannelStop(ByVal handle As Integer) As Boolean
        Return Device(handle, "stops")
    End Function

    Public Shared Function BASS_StreamFree(ByVal handle As Integer) As Boolean
        Return Streams.Remove(handle)
    End Function

    Private Shared Function Device(ByVal handle As Integer, ByVal action As String) As Boolean
        If Not Streams.ContainsKey(handle) Then Return False
        Console.Error.WriteLine("[Bass stand-in] " & action & ": " & Streams(handle).Key)
        Return True
    End Function
End Class
