' Starts the program: it allows only one running copy, makes sure a Config.xml beside the
' executable exists with a version of at least 5.0.0, and then opens either the configuration form
' or the capture form. The configuration is a DataSet with one table holding a single row, written
' with WriteXml and read back with ReadXml. TemplateDS defines the columns and FormatConfig fills
' the defaults. The other routines each open the file again for one read or one rewrite of that
' row, and they share the module's public fields. Every failure is passed to CatchError instead of
' being thrown to the caller.
Option Explicit On 
Option Strict On
Imports System.Reflection

Module Main
    Declare Function GetDC Lib "user32.dll" Alias "GetDC" (ByVal hWnd As Int32) As Int32
    Declare Function DeleteDC Lib "GDI32" Alias "DeleteDC" (ByVal hDC As Int32) As Int32
    Declare Function DeleteObject Lib "GDI32" Alias "DeleteObject" (ByVal hObj As Int32) As Int32
    Declare Function GetDesktopWindow Lib "user32.dll" Alias "GetDesktopWindow" () As Int32
    Declare Function CreateCompatibleDC Lib "GDI32" Alias "CreateCompatibleDC" (ByVal hDC As Int32) As Int32
    Declare Function GetDeviceCaps Lib "gdi32" Alias "GetDeviceCaps" (ByVal hdc As Int32, ByVal nIndex As Int32) As Int32
    Declare Function CreateCompatibleBitmap Lib "GDI32" Alias "CreateCompatibleBitmap" (ByVal hDC As Int32, ByVal nWidth As Int32, ByVal nHeight As Int32) As Int32
    Declare Function SelectObject Lib "GDI32" Alias "SelectObject" (ByVal hDC As Int32, ByVal hObject As Int32) As Int32
    Declare Function BitBlt Lib "GDI32" Alias "BitBlt" (ByVal srchDC As Int32, ByVal srcX As Int32, ByVal srcY As Int32, ByVal srcW As Int32, ByVal srcH As Int32, ByVal desthDC As Int32, ByVal destX As Int32, ByVal destY As Int32, ByVal op As Int32) As Int32

    ''' <summary>
    ''' Raster operation code for BitBlt's last argument, which copies source pixels unchanged to
    ''' the destination.
    ''' </summary>
    Const SRCCOPY As Long = &HCC0020

    Public pstrXmlPath As String = "http://soft.example/DesktopCam/dataset2.xml"
    Public pstrUpdaterUrl As String = "http://soft.example/DesktopCam/Updater2.exe"
    ''' <summary>
    ''' Paths built from StartupPath point into the folder that holds the executable, and are
    ''' computed once when the module is initialised.
    ''' </summary>
    Public pstrUpdaterPath As String = Application.StartupPath & "\" & "Updater2.exe"
    Public pstrAppPath As String = Application.ExecutablePath
    Public pstrAppUrl As String = "http://soft.example/DesktopCam/DesktopCam.exe"
    ''' <summary>
    ''' Every config routine below is called with this path.
    ''' </summary>
    Public strConfigXml As String = Application.StartupPath & "\" & "Config.xml"
    Public dsConfig As DataSet
    Public intRecCounter As Integer
    ''' <summary>
    ''' The strCfg fields hold the stored settings as text and are filled only by GetConfig, so they
    ''' stay Nothing when the Shift branch opens the configuration form.
    ''' </summary>
    Public strCfgfccHandler As String
    Public strCfgSound As String
    Public strCfgInterval As String
    Public strCfgSaveFolder As String
    Public strCfgSavBmp As String
    Public strCfgVersion As String
    Public strCfgCursor As String

    <STAThread()> _
    Public Sub Main(ByVal CmdArgs() As String)
        Application.EnableVisualStyles()

        Try
            ' The returned array includes this process, so UBound is above 0 only when another
            ' process with the same name is running; one other copy gives a length of 2 and a
            ' UBound of 1.
            If UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)) > 0 Then  '避免启动多进程
                Application.Exit()
                Exit Sub
            End If

            ' A missing or unreadable file reads as version "0", which fails the check, so it is
            ' rebuilt. The comparison is by version number, so "5.1.0" and "10.0.0" pass and
            ' "4.9.9" fails.
            If Not CheckVersion(strConfigXml, "5.0.0") Then  'Config.xml 不存在则重新生成
                ' The file has to be deleted first, because FormatConfig writes only when no file
                ' exists; File.Delete does not throw when the path is already missing.
                System.IO.File.Delete(strConfigXml)
                FormatConfig(strConfigXml)
            End If

            ' The Shift key is read once, at startup, to choose the form.
            If (Control.ModifierKeys And Keys.Shift) <> 0 Then  '如果按下 Shift 键则启动配置窗口
                Application.Run(New frmConfig)
            Else
                GetConfig(strConfigXml)
                Application.Run(New frmCap)
            End If

        Catch ex As Exception
            ' Any exception ends Main after it is reported, which closes the program.
            CatchError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the stored version parses as a Version at or above strVersion; for
    ''' example, "5.0.3" gives 5.0.3 &gt;= 5.0.0, so the result is True.
    ''' </summary>
    Private Function CheckVersion(ByVal strXmlPath As String, ByVal strVersion As String) As Boolean
        CheckVersion = True
        Try
            Dim objVersion As Version = Nothing
            If Version.TryParse(GetVersion(strXmlPath), objVersion) AndAlso objVersion >= New Version(strVersion) Then
                Return (True)
            Else
                Return (False)
            End If
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Function

    '取得 dsConfig
    Public Function GetDataSet(ByVal strXmlPath As String) As DataSet
        ' Returns Nothing for a missing file or a failed read, and callers test for that with
        ' IsNothing.
        Try
            If IO.File.Exists(strXmlPath) = True Then
                Dim dsTmp As New DataSet
                ' The stream is closed before returning, even when reading throws, so callers can
                ' reopen the same path for writing.
                Using xmlfs As New IO.FileStream(strXmlPath, IO.FileMode.Open)
                    ' ReadXml infers the columns from the file, so each value comes back as text,
                    ' including Width and Height.
                    dsTmp.ReadXml(xmlfs)
                End Using
                Return (dsTmp)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            CatchError(ex.ToString)
            Return Nothing
        End Try
    End Function

    '建立 Config.xml
    Public Function FormatConfig(ByVal strXmlPath As String) As Boolean
        ' Writes a default file only when none exists, so an existing file is never overwritten
        ' here.
        Dim ds As DataSet
        Dim dr As DataRow
        Try
            ds = Nothing
            If IO.File.Exists(strXmlPath) = False Then
                ds = TemplateDS()
                ' Every column except Width and Height is a string column, so these numbers are
                ' stored as text.
                dr = ds.Tables(0).NewRow
                dr.Item("fccType") = 0
                dr.Item("fccHandler") = 1668707181
                dr.Item("dwKeyFrameEvery") = 0
                dr.Item("dwQuality") = 10000
                dr.Item("dwBytesPerSecond") = 0
                dr.Item("dwFlags") = 8
                dr.Item("lpFormat") = 0
                dr.Item("cbFormat") = 0
                dr.Item("lpParms") = 0
                dr.Item("cbParms") = 4
                dr.Item("dwInterleaveEvery") = 0

                dr.Item("Width") = 336
                dr.Item("Height") = 302
                dr.Item("SaveFolder") = Application.StartupPath
                dr.Item("Interval") = 100
                dr.Item("Sound") = 1
                dr.Item("SaveBmp") = 0
                dr.Item("Cursor") = 1
                dr.Item("Version") = Assembly.GetExecutingAssembly.GetName.Version.Major & "." & _
                                     Assembly.GetExecutingAssembly.GetName.Version.Minor & "." & _
                                     Assembly.GetExecutingAssembly.GetName.Version.Build

                ds.Tables(0).Rows.Add(dr)
                ds.AcceptChanges()


                ' The writer creates the file or truncates it, and closing it in Finally releases
                ' the handle even when writing fails.
                Dim xmlTxtWrite As New Xml.XmlTextWriter(strXmlPath, System.Text.Encoding.UTF8)
                xmlTxtWrite.Formatting = Xml.Formatting.Indented

                Try
                    ' The XML declaration comes first, then a root element named "DataSet" with
                    ' one "Data" element for the row.
                    xmlTxtWrite.WriteStartDocument()
                    ds.WriteXml(xmlTxtWrite)
                    xmlTxtWrite.WriteEndDocument()
                Catch ex As Exception
                    CatchError(ex.ToString)
                Finally
                    xmlTxtWrite.Close()
                End Try
            End If
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Function

    '寫入 Windows 尺寸
    Public Sub SetSizeConfig(ByVal strXmlPath As String, ByVal intWidth As Integer, ByVal intHeight As Integer)
        Dim ds As DataSet
        Dim dr As DataRow

        Try
            ' The whole file is read back and rewritten, so every setting except Width and Height
            ' keeps its stored value. A file that can't be read is left as it is.
            ds = GetDataSet(strXmlPath)
            If Not IsNothing(ds) Then
                ' Only the first row is used, as in every reader here.
                dr = ds.Tables(0).Rows(0)
                dr("Width") = intWidth
                dr("Height") = intHeight
                ds.AcceptChanges()
            Else
                Exit Sub
            End If

            ' Rewriting is possible because GetDataSet has already closed its stream on this path.
            Dim xmlTxtWrite As New Xml.XmlTextWriter(strXmlPath, System.Text.Encoding.UTF8)
            xmlTxtWrite.Formatting = Xml.Formatting.Indented

            Try
                xmlTxtWrite.WriteStartDocument()
                ds.WriteXml(xmlTxtWrite)
                xmlTxtWrite.WriteEndDocument()
            Catch ex As Exception
                CatchError(ex.ToString)
            Finally
                xmlTxtWrite.Close()
            End Try
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Sub

    '取得 Windows 尺寸 返回 ArrayList(X,Y)
    Public Function GetFormSize(ByVal strXmlPath As String) As ArrayList
        Dim arlReturn As New ArrayList

        Try
            If IO.File.Exists(strXmlPath) Then
                Dim dsTmp As DataSet = GetDataSet(strXmlPath)
                If IsNothing(dsTmp) Then
                    arlReturn = Nothing
                Else
                    arlReturn.Add(dsTmp.Tables(0).Rows(0).Item("Width"))
                    arlReturn.Add(dsTmp.Tables(0).Rows(0).Item("Height"))
                End If
            Else
                arlReturn = Nothing
            End If
        Catch ex As Exception
            arlReturn = Nothing
            CatchError(ex.ToString)
        End Try
        Return (arlReturn)
    End Function

    '讀取 Config.xml
    Public Function GetConfig(ByVal strXmlPath As String) As Boolean
        Dim drTmp As DataRow
        GetConfig = True
        Try
            If IO.File.Exists(strXmlPath) Then
                Dim dsTmp As DataSet = GetDataSet(strXmlPath)
                ' When GetDataSet returns Nothing, this line throws, and the result becomes False.
                drTmp = dsTmp.Tables(0).Rows(0)
                strCfgfccHandler = drTmp("fccHandler").ToString
                strCfgSound = drTmp("Sound").ToString
                strCfgInterval = drTmp("Interval").ToString
                strCfgSaveFolder = drTmp("SaveFolder").ToString
                strCfgSavBmp = drTmp("SaveBmp").ToString
                strCfgVersion = drTmp("Version").ToString
                strCfgCursor = drTmp("Cursor").ToString

            End If
        Catch ex As Exception
            GetConfig = False
            CatchError(ex.ToString)
        End Try
    End Function

    '取得版本号
    Public Function GetVersion(ByVal strXmlPath As String) As String
        GetVersion = "0"
        Try
            If IO.File.Exists(strXmlPath) Then
                Dim dsTmp As DataSet = GetDataSet(strXmlPath)
                If IsNothing(dsTmp) Then
                Else
                    GetVersion = dsTmp.Tables(0).Rows(0).Item("Version").ToString
                End If
            End If
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Function

    '建立 DataSet
    Public Function TemplateDS() As DataSet
        Try
            Dim ds As New DataSet("DataSet")
            Dim dt As New DataTable("Data")
            Dim dcFccType, dcKeyFrameEvery, dcQuality, dcBytesPerSecond, dcFlags, dcLpFormat, dcCbFormat, dcLpParms, dcCbParms, dcCursor As DataColumn, dcFccHandler As DataColumn, dcInterleaveEvery As DataColumn
            Dim dcWidth As DataColumn, dcHeight As DataColumn, dcSaveFolder As DataColumn, dcInterval As DataColumn, dcSound As DataColumn, dcSaveBmp As DataColumn

            dcFccType = New DataColumn("fccType", GetType(System.String))
            dcFccHandler = New DataColumn("fccHandler", GetType(System.String))
            dcKeyFrameEvery = New DataColumn("dwKeyFrameEvery", GetType(System.String))
            dcQuality = New DataColumn("dwQuality", GetType(System.String))
            dcBytesPerSecond = New DataColumn("dwBytesPerSecond", GetType(System.String))
            dcFlags = New DataColumn("dwFlags", GetType(System.String))
            dcLpFormat = New DataColumn("lpFormat", GetType(System.String))
            dcCbFormat = New DataColumn("cbFormat", GetType(System.String))
            dcLpParms = New DataColumn("lpParms", GetType(System.String))
            dcCbParms = New DataColumn("cbParms", GetType(System.String))
            dcInterleaveEvery = New DataColumn("dwInterleaveEvery", GetType(System.String))

            dcWidth = New DataColumn("Width", GetType(System.Int32))
            dcHeight = New DataColumn("Height", GetType(System.Int32))
            dcSaveFolder = New DataColumn("SaveFolder", GetType(System.String))
            dcInterval = New DataColumn("Interval", GetType(System.String))
            dcSound = New DataColumn("Sound", GetType(System.String))
            dcSaveBmp = New DataColumn("SaveBmp", GetType(System.String))
            dcCursor = New DataColumn("Cursor", GetType(System.String))
            Dim dcVersion As New DataColumn("Version", GetType(System.String))

            dt.Columns.Add(dcFccType)
            dt.Columns.Add(dcFccHandler)
            dt.Columns.Add(dcKeyFrameEvery)
            dt.Columns.Add(dcQuality)
            dt.Columns.Add(dcBytesPerSecond)
            dt.Columns.Add(dcFlags)
            dt.Columns.Add(dcLpFormat)
            dt.Columns.Add(dcCbFormat)
            dt.Columns.Add(dcLpParms)
            dt.Columns.Add(dcCbParms)
            dt.Columns.Add(dcInterleaveEvery)

            dt.Columns.Add(dcWidth)
            dt.Columns.Add(dcHeight)
            dt.Columns.Add(dcSaveFolder)
            dt.Columns.Add(dcInterval)
            dt.Columns.Add(dcSound)
            dt.Columns.Add(dcSaveBmp)
            dt.Columns.Add(dcCursor)
            dt.Columns.Add(dcVersion)

            ds.Tables.Add(dt)
            Return (ds)
        Catch ex As Exception
            CatchError(ex.ToString)
            Return Nothing
        End Try
    End Function

    '錯誤回報
    Public Sub CatchError(ByVal strError As String)
        Dim strMethod As String

        ' Frame 1 is the caller, so an error reported from GetDataSet is labelled "GetDataSet".
        strMethod = New StackFrame(1).GetMethod.Name

        If (Control.ModifierKeys And Keys.Alt) <> 0 Then
            MsgBox(strMethod & "/" & strError)
        End If

        Console.Write("●" & strMethod & "/" & strError)
    End Sub

End Module
