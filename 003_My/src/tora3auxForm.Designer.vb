<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class tora3auxForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' 必要なデザイナ変数です。
    ''' </summary>
    Private components As System.ComponentModel.IContainer = Nothing

    ''' <summary>
    ''' 使用されているリソースをすべてクリーンアップします。
    ''' </summary>
    ''' <param name="disposing">マネージ リソースを破棄する場合は True。破棄しない場合は False。</param>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso (components IsNot Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region "Windows フォーム デザイナで生成されたコード "

    ''' <summary>
    ''' デザイナ サポートに必要なメソッドです。
    ''' このメソッドの内容をコード エディタで変更しないでください。
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        ' 
        'CheckerForm
        ' 
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 266)
        Me.Name = "CheckerForm"
        Me.Text = "Form1"
        Me.ResumeLayout(False)
    End Sub
#End Region

End Class
