Imports System.Net
Imports System.Web

''' <summary>
''' Main window that keeps the account and image settings, copies them into its one ClassReadLog
''' before each blog job, and adds each result line to txtMessage through disp_message.
''' </summary>
Public Class FrmTop
    ''' <summary>
    ''' 設定値（キーは section.name.type、read_ini_file と write_ini_file が使う形）
    ''' </summary>
    Public global_keys As Hashtable = New Hashtable
    ''' <summary>
    ''' Created with the form and reused by every upload; Load makes this form its owner, and upload
    ''' shows it only while main_upload runs.
    ''' </summary>
    Public frmProgress As FrmProgress = New FrmProgress
    ''' <summary>
    ''' One instance serves every job, and set_account overwrites its account fields before each
    ''' one.
    ''' </summary>
    Private read_log As ClassReadLog = New ClassReadLog With {._p_frm = Me}

    Private ReadOnly setting_keys As String() = {"account.blog_id.int", "account.id.str", "account.password.str", _
                                                 "account.blog_name.str", "image.rewrite.bool", "image.upload_size.int"}

    ''' <summary>
    ''' The ini file sits in ApplicationPath under the application's name, so changing
    ''' ApplicationPath (as IniTests does) moves where settings are read and saved.
    ''' </summary>
    Private Function ini_path() As String
        Return IO.Path.Combine(ApplicationPath, ApplicationName + ".ini")
    End Function

    Private Sub FrmTop_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = ApplicationNameJA + " Ver." + ApplicationVersion
        frmProgress.Owner = Me

        '設定の読み込み（ファイルにない値は既定値のまま）
        global_keys("image.upload_size.int") = DF_UPLOAD_SIZE
        ' The upload size is preset just above, so a file without that key still gives
        ' DF_UPLOAD_SIZE; the other five keys have no preset.
        read_ini_file(ini_path(), setting_keys, global_keys)
        ' Keys missing from both the file and the hashtable come back as Nothing, which CInt and
        ' CBool turn into 0 and False.
        numBlogId.Value = CInt(global_keys("account.blog_id.int"))
        txtId.Text = CStr(global_keys("account.id.str"))
        txtPassword.Text = CStr(global_keys("account.password.str"))
        txtBlogName.Text = CStr(global_keys("account.blog_name.str"))
        chkRewrite.Checked = CBool(global_keys("image.rewrite.bool"))
        numUploadSize.Value = CInt(global_keys("image.upload_size.int"))
    End Sub

    Private Sub FrmTop_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' set_keys runs first, so write_ini_file saves the values now in the fields rather than
        ' those loaded at start.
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
    '' 機能      : 設定欄の値を ClassReadLog に渡して入力チェックする
    '' 返り値    : true=実行できる（エラーは表示して false）
    Private Function set_account() As Boolean
        set_keys()
        ' The upload size is not copied here; read_log gets only the four account fields and the
        ' rewrite flag.
        read_log.blog_id = CInt(numBlogId.Value)
        read_log.id = txtId.Text
        read_log.password = txtPassword.Text
        read_log.blog_name = txtBlogName.Text
        read_log.flag_rewrite = chkRewrite.Checked
        ' An empty string means every field is set; otherwise TrimEnd drops any trailing newline
        ' so that disp_message's own vbCrLf ends the last line, which gives four lines when all
        ' four account fields are empty.
        Dim msg As String = read_log.accountcheck()
        If msg <> "" Then
            disp_message(msg.TrimEnd())
            Return False
        End If
        Return True
    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : アクセス解析（アクセス数と足跡）
    Friend Sub access_analysis()
        If set_account() = False Then Return
        ' A new CookieContainer on each run holds the login session for this job only; logout runs
        ' whether or not the blog is selected, but not after a failed login.
        Dim cc As CookieContainer = New CookieContainer()
        If read_log.Login(read_log.id, read_log.password, cc) = False Then
            disp_message("ログインできませんでした")
            Return
        End If
        If read_log.SelectBlog(read_log.blog_name, cc) Then
            lblPV.Text = "アクセス数：" + read_log.GetPV(cc)
            ' Cleared first, so only this run's footprints remain in the box.
            txtAshiato.Clear()
            read_log.disp_ashiato(cc, txtAshiato)
        Else
            disp_message("ブログを選択できませんでした")
        End If
        read_log.logout(cc)
    End Sub

    ''--------------------------------------------------------------------------------
    '' 機能      : 一覧のファイルをアップロードして、ブログにあるか確かめる
    Friend Sub upload()
        If set_account() = False Then Return
        Dim files(lstFiles.Items.Count - 1) As String
        lstFiles.Items.CopyTo(files, 0)
        ' cc starts as Nothing; if it is still Nothing after main_upload, the early return below
        ' skips both the existence checks and logout.
        Dim cc As CookieContainer = Nothing
        frmProgress.Show()
        Dim msg As String = read_log.main_upload(files, cc)
        frmProgress.Hide()
        If msg <> "" Then
            disp_message(msg)
        End If
        If cc Is Nothing Then Return
        ' Each listed path is checked on the blog, and a found file is reported with the URL
        ' get_blog_image_url builds from the URL-encoded name: img00.jpg on tblog gives DF_URL_USR
        ' + "tblog/img00.jpg".
        For Each f As String In files
            Dim fname As String = IO.Path.GetFileName(f)
            If read_log.check_image(f, cc) Then
                disp_message(ClassReadLog.get_blog_image_url(HttpUtility.UrlEncode(fname), read_log.blog_name))
            Else
                disp_message(fname + "はブログにありません")
            End If
        Next
        read_log.logout(cc)
    End Sub

    ''--------------------------------------------------------------------------------
    '' 機能      : ブログの画像一覧を表示する
    Friend Sub image_list()
        If set_account() = False Then Return
        Dim infos As List(Of ImageInfo) = New List(Of ImageInfo)
        ' An error is shown, but the view is still rebuilt from whatever infos holds, so after a
        ' failure it can be empty or partial.
        Dim msg As String = read_log.get_blog_image_info(infos)
        If msg <> "" Then
            disp_message(msg)
        End If
        lvImages.Items.Clear()
        For Each info As ImageInfo In infos
            ' The column order matters: delete_images reads the name from Text (column 0), and
            ' copy_url reads the URL from SubItems(3).
            lvImages.Items.Add(New ListViewItem(New String() {info.fname, CStr(info.fsize), _
                                                              info.fdate.ToString("yyyy/MM/dd HH:mm"), info.url}))
        Next
    End Sub

    ''--------------------------------------------------------------------------------
    '' 機能      : 選択した画像をブログから削除して、一覧を読み直す
    Friend Sub delete_images()
        ' OrElse checks the selection first, so with nothing selected set_account is never called
        ' and shows no account errors.
        If lvImages.SelectedItems.Count = 0 OrElse set_account() = False Then Return
        Dim names(lvImages.SelectedItems.Count - 1) As String
        For i As Integer = 0 To names.GetUpperBound(0)
            names(i) = lvImages.SelectedItems(i).Text
        Next
        read_log.delete_blog_image(names)
        image_list()
    End Sub

    ''--------------------------------------------------------------------------------
    '' 機能      : 選択した画像のURLをクリップボードにコピーする
    Friend Sub copy_url()
        If lvImages.SelectedItems.Count = 0 Then Return
        Dim message As String = ""
        ' Only the URL column of the first selected row is copied, as text; when send_clipboard
        ' returns False, message is displayed.
        If send_clipboard(New DataObject(DataFormats.Text, lvImages.SelectedItems(0).SubItems(3).Text), message, True) = False Then
            disp_message(message)
        End If
    End Sub

    Private Sub btnAccess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAccess.Click
        access_analysis()
    End Sub

    Private Sub btnAddFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddFiles.Click
        If OpenFileDialog1.ShowDialog(Me) = DialogResult.OK Then
            ' Paths are appended with no duplicate check, so the same file can be listed and
            ' uploaded twice.
            lstFiles.Items.AddRange(OpenFileDialog1.FileNames)
        End If
    End Sub

    Private Sub btnUpload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpload.Click
        upload()
    End Sub

    Private Sub btnList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnList.Click
        image_list()
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        delete_images()
    End Sub

    Private Sub btnCopyUrl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopyUrl.Click
        copy_url()
    End Sub

    ''--------------------------------------------------------------------------------
    '' 機能      : メッセージを1行追加して表示する
    Public Sub disp_message(ByVal msg As String)
        txtMessage.AppendText(msg + vbCrLf)
        ' Refresh repaints at once, so each line appears while a long job still holds the UI
        ' thread.
        txtMessage.Refresh()
    End Sub
End Class
