<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dlForm
    Inherits System.Windows.Forms.Form

    'Form は、コンポーネントの一覧を格納するために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pbUpdate = New System.Windows.Forms.ProgressBar()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.bwUpdate = New System.ComponentModel.BackgroundWorker()
        Me.SuspendLayout()
        '
        'pbUpdate
        '
        Me.pbUpdate.Location = New System.Drawing.Point(14, 34)
        Me.pbUpdate.Name = "pbUpdate"
        Me.pbUpdate.Size = New System.Drawing.Size(266, 23)
        Me.pbUpdate.TabIndex = 0
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(12, 9)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(190, 12)
        Me.lblStatus.TabIndex = 1
        Me.lblStatus.Text = "最新のファイルがないか確認しています..."
        '
        'bwUpdate
        '
        Me.bwUpdate.WorkerReportsProgress = True
        Me.bwUpdate.WorkerSupportsCancellation = True
        '
        'dlForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 72)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.pbUpdate)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "dlForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "プログラムの自動更新"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pbUpdate As System.Windows.Forms.ProgressBar
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents bwUpdate As System.ComponentModel.BackgroundWorker

End Class
