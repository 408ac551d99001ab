''' <summary>Recording, pause, stop, the sound joined in, and the frame export, through frmCap and Avi.</summary>
Public Class RecordingTests
    Inherits FormTest

    <Fact>
    Public Sub RecordPauseResumeStopLeavesVideoAndSound()
        Dim bytSamples(11025 * 10 - 1) As Byte
        For i As Integer = 0 To bytSamples.Length - 1
            bytSamples(i) = CByte((i * 7) Mod 256)
        Next
        Dim strWav As String = IO.Path.Combine(strFolder, "in.wav")
        Using objOut As New IO.BinaryWriter(IO.File.Create(strWav))
            objOut.Write(Encoding.ASCII.GetBytes("RIFF")) : objOut.Write(36 + bytSamples.Length) : objOut.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
            objOut.Write(16) : objOut.Write(CShort(1)) : objOut.Write(CShort(1)) : objOut.Write(11025) : objOut.Write(11025) : objOut.Write(CShort(1)) : objOut.Write(CShort(8))
            objOut.Write(Encoding.ASCII.GetBytes("data")) : objOut.Write(bytSamples.Length) : objOut.Write(bytSamples)
        End Using
        Environment.SetEnvironmentVariable("WAVEIN_FILE", strWav)
        WriteConfig()
        Dim frm As New frmCap
        frm.Show()
        Pump(300)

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
        Assert.Equal({"msvideo1", CStr(frm.pnlCapture.Width), CStr(frm.pnlCapture.Height)}, strVideo.Take(3))
        Assert.InRange(CInt(strVideo(4)), 25, 33)
        Dim bytSound() As Byte = Run("ffmpeg", "-v error -i """ & strAvi & """ -map 0:a -f u8 -")
        Assert.InRange(bytSound.Length, 11025 * 2.7, 11025 * 3.3)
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
        objAvi.AVIOpenRead(strAvi, 0)
        objAvi.ReadFrame(strFolder)
        objAvi.AVIClose()

        Dim strFrames() As String = IO.Directory.GetFiles(strFolder, "*.bmp")
        Assert.Equal(CInt(strStreams(0).Split(","c)(4)), strFrames.Length)
        ' Read as the file header places it: libgdiplus takes the pixels from byte 54 whatever bfOffBits says.
        Dim bytBmp() As Byte = IO.File.ReadAllBytes(IO.Path.Combine(strFolder, "0.bmp"))
        Dim intWidth As Integer = BitConverter.ToInt32(bytBmp, 18), intHeight As Integer = BitConverter.ToInt32(bytBmp, 22)
        Assert.Equal(frm.pnlCapture.Size, New Size(intWidth, intHeight))
        Dim intStride As Integer = ((intWidth * 3 + 3) \ 4) * 4
        Dim objPixel As Func(Of Integer, Color) = Function(y)
                                                       Dim intAt As Integer = BitConverter.ToInt32(bytBmp, 10) + (intHeight - 1 - y) * intStride + 30
                                                       Return Color.FromArgb(bytBmp(intAt + 2), bytBmp(intAt + 1), bytBmp(intAt))
                                                   End Function
        AssertUprightMark(objPixel(10), objPixel(intHeight - 10))
    End Sub

    <Fact>
    Public Sub CompressOptionsAreNothingForMissingOrBrokenConfig()
        Dim strXml As String = IO.Path.Combine(strFolder, "Config.xml")
        Assert.Null(New Avi().GetCompressOptions(strXml))
        FormatConfig(strXml)
        Assert.Equal({0, 1668707181, 0, 10000, 0, 8, 0, 0, 0, 4, 0, 0}, New Avi().GetCompressOptions(strXml))
        IO.File.WriteAllText(strXml, IO.File.ReadAllText(strXml).Replace(">1668707181<", ">msvc<"))
        Assert.Null(New Avi().GetCompressOptions(strXml))
    End Sub
End Class
