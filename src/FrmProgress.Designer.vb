<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmProgress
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblNo = New System.Windows.Forms.Label()
        Me.lblFname = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblNo
        '
        Me.lblNo.Location = New System.Drawing.Point(12, 15)
        Me.lblNo.Name = "lblNo"
        Me.lblNo.Size = New System.Drawing.Size(296, 20)
        '
        'lblFname
        '
        Me.lblFname.Location = New System.Drawing.Point(12, 40)
        Me.lblFname.Name = "lblFname"
        Me.lblFname.Size = New System.Drawing.Size(296, 20)
        '
        'FrmProgress
        '
        Me.ClientSize = New System.Drawing.Size(320, 75)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblNo)
        Me.Controls.Add(Me.lblFname)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "FrmProgress"
        Me.ShowInTaskbar = False
        Me.Text = "転送中"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblNo As System.Windows.Forms.Label
    Friend WithEvents lblFname As System.Windows.Forms.Label
End Class
