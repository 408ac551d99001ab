''' <summary>
''' Records audio through MCI command strings sent to a waveaudio device under the fixed alias
''' WavFile. The calls have to follow the device's life in order: open and record first, then any
''' number of pause or resume calls, then stop, save to the given path and close. Each call returns
''' True when MCI reports success, and because the alias is shared, only one recording can be open
''' at a time.
''' </summary>
Public Class Wav

    Declare Function mciSendString Lib "WINMM" Alias "mciSendStringA" (ByVal CMD As String, ByVal Ret() As String, ByVal RETLEN As Integer, ByVal HwndBack As Integer) As Integer

    Public Function RecordStart() As Boolean
        Dim strval As String

        strval = "open new type waveaudio alias WavFile"
        mciSendString(strval, Nothing, 0, 0)
        strval = "record WavFile"
        ' Only the record command's result is returned; the result of the open command is
        ' discarded.
        RecordStart = (mciSendString(strval, Nothing, 0, 0) = 0)
    End Function

    Public Function RecordPause() As Boolean
        Dim strval As String

        strval = "pause WavFile"
        RecordPause = (mciSendString(strval, Nothing, 0, 0) = 0)
    End Function

    Public Function RecordResume() As Boolean
        Dim strval As String

        strval = "resume WavFile"
        RecordResume = (mciSendString(strval, Nothing, 0, 0) = 0)

    End Function

    Public Function RecordStop(ByVal strFile As String) As Boolean
        Dim StrVal As String

        StrVal = "stop WavFile"
        mciSendString(StrVal, Nothing, 0, 0)
        ' The path is quoted, as MCI takes a path that holds spaces only in quotes.
        StrVal = "save WavFile """ & strFile & """"
        RecordStop = (mciSendString(StrVal, Nothing, 0, 0) = 0)
        StrVal = "close WavFile"
        mciSendString(StrVal, Nothing, 0, 0)
    End Function


End Class
