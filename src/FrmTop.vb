Public Class FrmTop
    ''' <summary>
    ''' 設定値（キーは section.name.type、read_ini_file と write_ini_file が使う形）
    ''' </summary>
    Public global_keys As Hashtable = New Hashtable
    Public frmProgress As FrmProgress = New FrmProgress

    Private Sub FrmTop_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = ApplicationNameJA + " Ver." + ApplicationVersion
        frmProgress.Owner = Me
        global_keys("image.upload_size.int") = DF_UPLOAD_SIZE
    End Sub

    ''--------------------------------------------------------------------------------
    '' 機能      : メッセージを1行追加して表示する
    Public Sub disp_message(ByVal msg As String)
        txtMessage.AppendText(msg + vbCrLf)
        txtMessage.Refresh()
    End Sub
End Class
