''' <summary>The start, as Sub Main runs it: Config.xml checked or written, then the capture window.</summary>
Public Class StartTests
    Inherits FormTest

    <Fact>
    Public Sub MissingConfigIsWrittenWithDefaultsAndWindowOpensCentred()
        IO.File.Delete(strConfigXml)
        Dim strSeen() As String = Nothing
        WhenShown(Of frmCap)(Sub(frm)
                                 strSeen = {frm.Text, frm.tlblInfo.Text, frm.Location.ToString,
                                            frm.pnlCapture.Width & "×" & frm.pnlCapture.Height,
                                            New Point((SystemInformation.WorkingArea.Width - frm.Width) \ 2, (SystemInformation.WorkingArea.Height - frm.Height) \ 2).ToString}
                                 frm.Close()
                             End Sub)
        Main.Main(New String() {})

        Assert.Equal("窓録 ～Desktop Cam～ 5.0.0 β3バージョン", strSeen(0))
        Assert.Equal(strSeen(3), strSeen(1))
        Assert.Equal(strSeen(4), strSeen(2))
        Assert.Equal({"1668707181", "100", "1", "0", "1", Application.StartupPath, "5.0.0"},
                     {ReadConfig("fccHandler"), ReadConfig("Interval"), ReadConfig("Sound"), ReadConfig("SaveBmp"), ReadConfig("Cursor"), ReadConfig("SaveFolder"), ReadConfig("Version")})
    End Sub

    <Fact>
    Public Sub OutdatedConfigIsReplacedAndCurrentOneKept()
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
                                 frm.Size = New Size(420, 350)
                                 frm.Close()
                             End Sub)
        Main.Main(New String() {})
        Assert.Equal({"420", "350"}, {ReadConfig("Width"), ReadConfig("Height")})

        Dim objSize As Size
        WhenShown(Of frmCap)(Sub(frm)
                                 objSize = frm.Size
                                 frm.Close()
                             End Sub)
        Main.Main(New String() {})
        Assert.Equal(New Size(420, 350), objSize)
    End Sub
End Class
