' Records the screen area under pnlCapture into an AVI file, optionally with a WAV soundtrack and
' a JPEG copy of each frame. StartRecord opens the file and lets objAVI settle frame rate and
' codec from a first capture. It then starts objStopwatch, the WAV recorder and
' TimerBackgroundWorker. That worker polls the stopwatch on its own thread and reports each due
' frame; the report runs on the UI thread and starts a short-lived worker whose own report calls
' Recording, which captures through GetCaptureBmp and writes the frame. Pause freezes the
' stopwatch so no frame falls due, and Stop closes the AVI and can merge the audio into it.
Imports System.Runtime.InteropServices

Public Class frmCap

    'オブジェクト作成
    Dim objAVI As New Avi                           'Aviオブジェクト作成
    Dim objWAV As New Wav                           'Wavオブジェクト作成

    'グローバル変数定義
    Private strFilePath As String                   'ファイルパス
    ''' <summary>
    ''' Holds the running assembly's version as major.minor.build, leaving out the revision number.
    ''' </summary>
    Private strVersion As String = _
      Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major & _
      "." & _
      Reflection.Assembly.GetExecutingAssembly.GetName.Version.Minor & _
      "." & _
      Reflection.Assembly.GetExecutingAssembly.GetName.Version.Build
    ''' <summary>
    ''' Field initializers run when the form is constructed, so Main.strCfgInterval must already
    ''' hold the frame interval in milliseconds; 100 gives CInt(1000 / 100) = 10 frames per second,
    ''' and 66 gives CInt(15.15) = 15, while 0 makes CInt overflow.
    ''' </summary>
    Private intFrameRate As Integer = CInt(1000 / Main.strCfgInterval) 'フレームレート
    Private intInterval As Integer = CInt(Main.strCfgInterval)
    Private blnRecording As Boolean                 '録画中ならTrue
    Private blnPause As Boolean                     '一時停止中ならTrue
    Private objStopwatch As New Stopwatch           '録画時間タイマー。
    ''' <summary>
    ''' Written only by the timer loop and reset to 0 by StartRecord, so the first frame of a take
    ''' falls due at once.
    ''' </summary>
    Private dblNextTime As Double                   '次にフレームを記録する時間(秒)。録画中に更新する。
    Private intTimeCounter As Integer               '経過時間(秒)

    'カーソル描画用
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure POINTAPI                      '構造体定義
        Public x As Integer                         'マウスカーソルのx座標取得値積算用変数
        Public y As Integer                         'マウスカーソルのy座標取得値積算用変数
    End Structure
    ''' <summary>
    ''' Win32 calls used only by GetCaptureBmp to draw the pointer of whichever window lies under
    ''' it; window handles and thread ids are passed as 32-bit Integer.
    ''' </summary>
    Private Declare Function GetCursorPos Lib "user32" (ByRef lpPoint As POINTAPI) As Integer
    Private Declare Function WindowFromPoint Lib "user32" (ByVal xPoint As Integer, ByVal yPoint As Integer) As Integer
    Private Declare Function AttachThreadInput Lib "user32" (ByVal idAttach As Integer, ByVal idAttachTo As Integer, ByVal fAttach As Boolean) As Boolean
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hwnd As Integer, ByRef lpdwProcessId As Integer) As Integer

#Region "frmCap Action Event"
    Private Sub frmCap_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            blnRecording = False
            blnPause = False

            '画面サイズ取得
            Dim alstFormDimension As ArrayList = GetFormSize(strConfigXml)

            '設定値があればセット
            If Not (IsNothing(alstFormDimension)) Then
                ' Item 0 is used as the width and item 1 as the height, the same order
                ' SetSizeConfig is given on close.
                Me.Width = alstFormDimension.Item(0)
                Me.Height = alstFormDimension.Item(1)
            End If

            'フォームの初期化
            Dim intWorkWidth As Integer = SystemInformation.WorkingArea.Width
            Dim intWorkHeight As Integer = SystemInformation.WorkingArea.Height
            ' Centres the form in the working area: a 800×600 form on a 1920×1040 working area
            ' lands at (560, 220).
            Me.Location = New Point(CInt((intWorkWidth - Me.Width) / 2), CInt((intWorkHeight - Me.Height) / 2))
            ' Pixels of this colour are shown see-through, so the windows behind them appear there
            ' on screen.
            Me.TransparencyKey = Color.Green
            Me.TopMost = True

            '窓録バージョン
            Me.Text = "窓録 ～Desktop Cam～ " & _
            Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major & _
            "." & _
            Reflection.Assembly.GetExecutingAssembly.GetName.Version.Minor & _
            "." & _
            Reflection.Assembly.GetExecutingAssembly.GetName.Version.Build & _
            " β3バージョン"

            'メッセージ表示
            Me.tlblInfo.Text = pnlCapture.Width & "×" & pnlCapture.Height
            Me.TopMost = True

        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Sub
