Imports System.Runtime.CompilerServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: Config.xml written with chosen values, the message loop pumped while
''' the forms record, a form handled once it shows, and ffprobe's reading of an AVI.
''' </summary>
Public MustInherit Class FormTest
    Implements IDisposable

    Protected ReadOnly strFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())

    Protected Sub New()
        IO.Directory.CreateDirectory(strFolder)
    End Sub

    ''' <summary>Config.xml as FormatConfig writes it, SaveFolder this test's folder, then the pairs given.</summary>
    Protected Sub WriteConfig(ByVal ParamArray strPairs() As String)
        IO.File.Delete(strConfigXml)
        FormatConfig(strConfigXml)
        Dim ds As DataSet = GetDataSet(strConfigXml)
        ds.Tables(0).Rows(0)("SaveFolder") = strFolder
        For i As Integer = 0 To strPairs.Length - 1 Step 2
            ds.Tables(0).Rows(0)(strPairs(i)) = strPairs(i + 1)
        Next
        ds.WriteXml(strConfigXml)
        GetConfig(strConfigXml)
    End Sub

    Protected Function ReadConfig(ByVal strName As String) As String
        Return GetDataSet(strConfigXml).Tables(0).Rows(0)(strName).ToString
    End Function

    Protected Shared Sub Pump(ByVal intMs As Integer)
        Dim objWatch As Stopwatch = Stopwatch.StartNew()
        Do While objWatch.ElapsedMilliseconds < intMs
            Application.DoEvents()
            Threading.Thread.Sleep(2)
        Loop
    End Sub

    ''' <summary>Runs the action on the first shown form of type T, from the message loop that shows it.</summary>
    Protected Shared Sub WhenShown(Of T As Form)(ByVal objAction As Action(Of T))
        Dim objTimer As New Timer With {.Interval = 200}
        AddHandler objTimer.Tick, Sub()
                                      Dim frm As T = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(f) f.Visible)
                                      If frm Is Nothing Then Return
                                      objTimer.Stop()
                                      objAction(frm)
                                  End Sub
        objTimer.Start()
    End Sub

    ''' <summary>● for the given time, then ■; returns the AVI left in SaveFolder.</summary>
    Protected Function Record(ByVal frm As frmCap, ByVal intMs As Integer) As String
        frm.tbtnRecord.PerformClick()
        Pump(intMs)
        frm.tbtnStop.PerformClick()
        Pump(300)
        Return IO.Directory.GetFiles(strFolder, "*.avi").Single()
    End Function

    ''' <summary>A panel with a red mark at its top left, as the screen shows it.</summary>
    Protected Function ShowMarked(ByVal frm As frmCap) As frmCap
        frm.pnlCapture.Controls.Add(New Label With {.BackColor = Color.Red, .Bounds = New Rectangle(0, 0, 40, 40)})
        frm.Show()
        Pump(500)
        Return frm
    End Function

    ''' <summary>The mark at the top left, the panel's green below it.</summary>
    Protected Shared Sub AssertUprightMark(ByVal objTopLeft As Color, ByVal objBottomLeft As Color)
        Assert.True(objTopLeft.R > 200 AndAlso objTopLeft.G < 60, objTopLeft.ToString)
        Assert.True(objBottomLeft.G > 100 AndAlso objBottomLeft.R < 60, objBottomLeft.ToString)
    End Sub

    ''' <summary>ffprobe's codec_name, width, height, pix_fmt and nb_frames of each stream, one line each.</summary>
    Protected Shared Function Streams(ByVal strAvi As String) As String()
        Return Encoding.ASCII.GetString(Run("ffprobe", "-v error -show_entries stream=codec_name,width,height,pix_fmt,nb_frames -of csv=p=0 """ & strAvi & """")).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Protected Shared Sub WriteWav(ByVal strWav As String, ByVal intRate As Integer, ByVal shtChannels As Short, ByVal shtBits As Short, ByVal bytData() As Byte)
        Dim shtAlign As Short = CShort(shtChannels * shtBits \ 8)
        Using objOut As New IO.BinaryWriter(IO.File.Create(strWav))
            objOut.Write(Encoding.ASCII.GetBytes("RIFF")) : objOut.Write(36 + bytData.Length) : objOut.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
            objOut.Write(16) : objOut.Write(CShort(1)) : objOut.Write(shtChannels) : objOut.Write(intRate) : objOut.Write(intRate * shtAlign) : objOut.Write(shtAlign) : objOut.Write(shtBits)
            objOut.Write(Encoding.ASCII.GetBytes("data")) : objOut.Write(bytData.Length) : objOut.Write(bytData)
        End Using
    End Sub

    Protected Shared Function Run(ByVal strFile As String, ByVal strArgs As String) As Byte()
        Dim objInfo As New ProcessStartInfo(strFile, strArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using objProcess As Process = Process.Start(objInfo), objOut As New IO.MemoryStream
            objProcess.StandardOutput.BaseStream.CopyTo(objOut)
            objProcess.WaitForExit()
            Return objOut.ToArray()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each frm As Form In Application.OpenForms.Cast(Of Form).ToArray()
            frm.Dispose()
        Next
        IO.File.Delete(strConfigXml)
        IO.Directory.Delete(strFolder, True)
    End Sub
End Class
