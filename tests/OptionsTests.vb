''' <summary>The capture window's buttons and per-frame JPEGs, and the options window with its compression choice.</summary>
Public Class OptionsTests
    Inherits FormTest

    <Fact>
    Public Sub ButtonsStandAtTheRightEndClearOfTheInfoLabel()
        WriteConfig()
        Dim frm As New frmCap
        frm.Show()
        Pump(300)
        ' intLeft starts at the first strip's right edge, where the info label ends, so the first
        ' button must sit to its right; after each button it moves to that button's right edge, so
        ' the buttons must also run left to right without overlapping.
        Dim intLeft As Integer = frm.ToolStrip1.Right
        For Each objButton As ToolStripItem In {frm.tbtnRecord, frm.tbtnPause, frm.tbtnStop}
            Assert.True(objButton.Visible, objButton.Name)
            ' Button bounds are relative to ToolStrip2, so adding its Left puts them in the form's
            ' coordinates; the upper bound keeps each button wholly inside ToolStrip2.
            Assert.InRange(frm.ToolStrip2.Left + objButton.Bounds.Left, intLeft, frm.ToolStrip2.Right - objButton.Width)
            intLeft = frm.ToolStrip2.Left + objButton.Bounds.Right
        Next
    End Sub

    <Fact>
    Public Sub SaveBmpLeavesOneUprightJpegPerFrame()
        ' Sound off leaves the AVI with a single video stream, so the first CSV line from Streams
        ' is the video.
        WriteConfig("SaveBmp", "1", "Sound", "0")
        Dim strAvi As String = Record(ShowMarked(New frmCap), 1000)
        Dim strJpegs As String = IO.Path.Combine(strFolder, IO.Path.GetFileNameWithoutExtension(strAvi))
        ' The names are sorted by the number before the dot, so 10.jpg comes after 9.jpg rather
        ' than after 1.jpg.
        Dim strNames() As String = IO.Directory.GetFiles(strJpegs).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) CInt(f.Split("."c)(0))).ToArray()
        ' Field 4 of the video line is nb_frames, so there must be exactly one JPEG per recorded
        ' frame.
        Assert.Equal(CInt(Streams(strAvi)(0).Split(","c)(4)), strNames.Length)
        ' The names must run 1.jpg to N.jpg without gaps, numbered from 1, not 0.
        Assert.Equal(Enumerable.Range(1, strNames.Length).Select(Function(i) i & ".jpg"), strNames)
        Using objJpeg As New Bitmap(IO.Path.Combine(strJpegs, "1.jpg"))
            ' (10,10) lies inside the 40×40 red label and the pixel 10 rows above the bottom lies
            ' on the panel, so a vertically flipped JPEG fails.
            AssertUprightMark(objJpeg.GetPixel(10, 10), objJpeg.GetPixel(10, objJpeg.Height - 10))
        End Using
    End Sub

    <Fact>
    Public Sub OptionsWindowShowsConfigAndSavesChanges()
        ' An Interval of 200 ms shows as 5 frames per second (1000 / 200) in both the text box and
        ' the trackbar, and with this fccHandler the compress box shows unchecked.
        WriteConfig("fccHandler", "541215044", "Interval", "200", "Sound", "0", "SaveBmp", "1", "Cursor", "0")
        Dim frm As New frmConfig
        frm.Show()
        Assert.Equal({"False", "False", "5", "5", strFolder, "True", "False"},
                     {frm.chkCompress.Checked.ToString, frm.chkSoundRecord.Checked.ToString, frm.txtFrameRate.Text, frm.trbFrameRate.Value.ToString,
                      frm.txtSaveFolder.Text, frm.chkSaveBmp.Checked.ToString, frm.chkCursor.Checked.ToString})

        frm.trbFrameRate.Value = 2
        ' Setting Value does not raise Scroll, so the protected OnScroll is invoked through
        ' reflection to run the form's scroll handling, which updates the text box.
        GetType(TrackBar).GetMethod("OnScroll", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm.trbFrameRate, {EventArgs.Empty})
        Assert.Equal("2", frm.txtFrameRate.Text)
        frm.chkCompress.Checked = True
        frm.chkSoundRecord.Checked = True
        frm.chkSaveBmp.Checked = False
        frm.chkCursor.Checked = True
        Dim frmOpened As frmCap = Nothing
        ' Saving opens a capture window from inside the click; the timer fires in the loop that
        ' shows it, keeps the window and closes it, so that PerformClick can return.
        WhenShown(Of frmCap)(Sub(cap)
                                 frmOpened = cap
                                 cap.Close()
                             End Sub)
        frm.btnSaveConfig.PerformClick()
        frmOpened.Dispose()

        Assert.NotNull(frmOpened)
        ' 2 frames per second is saved as an Interval of 1000 / 2 = 500, the checked compress box
        ' as 1668707181, and the check boxes as 1 or 0.
        Assert.Equal({"1668707181", "500", "1", "0", "1", strFolder},
                     {ReadConfig("fccHandler"), ReadConfig("Interval"), ReadConfig("Sound"), ReadConfig("SaveBmp"), ReadConfig("Cursor"), ReadConfig("SaveFolder")})
        ' The loaded setting changes as well, so saving also reloads the configuration the capture
        ' window uses.
        Assert.Equal("500", strCfgInterval)
    End Sub

    <Fact>
    Public Sub UncheckedCompressRecordsUncompressedAndStaysInConfig()
        WriteConfig("Sound", "0")
        Dim frm As New frmConfig
        frm.Show()
        frm.chkCompress.Checked = False
        Dim strAvi As String = Nothing
        Dim frmOpened As frmCap = Nothing
        ' The recording runs inside the capture window that the save opens, before that window is
        ' closed.
        WhenShown(Of frmCap)(Sub(cap)
                                 frmOpened = cap
                                 strAvi = Record(cap, 1000)
                                 cap.Close()
                             End Sub)
        frm.btnSaveConfig.PerformClick()
        frmOpened.Dispose()

        Dim strVideo() As String = Streams(strAvi)(0).Split(","c)
        ' Field 0 is codec_name and field 3 is pix_fmt: unchecked compress gives raw frames of
        ' 24-bit BGR.
        Assert.Equal({"rawvideo", "bgr24"}, {strVideo(0), strVideo(3)})
        ' The unchecked choice is written as 541215044 and is still there after recording.
        Assert.Equal("541215044", ReadConfig("fccHandler"))
    End Sub

    <Fact>
    Public Sub WithoutConfigOptionsWindowWritesAndShowsDefaults()
        ' With no Config.xml present, showing the options window writes one, so Version can be
        ' read right after Show.
        IO.File.Delete(strConfigXml)
        Dim frm As New frmConfig
        frm.Show()
        Assert.Equal("5.0.0", ReadConfig("Version"))
        ' The defaults are compress and sound on and 10 frames per second, matching the default
        ' Interval of 100 ms (1000 / 100).
        Assert.Equal({"True", "True", "10", "10", Application.StartupPath},
                     {frm.chkCompress.Checked.ToString, frm.chkSoundRecord.Checked.ToString, frm.txtFrameRate.Text, frm.trbFrameRate.Value.ToString, frm.txtSaveFolder.Text})
    End Sub
End Class
