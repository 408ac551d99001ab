<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCap
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlCapture As System.Windows.Forms.Panel
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStrip2 As System.Windows.Forms.ToolStrip
    Friend WithEvents tlblInfo As System.Windows.Forms.ToolStripLabel
    Friend WithEvents tbtnStop As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbtnPause As System.Windows.Forms.ToolStripButton
    Friend WithEvents TimerBackgroundWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbtnRecord As System.Windows.Forms.ToolStripButton

    '注: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCap))
        Me.pnlCapture = New System.Windows.Forms.Panel()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.tlblInfo = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip()
        Me.tbtnStop = New System.Windows.Forms.ToolStripButton()
        Me.tbtnPause = New System.Windows.Forms.ToolStripButton()
        Me.tbtnRecord = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.TimerBackgroundWorker = New System.ComponentModel.BackgroundWorker()
        Me.ToolStrip1.SuspendLayout()
        Me.ToolStrip2.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlCapture
        '
        Me.pnlCapture.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnlCapture.BackColor = System.Drawing.Color.Green
        Me.pnlCapture.Location = New System.Drawing.Point(0, 0)
        Me.pnlCapture.Name = "pnlCapture"
        Me.pnlCapture.Size = New System.Drawing.Size(320, 239)
        Me.pnlCapture.TabIndex = 1
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ToolStrip1.AutoSize = False
        Me.ToolStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tlblInfo})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 239)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(231, 25)
        Me.ToolStrip1.TabIndex = 6
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'tlblInfo
        '
        Me.tlblInfo.Name = "tlblInfo"
        Me.tlblInfo.Size = New System.Drawing.Size(29, 22)
        Me.tlblInfo.Text = "info"
        '
        'ToolStrip2
        '
        Me.ToolStrip2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ToolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbtnStop, Me.tbtnPause, Me.tbtnRecord, Me.ToolStripButton1})
        Me.ToolStrip2.Location = New System.Drawing.Point(0, 239)
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.ToolStrip2.Size = New System.Drawing.Size(320, 25)
        Me.ToolStrip2.TabIndex = 7
        Me.ToolStrip2.Text = "ToolStrip2"
        '
        'tbtnStop
        '
        Me.tbtnStop.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tbtnStop.AutoToolTip = False
        Me.tbtnStop.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tbtnStop.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.tbtnStop.ForeColor = System.Drawing.Color.Black
        Me.tbtnStop.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbtnStop.Name = "tbtnStop"
        Me.tbtnStop.Size = New System.Drawing.Size(27, 22)
        Me.tbtnStop.Text = "■"
        '
        'tbtnPause
        '
        Me.tbtnPause.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tbtnPause.AutoToolTip = False
        Me.tbtnPause.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tbtnPause.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.tbtnPause.ForeColor = System.Drawing.Color.Black
        Me.tbtnPause.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbtnPause.Name = "tbtnPause"
        Me.tbtnPause.Size = New System.Drawing.Size(23, 22)
        Me.tbtnPause.Text = "||"
        '
        'tbtnRecord
        '
        Me.tbtnRecord.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tbtnRecord.AutoToolTip = False
        Me.tbtnRecord.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tbtnRecord.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.tbtnRecord.ForeColor = System.Drawing.Color.Red
        Me.tbtnRecord.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbtnRecord.Name = "tbtnRecord"
        Me.tbtnRecord.Size = New System.Drawing.Size(26, 22)
        Me.tbtnRecord.Text = "●"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButton1.Text = "ToolStripButton1"
        '
        'TimerBackgroundWorker
        '
        Me.TimerBackgroundWorker.WorkerReportsProgress = True
        Me.TimerBackgroundWorker.WorkerSupportsCancellation = True
        '
        'frmCap
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(320, 264)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.ToolStrip2)
        Me.Controls.Add(Me.pnlCapture)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmCap"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ToolStrip2.ResumeLayout(False)
        Me.ToolStrip2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Button1 As System.Windows.Forms.Button
End Class
