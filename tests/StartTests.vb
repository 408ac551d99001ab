''' <summary>The start, as Sub Main runs it: Config.xml checked or written, then the capture window.</summary>
Public Class StartTests
    Inherits FormTest

    <Fact>
    Public Sub MissingConfigIsWrittenWithDefaultsAndWindowOpensCentred()
        IO.File.Delete(strConfigXml)
        Dim strSeen() As String = Nothing
        ' Main returns only after the window closes, so the values are captured inside its message
        ' loop and then the window is closed.
        WhenShown(Of frmCap)(Sub(frm)
                                 strSeen = {frm.Text, frm.tlblInfo.Text, frm.Location.ToString,
                                            frm.pnlCapture.Width & "×" & frm.pnlCapture.Height,
                                            New Point((SystemInformation.WorkingArea.Width - frm.Width) \ 2, (SystemInformation.WorkingArea.Height - frm.Height) \ 2).ToString}
                                 frm.Close()
                             End Sub)
        Main.Main(New String() {})

        Assert.Equal("窓録 ～Desktop Cam～ 5.0.0 β3バージョン", strSeen(0))
        ' The info label shows the panel size as width×height.
        Assert.Equal(strSeen(3), strSeen(1))
        Assert.Equal(strSeen(4), strSeen(2))
        ' The defaults written when Config.xml is missing.
        Assert.Equal({"1668707181", "100", "1", "0", "1", Application.StartupPath, "5.0.0"},
                     {ReadConfig("fccHandler"), ReadConfig("Interval"), ReadConfig("Sound"), ReadConfig("SaveBmp"), ReadConfig("Cursor"), ReadConfig("SaveFolder"), ReadConfig("Version")})
    End Sub

    <Fact>
    Public Sub OutdatedConfigIsReplacedAndCurrentOneKept()
        ' An older Version makes the start replace the config, so Interval falls back to 100; a
        ' matching Version keeps 200.
        WriteConfig("Version", "4.9.9", "Interval", "200")
        WhenShown(Of frmCap)(Sub(frm) frm.Close())
        Main.Main(New String() {})
        Assert.Equal("100", ReadConfig("Interval"))

        WriteConfig("Version", "5.0.0", "Interval", "200")
        WhenShown(Of frmCap)(Sub(frm) frm.Close())
        Main.Main(New String() {})
        Assert.Equal("200", ReadConfig("Interval"))
    End Sub

    <Fact>
    Public Sub ClosingSizeIsTheNextStartsSize()
        WriteConfig()
        WhenShown(Of frmCap)(Sub(frm)
                                 ' The size at closing is saved to Config.xml.
                                 frm.Size = New Size(420, 350)
                                 frm.Close()
                             End Sub)
        Main.Main(New String() {})
        Assert.Equal({"420", "350"}, {ReadConfig("Width"), ReadConfig("Height")})

        Dim objSize As Size
        WhenShown(Of frmCap)(Sub(frm)
                                 ' The next start opens with the size saved at the previous close.
                                 objSize = frm.Size
                                 frm.Close()
                             End Sub)
        Main.Main(New String() {})
        Assert.Equal(New Size(420, 350), objSize)
    End Sub

    <Fact>
    Public Sub SecondStartEndsWhileFirstRuns()
        ' Started as the README starts it: the runtime's copy named DesktopCam beside the exe.
        Dim strBin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim strConfig As String = IO.Path.Combine(strBin, "Config.xml")
        IO.File.Delete(strConfig)
        ' The exe path is passed as the argument, and both starts use the same ProcessStartInfo.
        Dim objInfo As New ProcessStartInfo(IO.Path.Combine(strBin, "DesktopCam"), """" & IO.Path.Combine(strBin, "DesktopCam.exe") & """") With {.UseShellExecute = False}
        Using objFirst As Process = Process.Start(objInfo)
            Try
                ' The first writes Config.xml once it is past its own check.
                Dim objWatch As Stopwatch = Stopwatch.StartNew()
                ' Waits up to 20 s; the second start is launched even if the file never appears.
                Do Until IO.File.Exists(strConfig) OrElse objWatch.ElapsedMilliseconds > 20000
                    Threading.Thread.Sleep(100)
                Loop
                Using objSecond As Process = Process.Start(objInfo)
                    ' The second start must end within 10 s with exit code 0 while the first is
                    ' still running.
                    Dim blnEnded As Boolean = objSecond.WaitForExit(10000)
                    If Not blnEnded Then objSecond.Kill()
                    Assert.True(blnEnded)
                    Assert.Equal(0, objSecond.ExitCode)
                End Using
                Assert.False(objFirst.HasExited)
            Finally
                ' The first process is killed even when an assertion fails, and its Config.xml is
                ' deleted so later runs start without one.
                objFirst.Kill()
                objFirst.WaitForExit()
                IO.File.Delete(strConfig)
            End Try
        End Using
    End Sub
End Class
