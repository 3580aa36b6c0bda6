Public Class FrmTop
    ''' <summary>
    ''' 設定値（キーは section.name.type、read_ini_file と write_ini_file が使う形）
    ''' </summary>
    Public global_keys As Hashtable = New Hashtable
    Public frmProgress As FrmProgress = New FrmProgress

    Private ReadOnly setting_keys As String() = {"account.blog_id.int", "account.id.str", "account.password.str", _
                                                 "account.blog_name.str", "image.rewrite.bool", "image.upload_size.int"}

    Private Function ini_path() As String
        Return IO.Path.Combine(ApplicationPath, ApplicationName + ".ini")
    End Function

    Private Sub FrmTop_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = ApplicationNameJA + " Ver." + ApplicationVersion
        frmProgress.Owner = Me

        '設定の読み込み（ファイルにない値は既定値のまま）
        global_keys("image.upload_size.int") = DF_UPLOAD_SIZE
        read_ini_file(ini_path(), setting_keys, global_keys)
        numBlogId.Value = CInt(global_keys("account.blog_id.int"))
        txtId.Text = CStr(global_keys("account.id.str"))
        txtPassword.Text = CStr(global_keys("account.password.str"))
        txtBlogName.Text = CStr(global_keys("account.blog_name.str"))
        chkRewrite.Checked = CBool(global_keys("image.rewrite.bool"))
        numUploadSize.Value = CInt(global_keys("image.upload_size.int"))
    End Sub

    Private Sub FrmTop_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        set_keys()
        write_ini_file(ini_path(), global_keys)
    End Sub

    ''--------------------------------------------------------------------------------
    '' 機能      : 設定欄の値を global_keys に入れる
    Private Sub set_keys()
        global_keys("account.blog_id.int") = CInt(numBlogId.Value)
        global_keys("account.id.str") = txtId.Text
        global_keys("account.password.str") = txtPassword.Text
        global_keys("account.blog_name.str") = txtBlogName.Text
        global_keys("image.rewrite.bool") = chkRewrite.Checked
        global_keys("image.upload_size.int") = CInt(numUploadSize.Value)
    End Sub

    ''--------------------------------------------------------------------------------
    '' 機能      : メッセージを1行追加して表示する
    Public Sub disp_message(ByVal msg As String)
        txtMessage.AppendText(msg + vbCrLf)
        txtMessage.Refresh()
    End Sub
End Class
