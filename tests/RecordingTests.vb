''' <summary>Recording, pause, stop, the sound joined in, and the frame export, through frmCap and Avi.</summary>
Public Class RecordingTests
    Inherits FormTest

    <Fact>
    Public Sub RecordPauseResumeStopLeavesVideoAndSound()
        ' Ten seconds of 8-bit mono at 11025 Hz; i * 7 mod 256 varies from byte to byte, so a gap
        ' or a repeated stretch in the recorded sound shows up in the byte comparison.
        Dim bytSamples(11025 * 10 - 1) As Byte
        For i As Integer = 0 To bytSamples.Length - 1
            bytSamples(i) = CByte((i * 7) Mod 256)
        Next
        Dim strWav As String = IO.Path.Combine(strFolder, "in.wav")
        WriteWav(strWav, 11025, 1, 8, bytSamples)
        ' Set only for this recording and cleared afterwards; the recorded sound is later compared
        ' with the start of this file.
        Environment.SetEnvironmentVariable("WAVEIN_FILE", strWav)
        WriteConfig()
        Dim frm As New frmCap
        frm.Show()
        Pump(300)

        ' || before any recording does nothing.
        frm.tbtnPause.PerformClick()
        ' Timeline: 2 s recording, 1.5 s paused, then 1 s more in Record, so about 3 s should be
        ' kept.
        frm.tbtnRecord.PerformClick()
        Pump(2000)
        frm.tbtnPause.PerformClick()
        Pump(1500)
        frm.tbtnPause.PerformClick()
        Dim strAvi As String = Record(frm, 1000)
        Environment.SetEnvironmentVariable("WAVEIN_FILE", Nothing)

        Dim strStreams() As String = Streams(strAvi)
        Assert.Equal(2, strStreams.Length)
        Dim strVideo() As String = strStreams(0).Split(","c)
        ' With the default config, frames are msvideo1 at the capture panel's size.
        Assert.Equal({"msvideo1", CStr(frm.pnlCapture.Width), CStr(frm.pnlCapture.Height)}, strVideo.Take(3))
        ' About 3 s at the default 10 frames per second gives about 30 frames; the range allows
        ' for timing slack.
        Assert.InRange(CInt(strVideo(4)), 25, 33)
        ' ffmpeg writes only the audio stream, as raw unsigned 8-bit samples, to standard output.
        Dim bytSound() As Byte = Run("ffmpeg", "-v error -i """ & strAvi & """ -map 0:a -f u8 -")
        ' 3 s at 11025 Hz is 33075 bytes, with ±10% allowed; counting the 1.5 s pause (4.5 s,
        ' 49612 bytes) would fall outside the range.
        Assert.InRange(bytSound.Length, 11025 * 2.7, 11025 * 3.3)
        ' The sound must begin at the file's first byte and continue across the pause without a
        ' gap.
        Assert.Equal(bytSamples.Take(bytSound.Length), bytSound)
    End Sub

    <Fact>
    Public Sub ReadFrameExportsEveryFrameAsBitmap()
        WriteConfig("Sound", "0")
        Dim frm As frmCap = ShowMarked(New frmCap)
        Dim strAvi As String = Record(frm, 1000)
        Dim strStreams() As String = Streams(strAvi)
        Assert.Single(strStreams)

        Dim objAvi As New Avi
        Assert.True(objAvi.AVIOpenRead(strAvi, 0))
        ' The bitmaps are written into strFolder, numbered from 0.bmp, one per frame.
        objAvi.ReadFrame(strFolder)
        objAvi.AVIClose()

        Dim strFrames() As String = IO.Directory.GetFiles(strFolder, "*.bmp")
        Assert.Equal(CInt(strStreams(0).Split(","c)(4)), strFrames.Length)
        ' Read as the file header places it: libgdiplus takes the pixels from byte 54 whatever bfOffBits says.
        Dim bytBmp() As Byte = IO.File.ReadAllBytes(IO.Path.Combine(strFolder, "0.bmp"))
        ' These are BMP header offsets: width at byte 18 and height at byte 22, with the pixel
        ' data offset (bfOffBits) at byte 10.
        Dim intWidth As Integer = BitConverter.ToInt32(bytBmp, 18), intHeight As Integer = BitConverter.ToInt32(bytBmp, 22)
        Assert.Equal(frm.pnlCapture.Size, New Size(intWidth, intHeight))
        ' 24-bit rows are padded to a multiple of 4 bytes; for example, width 101 gives 303 bytes,
        ' padded to 304.
        Dim intStride As Integer = ((intWidth * 3 + 3) \ 4) * 4
        Dim objPixel As Func(Of Integer, Color) = Function(y)
                                                       ' Rows are stored bottom-up, so row y is at height −
                                                       ' 1 − y; the 30 is x = 10 times 3 bytes per pixel.
                                                       Dim intAt As Integer = BitConverter.ToInt32(bytBmp, 10) + (intHeight - 1 - y) * intStride + 30
                                                       ' Pixels are stored blue, green, red.
                                                       Return Color.FromArgb(bytBmp(intAt + 2), bytBmp(intAt + 1), bytBmp(intAt))
                                                   End Function
        AssertUprightMark(objPixel(10), objPixel(intHeight - 10))
    End Sub

    <Fact>
    Public Sub SoundOfWiderSamplesIsJoinedAtItsOwnLength()
        WriteConfig()
        Dim strAvi As String = IO.Path.Combine(strFolder, "a.avi"), strWav As String = IO.Path.Combine(strFolder, "b.wav")
        Dim objAvi As New Avi
        ' Builds a one-frame 64×48 AVI to have a video to join the sound to.
        Assert.True(objAvi.AVIOpenWrite(strAvi, 0))
        Using objBmp As New Bitmap(64, 48)
            objAvi.PreWriteFrame(objBmp, 10, False)
            objAvi.WriteFrame(objBmp)
        End Using
        objAvi.AVIClose()
        ' One second of 16-bit stereo: 8000 samples of 4 bytes, and as many in the joined stream.
        WriteWav(strWav, 8000, 2, 16, New Byte(8000 * 4 - 1) {})
        Assert.True(New Avi().UniteFiles(strAvi, strWav))
        ' The audio line has no width, height or pix_fmt, so its second field is nb_frames: 8000
        ' means the 32000 bytes were counted as 4-byte samples.
        Assert.Equal("pcm_s16le,8000", Streams(strAvi)(1))
    End Sub

    <Fact>
    Public Sub SoundIsSavedUnderAPathWithSpacesAndAFailedSaveIsReported()
        Dim objWav As New Wav
        Dim strWav As String = IO.Path.Combine(strFolder, "with space.wav")
        objWav.RecordStart()
        ' The path contains a space and still saves the file.
        Assert.True(objWav.RecordStop(strWav))
        Assert.True(IO.File.Exists(strWav))
        objWav.RecordStart()
        ' The folder does not exist, so the save fails and RecordStop returns False.
        Assert.False(objWav.RecordStop(IO.Path.Combine(strFolder, "missing", "x.wav")))
    End Sub

    <Fact>
    Public Sub CompressOptionsAreNothingForMissingOrBrokenConfig()
        Dim strXml As String = IO.Path.Combine(strFolder, "Config.xml")
        ' Config.xml has not been written in this folder yet.
        Assert.Null(New Avi().GetCompressOptions(strXml))
        FormatConfig(strXml)
        ' A freshly formatted Config.xml yields twelve values, with the default fccHandler second.
        Assert.Equal({0, 1668707181, 0, 10000, 0, 8, 0, 0, 0, 4, 0, 0}, New Avi().GetCompressOptions(strXml))
        ' A non-numeric fccHandler also reads as Nothing.
        IO.File.WriteAllText(strXml, IO.File.ReadAllText(strXml).Replace(">1668707181<", ">msvc<"))
        Assert.Null(New Avi().GetCompressOptions(strXml))
        ' A file that isn't XML reads as Nothing, and SetConfig then writes it anew.
        IO.File.WriteAllText(strXml, "<DataSet><Data>")
        Assert.Null(New Avi().GetCompressOptions(strXml))
        Dim intValues() As Integer = {0, 541215044, 0, 0, 0, 8, 0, 0, 0, 0, 0, 0}
        ' Call is needed to run a method on a new object as a statement.
        Call New Avi().SetConfig(strXml, intValues)
        ' The values written are read back unchanged.
        Assert.Equal(intValues, New Avi().GetCompressOptions(strXml))
    End Sub
End Class
