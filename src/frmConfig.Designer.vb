<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfig
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfig))
        Me.chkCompress = New System.Windows.Forms.CheckBox
        Me.chkSoundRecord = New System.Windows.Forms.CheckBox
        Me.trbFrameRate = New System.Windows.Forms.TrackBar
        Me.btnSaveFolder = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.chkSaveBmp = New System.Windows.Forms.CheckBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.chkCursor = New System.Windows.Forms.CheckBox
        Me.txtFrameRate = New System.Windows.Forms.TextBox
        Me.btnSaveConfig = New System.Windows.Forms.Button
        Me.txtSaveFolder = New System.Windows.Forms.TextBox
        CType(Me.trbFrameRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkCompress
        '
        Me.chkCompress.AutoSize = True
        Me.chkCompress.Checked = True
        Me.chkCompress.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCompress.Location = New System.Drawing.Point(19, 24)
        Me.chkCompress.Name = "chkCompress"
        Me.chkCompress.Size = New System.Drawing.Size(67, 16)
        Me.chkCompress.TabIndex = 1
        Me.chkCompress.Text = "圧縮する"
        Me.chkCompress.UseVisualStyleBackColor = True
        '
        'chkSoundRecord
        '
        Me.chkSoundRecord.AutoSize = True
        Me.chkSoundRecord.Checked = True
        Me.chkSoundRecord.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSoundRecord.Location = New System.Drawing.Point(19, 57)
        Me.chkSoundRecord.Name = "chkSoundRecord"
        Me.chkSoundRecord.Size = New System.Drawing.Size(67, 16)
        Me.chkSoundRecord.TabIndex = 2
        Me.chkSoundRecord.Text = "録音する"
        Me.chkSoundRecord.UseVisualStyleBackColor = True
        '
        'trbFrameRate
        '
        Me.trbFrameRate.Location = New System.Drawing.Point(167, 77)
        Me.trbFrameRate.Minimum = 1
        Me.trbFrameRate.Name = "trbFrameRate"
        Me.trbFrameRate.Size = New System.Drawing.Size(155, 45)
        Me.trbFrameRate.TabIndex = 3
        Me.trbFrameRate.TickStyle = System.Windows.Forms.TickStyle.TopLeft
        Me.trbFrameRate.Value = 5
        '
        'btnSaveFolder
        '
        Me.btnSaveFolder.Location = New System.Drawing.Point(19, 163)
        Me.btnSaveFolder.Name = "btnSaveFolder"
        Me.btnSaveFolder.Size = New System.Drawing.Size(75, 23)
        Me.btnSaveFolder.TabIndex = 4
        Me.btnSaveFolder.Text = "参照"
        Me.btnSaveFolder.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(17, 123)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 12)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "保存場所"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(17, 92)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(113, 12)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "1秒あたりの録画コマ数"
        '
        'chkSaveBmp
        '
        Me.chkSaveBmp.AutoSize = True
        Me.chkSaveBmp.Location = New System.Drawing.Point(19, 241)
        Me.chkSaveBmp.Name = "chkSaveBmp"
        Me.chkSaveBmp.Size = New System.Drawing.Size(100, 16)
        Me.chkSaveBmp.TabIndex = 6
        Me.chkSaveBmp.Text = "画像を保存する"
        Me.chkSaveBmp.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkCursor)
        Me.GroupBox1.Controls.Add(Me.txtFrameRate)
        Me.GroupBox1.Controls.Add(Me.btnSaveConfig)
        Me.GroupBox1.Controls.Add(Me.txtSaveFolder)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.chkSaveBmp)
        Me.GroupBox1.Controls.Add(Me.chkCompress)
        Me.GroupBox1.Controls.Add(Me.chkSoundRecord)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.trbFrameRate)
        Me.GroupBox1.Controls.Add(Me.btnSaveFolder)
        Me.GroupBox1.Location = New System.Drawing.Point(14, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(339, 311)
        Me.GroupBox1.TabIndex = 11
        Me.GroupBox1.TabStop = False
        '
        'chkCursor
        '
        Me.chkCursor.AutoSize = True
        Me.chkCursor.Checked = True
        Me.chkCursor.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCursor.Location = New System.Drawing.Point(19, 210)
        Me.chkCursor.Name = "chkCursor"
        Me.chkCursor.Size = New System.Drawing.Size(141, 16)
        Me.chkCursor.TabIndex = 5
        Me.chkCursor.Text = "マウスカーソルを表示する"
        Me.chkCursor.UseVisualStyleBackColor = True
        '
        'txtFrameRate
        '
        Me.txtFrameRate.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtFrameRate.Location = New System.Drawing.Point(136, 88)
        Me.txtFrameRate.Name = "txtFrameRate"
        Me.txtFrameRate.ReadOnly = True
        Me.txtFrameRate.Size = New System.Drawing.Size(25, 20)
        Me.txtFrameRate.TabIndex = 13
        Me.txtFrameRate.TabStop = False
        Me.txtFrameRate.Text = "5"
        Me.txtFrameRate.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnSaveConfig
        '
        Me.btnSaveConfig.Location = New System.Drawing.Point(222, 271)
        Me.btnSaveConfig.Name = "btnSaveConfig"
        Me.btnSaveConfig.Size = New System.Drawing.Size(100, 23)
        Me.btnSaveConfig.TabIndex = 7
        Me.btnSaveConfig.Text = "設定を保存する"
        Me.btnSaveConfig.UseVisualStyleBackColor = True
        '
        'txtSaveFolder
        '
        Me.txtSaveFolder.Location = New System.Drawing.Point(19, 139)
        Me.txtSaveFolder.Name = "txtSaveFolder"
        Me.txtSaveFolder.ReadOnly = True
        Me.txtSaveFolder.Size = New System.Drawing.Size(303, 19)
        Me.txtSaveFolder.TabIndex = 11
        Me.txtSaveFolder.TabStop = False
        '
        'frmConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(365, 335)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfig"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "窓録 ～Desktop Cam～ オプション"
        Me.TopMost = True
        CType(Me.trbFrameRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkCompress As System.Windows.Forms.CheckBox
    Friend WithEvents chkSoundRecord As System.Windows.Forms.CheckBox
    Friend WithEvents trbFrameRate As System.Windows.Forms.TrackBar
    Friend WithEvents btnSaveFolder As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkSaveBmp As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtSaveFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnSaveConfig As System.Windows.Forms.Button
    Friend WithEvents txtFrameRate As System.Windows.Forms.TextBox
    Friend WithEvents chkCursor As System.Windows.Forms.CheckBox
End Class