#End Region

#Region "録画関係"
    'フレーム記録のタイミングを計る
    Private Sub TimerBackgroundWorker_DoWork(ByVal sender As Object, _
        ByVal e As System.ComponentModel.DoWorkEventArgs) Handles TimerBackgroundWorker.DoWork
        Try
            Do While Not Me.TimerBackgroundWorker.CancellationPending
                System.Threading.Thread.Sleep(1)
                ' Elapsed seconds from raw ticks; while paused the stopwatch is stopped, so this
                ' value freezes and no further frame falls due.
                Dim dblNow As Double = objStopwatch.ElapsedTicks / Stopwatch.Frequency
                If dblNow >= dblNextTime Then
                    '次にフレームを記録する時間を更新
                    dblNextTime = dblNow + intInterval / 1000
                    ' ReportProgress runs the ProgressChanged handler on the UI thread, so the
                    ' frame work happens there and not in this loop.
                    Me.TimerBackgroundWorker.ReportProgress(0)
                End If
            Loop
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Sub

    'フレームを記録するバックグラウンドワーカーを起動する
    Private Sub TimerBackgroundWorker_ProgressChanged(ByVal sender As Object, _
        ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles TimerBackgroundWorker.ProgressChanged
        Dim bw As System.ComponentModel.BackgroundWorker = _
            CType(sender, System.ComponentModel.BackgroundWorker)

        ' When the stopwatch is not running, as after Stop or Pause, a report that still arrives
        ' asks the timer worker to cancel instead of recording.
        If objStopwatch.IsRunning Then
            ' Each due frame gets a fresh worker; its DoWork only reports back, so Recording ends
            ' up on the UI thread and can update tlblInfo and press buttons directly.
            Dim bwRecord As System.ComponentModel.BackgroundWorker = NewBackgroundWorker()
            bwRecord.RunWorkerAsync()
        Else
            bw.CancelAsync()
        End If
    End Sub

    'タイマー処理が終わったときの処理
    Private Sub TimerBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, _
        ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles TimerBackgroundWorker.RunWorkerCompleted
        ' Runs once the timer loop has ended. When Recording stopped the take because the AVI
        ' passed 1990 MB, this presses Record, which opens a new timestamped file, so a long
        ' session is split into files of about 2 GB; a normal stop leaves a smaller file and
        ' nothing happens.
        If GetFileSize(strFilePath) > 1990 Then
            Me.tbtnRecord.PerformClick()
        End If
    End Sub

    'バックグラウンドワーカーを生成する
    Public Function NewBackgroundWorker() As System.ComponentModel.BackgroundWorker
        Dim bw As New System.ComponentModel.BackgroundWorker()

        'プログレスバーの値が変更できるようにする
        bw.WorkerReportsProgress = True
        'キャンセルできるようにする
        bw.WorkerSupportsCancellation = True

        'イベントハンドラの追加
        AddHandler bw.DoWork, _
            New System.ComponentModel.DoWorkEventHandler( _
            AddressOf BackgroundWorker_DoWork)
        AddHandler bw.ProgressChanged, _
            New System.ComponentModel.ProgressChangedEventHandler( _
            AddressOf BackgroundWorker_ProgressChanged)
        AddHandler bw.RunWorkerCompleted, _
            New System.ComponentModel.RunWorkerCompletedEventHandler( _
            AddressOf BackgroundWorker_RunWorkerCompleted)

        Return bw
    End Function

    'バックグラウンドで実行される
    Private Sub BackgroundWorker_DoWork(ByVal sender As Object, _
        ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim bw As System.ComponentModel.BackgroundWorker = _
            CType(sender, System.ComponentModel.BackgroundWorker)

        ' Reporting at once hands control back to the thread that called RunWorkerAsync, which is
        ' the UI thread inside TimerBackgroundWorker_ProgressChanged.
        bw.ReportProgress(0)
    End Sub

    'ReportProgressでプログレスバーの値が変わったときに実行される
    Private Sub BackgroundWorker_ProgressChanged(ByVal sender As Object, _
        ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        'バックグラウンドタスク実行
        ' A frame still queued when ■ or || was pressed is dropped.
        If blnRecording Then Call Recording()
    End Sub

    'バックグラウンド処理が終わったときの処理
    Private Sub BackgroundWorker_RunWorkerCompleted(ByVal sender As Object, _
        ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
    End Sub

    '録画中の処理
    Private Function Recording() As Boolean
        Try
            Dim blnRet As Boolean = True

            Dim objDrawBmp As Bitmap = Nothing

            Try
                'Bitmap取得
                objDrawBmp = GetCaptureBmp()

                'コマを記録
                Dim intTimeCount As Integer = CInt(objStopwatch.ElapsedMilliseconds / 1000)
                ' For example 3725 s gives 01, 02 and 05, shown as 01:02:05.
                Dim strHours As String = Format(intTimeCount \ 3600, "00")
                Dim strMinutes As String = Format((intTimeCount \ 60) Mod 60, "00")
                Dim strSeconds As String = Format(intTimeCount Mod 60, "00")
                ' Estimated WAV size in MB at 0.01 MB per second; 3725 s adds CInt(37.25) = 37 to
                ' the shown size.
                Dim intWavSize As Integer = CInt(intTimeCount * 0.01)

                Me.tlblInfo.Text = pnlCapture.Width & "×" & pnlCapture.Height & _
                "  " & CStr(GetFileSize(strFilePath) + intWavSize) & "MB  " & _
                strHours & ":" & strMinutes & ":" & strSeconds

                ' GetFileSize returns rounded whole megabytes, so the AVI must reach 1991 MB; this
                ' frame is then not written, and the stop handler ends the timer loop so its
                ' completion handler can open the next file.
                If GetFileSize(strFilePath) > 1990 Then
                    'ファイルサイズが大きくなりすぎているときは録画終了
                    Me.tbtnStop.PerformClick()
                Else
                    'Aviファイルへ書込み
                    Call objAVI.WriteFrame(objDrawBmp)
                End If

                '画像ファイルとして出力
                If strCfgSavBmp = 1 Then
                    ' intRecCounter is reset to 0 by StartRecord, so images are numbered 1.jpg,
                    ' 2.jpg and so on within each take.
                    intRecCounter += 1
                    ' A folder beside the AVI named after it without extension, so X.avi gets
                    ' folder X; CreateDirectory does nothing when it already exists.
                    Dim strDirName As String = IO.Path.GetDirectoryName(Me.strFilePath) & _
                        IO.Path.DirectorySeparatorChar & _
                        IO.Path.GetFileNameWithoutExtension(Me.strFilePath)
                    IO.Directory.CreateDirectory(strDirName)
                    ' Rotating 180° and then flipping horizontally mirrors the image top to bottom
                    ' before it is saved.
                    Call objDrawBmp.RotateFlip(RotateFlipType.Rotate180FlipX)
                    Call objDrawBmp.Save( _
                        strDirName & _
                        IO.Path.DirectorySeparatorChar & _
                        intRecCounter & _
                        ".jpg", _
                        System.Drawing.Imaging.ImageFormat.Jpeg)
                End If
            Catch ex As Exception
                ' A failed frame is reported and skipped; the timer loop keeps running and the
                ' next tick tries again.
                blnRet = False
                CatchError(ex.ToString)
            Finally
                objDrawBmp.Dispose()
            End Try

            Return blnRet

        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Function


    'キャプチャしたBitmapを取得する
    Private Function GetCaptureBmp() As System.Drawing.Bitmap
        Dim objDrawBmp As Bitmap = Nothing

        Try
            'キャプチャ
            Dim objPntRect As Rectangle = Me.RectangleToScreen(pnlCapture.Bounds)
            ' 32bppRgb: libgdiplus does not flip an ARGB bitmap that has been drawn on (WriteFrame's RotateFlip).
            Dim objCaptureBmp As New Bitmap(objPntRect.Width, objPntRect.Height, Imaging.PixelFormat.Format32bppRgb)
            Dim objCaptureGra As Graphics = Graphics.FromImage(objCaptureBmp)
            ' Copies the screen pixels under the panel into the bitmap from its top-left corner,
            ' at the panel's exact size.
            objCaptureGra.CopyFromScreen( _
            objPntRect.X, objPntRect.Y, _
            0, 0, _
            objCaptureBmp.Size)

            'カーソル描画
            If strCfgCursor = 1 Then

                'マウスカーソル座標取得用構造体宣言
                Dim objCursorPoint As New POINTAPI

                'マウスカーソル座標を取得
                GetCursorPos(objCursorPoint)

                'マウスカーソル座標から座標にあるウィンドウIDを取得
                Dim intWindID As Integer = WindowFromPoint(objCursorPoint.x, objCursorPoint.y)

                '指定ウィンドウがあるスレッドにマウスカーソルを描画するプロセスをアタッチ
                AttachThreadInput(GetWindowThreadProcessId(intWindID, 0), GetWindowThreadProcessId(Me.Handle, 0), True)

                'スクリーン座標からクライアント座標を取得する
                Dim objPoint As Point = Me.pnlCapture.PointToClient(Cursor.Position)

                'ポインタの現在位置を取得してグラフィックにポインタを描画
                Dim objPointImage As Rectangle
                ' Position in panel coordinates, so the pointer lands on the matching pixel of the
                ' capture; a pointer outside the panel falls off the bitmap.
                objPointImage.X = objPoint.X
                objPointImage.Y = objPoint.Y
                Cursor.Current.Draw(objCaptureGra, objPointImage)
                ' Detaches again so the two threads do not keep sharing input after this frame.
                AttachThreadInput(GetWindowThreadProcessId(intWindID, 0), GetWindowThreadProcessId(Me.Handle, 0), False)
            End If

            'キャプチャをイメージから破棄
            objCaptureGra.Dispose()

            'Bitmapオブジェクトに記録
            objDrawBmp = objCaptureBmp

        Catch ex As Exception
            CatchError(ex.ToString)
            MsgBox("エラーが発生しました。" & vbCrLf & _
                "アプリケーションを終了します。", MsgBoxStyle.Exclamation, "窓録 ～Desktop Cam～")
            ' After a failure the caller gets Nothing back.
            Application.Exit()
        End Try

        Return objDrawBmp
    End Function

    'ファイルサイズ取得関数
    Private Function GetFileSize(ByVal strFile As String) As Integer
        Try
            Dim fi As New IO.FileInfo(strFile)
            ' Whole megabytes through CInt, which rounds: 2,087,000,000 bytes is 1990.3 MB and
            ' returns 1990. A missing file or other error is reported and the function returns 0.
            Return CInt(fi.Length / 1024 / 1024)
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try

    End Function

#End Region

#Region "フォーム"
    '幅調整
    Private Sub frmCap_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' The panel size in pixels is also the size of every captured frame.
        Me.tlblInfo.Text = pnlCapture.Width & "×" & pnlCapture.Height
    End Sub

    Private Sub frmCap_Move(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Move
    End Sub

    Private Sub frmCap_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Try
            '録画中の場合には停止
            If blnPause Or blnRecording Then
                Me.tbtnStop.PerformClick()
            End If

            'フォームのサイズを記録する。
            Call SetSizeConfig(strConfigXml, Me.Width, Me.Height)

        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Sub


#End Region

#Region "録画開始、一時停止、停止"
    Private Sub StartRecord(ByVal blnCompressOption As Boolean)
        Try
            If blnRecording = False Then
                ' Pinning maximum and minimum size to the current size keeps the capture area, and
                ' so the frame size, fixed for the whole take.
                Me.MaximumSize = New Size(Me.Width, Me.Height)
                Me.MinimumSize = New Size(Me.Width, Me.Height)
                Me.MaximizeBox = False
                Me.MinimizeBox = False
                Dim strSaveFolder As String = strCfgSaveFolder

                'ファイル名、パス、拡張子決定
                If strSaveFolder = "" Then
                    ' The name is the current time as a 14-digit yyyyMMddHHmmss stamp, so two
                    ' takes started in the same second get the same path.
                    strFilePath = Application.StartupPath & IO.Path.DirectorySeparatorChar & Now.ToString("yyyyMMddHHmmss") & ".avi"
                Else
                    strFilePath = strSaveFolder & IO.Path.DirectorySeparatorChar & Now.ToString("yyyyMMddHHmmss") & ".avi"
                End If

                'Aviファイルを開く。
                Call objAVI.AVIOpenWrite(Me.strFilePath, Me.Handle.ToInt32)

                'Aviのフレームレートを決定したうえで、圧縮コーデックを選択する。
                Dim objDrawBmp As Bitmap = Nothing
                Try
                    'Bitmap取得
                    objDrawBmp = GetCaptureBmp()

                    'Aviファイルへ書込み
                    If objAVI.PreWriteFrame(objDrawBmp, Me.intFrameRate, blnCompressOption) Then
                        'コマの読みこみ設定
                        intRecCounter = 0
                        dblNextTime = 0
                        Me.objStopwatch.Reset()
                        Me.objStopwatch.Start()
                    Else
                        ' blnRecording is still False here, so the stop handler only restores the
                        ' window settings and skips closing the files; the Avi file is closed here.
                        Me.tbtnStop.PerformClick()
                        Call objAVI.AVIClose()
                        Try
                            IO.File.Delete(Me.strFilePath)
                        Catch ex As Exception
                        End Try
                        Exit Sub
                    End If
                Catch ex As Exception
                    CatchError(ex.ToString)
                    ' On an exception the AVI is closed but, unlike the False branch above, not
                    ' deleted.
                    Me.tbtnStop.PerformClick()
                    Call objAVI.AVIClose()
                    Exit Sub
                Finally
                    objDrawBmp.Dispose()
                End Try

                'wavファイル録画開始
                Call objWAV.RecordStart()
                Call Me.TimerBackgroundWorker.RunWorkerAsync()

                ' Set after the timer worker starts; its reports reach Recording only after this
                ' handler returns, since both run on the UI thread, so the flag is already True by
                ' then.
                blnRecording = True
            End If
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' During an active take this only re-checks the button, because StartRecord does nothing while
    ''' blnRecording is True.
    ''' </summary>
    Private Sub tbtnRecord_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbtnRecord.Click
        Me.tbtnRecord.Checked = True
        Call StartRecord(False)
    End Sub

    Private Sub tbtnPause_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbtnPause.Click
        Try
            If blnRecording = True Then
                '一時停止
                blnPause = True
                ' Stopping the stopwatch halts both the frame schedule and the time shown, and
                ' clearing blnRecording makes Recording skip any frame still queued.
                Me.objStopwatch.Stop()
                blnRecording = False
                Call objWAV.RecordPause()
                Me.tbtnPause.Checked = True
            ElseIf blnPause = True Then
                '再開
                blnPause = False
                ' Start continues from the elapsed time held at pause, so the take's timeline has
                ' no gap.
                Me.objStopwatch.Start()
                blnRecording = True
                Call objWAV.RecordResume()
                Me.tbtnPause.Checked = False
            End If
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Sub

    Private Sub tbtnStop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbtnStop.Click
        Try
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
            Me.tbtnRecord.Checked = False
            Me.tbtnPause.Checked = False

            'ウィンドウサイズを元に戻す。
            Me.MaximumSize = New Size(Screen.PrimaryScreen.Bounds.Width, _
                                      Screen.PrimaryScreen.Bounds.Height)
            Me.MinimumSize = New Size(0, 0)
            Me.MaximizeBox = True
            Me.MinimizeBox = True

            ' Only an active or paused take has files to close; otherwise the stop button only
            ' restores the window limits above.
            If blnPause Or blnRecording Then
                'Aviファイルを閉じる
                Call objStopwatch.Stop()
                Me.TimerBackgroundWorker.CancelAsync()
                Call objAVI.AVIClose()
                blnRecording = False
                blnPause = False

                'wavファイル録画停止
                Call objWAV.RecordStop("DesktopCam.tmp")

                '音声 or 結合
                If Main.strCfgSound = 1 Then
                    ' A separate Avi instance combines the closed video file with the temporary
                    ' WAV recording.
                    Dim objAviWrite As New Avi
                    '一時保存しておいた音声をAviファイルにする
                    Call objAviWrite.UniteFiles(Me.strFilePath, "DesktopCam.tmp")
                End If
            End If

        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Sub
#End Region

End Class
