' Edits the capture settings kept in an XML file, moving values between the file's first data row
' and the form's controls. On load the form fills itself through LoadConfig, and if that fails it
' calls FormatConfig and loads again. Saving writes the controls back through SaveConfig,
' refreshes the shared strCfg* values with GetConfig and closes the form. Closing always hides
' this form and opens frmCap modally.
Imports System.IO '要import
Imports System.Data   'DataSetを利用するために必要
Imports System.Xml   'XMLテキストを出力するために必要
Imports System.Text   'エンコーディングを指定するために必要

Public Class frmConfig
  Private Sub frmConfig_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
     ' LoadConfig returns False both when the file is missing and when any value fails to convert,
     ' so both cases lead to FormatConfig; the result of the second load is not checked.
     If False = LoadConfig(strConfigXml) Then
        FormatConfig(strConfigXml)
        LoadConfig(strConfigXml)
     End If

  End Sub

  Private Sub frmConfig_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
     Try
        ' The form is hidden first so only frmCap is visible while its dialog is open; errors only
        ' reach the console.
        Me.Visible = False
        frmCap.ShowDialog()
     Catch ex As Exception
        Console.WriteLine(ex.ToString)
     End Try
  End Sub

#Region "設定を読み込む関数"
  Public Function LoadConfig(ByVal strXmlPath As String) As Boolean
     Dim IsSuccess As Boolean = True

     Try
        'Configファイルの存在チェック
        If File.Exists(strXmlPath) Then
           '全体数値を取得する。
           GetConfig(strConfigXml)

           ' Controls are filled from the strCfg* strings that GetConfig sets. A conversion error
           ' stops at that point, so controls already set keep their new values and the rest keep
           ' their old ones.
           If CDbl(strCfgfccHandler) = 1668707181 Then
              Me.chkCompress.Checked = True
           Else
              Me.chkCompress.Checked = False
           End If

           If CDbl(strCfgSound) = 1 Then
              Me.chkSoundRecord.Checked = True
           Else
              Me.chkSoundRecord.Checked = False
           End If

           ' Interval is in milliseconds, so the frame rate is 1000 / Interval: 40 gives 25. CInt
           ' rounds 1000 / 30 to 33 for the trackbar, while the text keeps the fraction. An
           ' Interval of 0 makes CInt overflow, and LoadConfig returns False.
           Me.txtFrameRate.Text = CStr(1000 / CDbl(strCfgInterval))
           Me.trbFrameRate.Value = CInt(1000 / CDbl(strCfgInterval))

           Me.txtSaveFolder.Text = strCfgSaveFolder

           If CDbl(strCfgSavBmp) = 1 Then
              Me.chkSaveBmp.Checked = True
           Else
              Me.chkSaveBmp.Checked = False
           End If

           If CDbl(strCfgCursor) = 1 Then
              Me.chkCursor.Checked = True
           Else
              Me.chkCursor.Checked = False
           End If

        Else
           IsSuccess = False
        End If

     Catch objError As Exception
        IsSuccess = False
        CatchError(objError.ToString)
     End Try

     Return IsSuccess

  End Function
#End Region

#Region "設定を保存する関数"
  Public Function SaveConfig(ByVal strXmlPath As String) As Boolean
     Dim IsSuccess As Boolean = True

     Try
        'Configファイルの存在チェック
        If File.Exists(strXmlPath) Then
           'パラーメータを取得
           Dim objDs As DataSet = GetDataSet(strXmlPath)
           'レコードセレクター
           Dim dr As DataRow

           'データに値を代入
           dr = objDs.Tables(0).Rows(0)
           'レコード名の取得及び値設定
           dr("fccType") = 0
           If chkCompress.Checked Then
              dr("fccHandler") = 1668707181
           Else
              dr("fccHandler") = 541215044 ' DIB
           End If
           dr("dwKeyFrameEvery") = 0
           dr("dwQuality") = 0
           dr("dwBytesPerSecond") = 0
           dr("dwFlags") = 8
           dr("lpFormat") = 0
           dr("cbFormat") = 0
           dr("lpParms") = 0
           dr("cbParms") = 0
           dr("dwInterleaveEvery") = 0
           dr("SaveFolder") = Me.txtSaveFolder.Text
           ' The rate text is turned back into milliseconds, so 25 stores 40. Text that is not a
           ' number throws here and the method returns False.
           dr("Interval") = 1000 / CDbl(Me.txtFrameRate.Text)
           If Me.chkSoundRecord.Checked Then
              dr("Sound") = 1
           Else
              dr("Sound") = 0
           End If
           If Me.chkSaveBmp.Checked Then
              dr("SaveBmp") = 1
           Else
              dr("SaveBmp") = 0
           End If
           If Me.chkCursor.Checked Then
              dr("Cursor") = 1
           Else
              dr("Cursor") = 0
           End If
           '値を設定
           objDs.AcceptChanges()

           'XMLファイルに書き込む
           Dim dw As New XmlTextWriter(strXmlPath, Encoding.UTF8)
           ' The writer has already opened the file, so the old content is replaced by the whole
           ' DataSet.
           dw.Formatting = Formatting.Indented
           ' Errors while writing are reported and make the return value False. The writer is
           ' always closed so the file is released.
           Try
              dw.WriteStartDocument()
              objDs.WriteXml(dw)
              dw.WriteEndDocument()
           Catch ex As Exception
              IsSuccess = False
              CatchError(ex.ToString)
           Finally
              dw.Close()
           End Try
        Else
           ' A missing file is recreated without the form's values, and IsSuccess stays True.
           FormatConfig(strConfigXml)
        End If

     Catch objError As Exception
        IsSuccess = False
        CatchError(objError.ToString)
     End Try

     Return IsSuccess

  End Function
#End Region

  Private Sub trbFrameRate_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles trbFrameRate.Scroll
     ' The trackbar gives whole frames per second; SaveConfig reads this text, not the trackbar.
     Me.txtFrameRate.Text = CStr(Me.trbFrameRate.Value)

  End Sub

  Private Sub btnSaveFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveFolder.Click
     Dim objFolderDlg As New FolderBrowserDialog

     With objFolderDlg
        .Description = "保存先フォルダを指定してください。"
        .SelectedPath = Application.StartupPath
        .ShowNewFolderButton = True

        ' If the dialog is cancelled, the current folder text is kept.
        If (.ShowDialog() = DialogResult.OK) Then
           Me.txtSaveFolder.Text = .SelectedPath
        End If

     End With
     objFolderDlg.Dispose()

  End Sub

  Private Sub btnSaveConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveConfig.Click
     If SaveConfig(strConfigXml) Then
        ' After a successful save, GetConfig refreshes the shared values, and closing the form
        ' starts the Closed handler. After a failure the form stays open.
        GetConfig(strConfigXml)
        Me.Close()
     Else
        FormatConfig(strConfigXml)
     End If

  End Sub

End Class
