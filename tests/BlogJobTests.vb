Imports System.IO
Imports System.Net
Imports System.Windows.Forms

''' <summary>
''' The main window's blog jobs, through FrmTop and its ClassReadLog, against the stand-in server
''' (stubs/BlogServer) on a loopback port.
''' </summary>
Public Class BlogJobTests
    ''' <summary>
    ''' This shared initializer runs start_server once for the class, so every test shares one
    ''' server with its four accounts and any uploaded images.
    ''' </summary>
    Private Shared ReadOnly port As Integer = start_server()

    Private Shared Function start_server() As Integer
        ' Port 0 makes the OS choose an unused port; the listener is stopped right away so that
        ' BlogServer can bind to that port.
        Dim free As New Sockets.TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim p As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        BlogServer.Server.Start({CStr(p), "taro:pass1:tblog", "jiro:pass3:jblog", "hanako:pass2:hblog", "ken:pass4:kblog"})
        ' Points the admin and public URL globals at the local server.
        DF_URL_ADMIN = "http://127.0.0.1:" & p & "/admin/"
        DF_URL_USR = "http://127.0.0.1:" & p & "/usr/"
        Return p
    End Function

    Private Function top(ByVal id As String, ByVal password As String, ByVal blog_name As String) As FrmTop
        ' Show fires Load, which reads the ini file into the fields, so the test values are set
        ' afterwards to override it.
        Dim frm As New FrmTop
        frm.Show()
        frm.numBlogId.Value = 1
        frm.txtId.Text = id
        frm.txtPassword.Text = password
        frm.txtBlogName.Text = blog_name
        frm.numUploadSize.Value = DF_UPLOAD_SIZE
        Return frm
    End Function

    '画像ファイルを作る（中身は n バイト）
    Private Function make_files(ByVal count As Integer, ByVal n As Integer) As String()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Dim files(count - 1) As String
        For i As Integer = 0 To count - 1
            files(i) = Path.Combine(dir, String.Format("img{0:00}.jpg", i))
            ' The names run img00, img01 and so on; each file holds n copies of its own index as a
            ' byte, so the files differ in content.
            File.WriteAllBytes(files(i), Enumerable.Repeat(CByte(i), n).ToArray())
        Next
        Return files
    End Function

    <Fact>
    Public Sub AccessAnalysisNeedsTheRightPasswordAndBlogAndShowsCountAndFootprints()
        Dim wrong As FrmTop = top("jiro", "bad", "jblog")
        ' With a wrong password the job stops at login; with the right password but another
        ' member's blog name, it stops at blog selection.
        wrong.access_analysis()
        Assert.Contains("ログインできませんでした", wrong.txtMessage.Text)
        Dim other As FrmTop = top("jiro", "pass3", "hblog")
        other.access_analysis()
        Assert.Contains("ブログを選択できませんでした", other.txtMessage.Text)

        Dim url As String = ClassReadLog.get_blog_image_url("none.jpg", "jblog")
        ' The image does not exist, so nothing comes back, but BlogServer still counts the request
        ' as one access to jblog.
        Assert.Null(ClassReadLog.HttpGetBin(url))
        Dim visitor As New ClassReadLog With {._p_frm = wrong}
        Dim cc As New CookieContainer
        ' Logged in as the owner of hblog, this second request leaves an hblog footprint on jblog
        ' and raises its access count to 2.
        Assert.True(visitor.Login("hanako", "pass2", cc))
        Assert.False(visitor.ExistsImage(url, cc, 0, Now))

        Dim frm As FrmTop = top("jiro", "pass3", "jblog")
        ' Set here so the test shows that access_analysis clears the box.
        frm.txtAshiato.Text = "old"
        frm.access_analysis()
        Assert.Equal("アクセス数：2", frm.lblPV.Text)
        ' Exactly one footprint line is expected: the anonymous request above had no session, so
        ' only the hblog visit is listed.
        Assert.Matches("^\d{4}/\d\d/\d\d \d\d:\d\d,hblog\r\n$", frm.txtAshiato.Text)
        Assert.Equal("", frm.txtMessage.Text)
    End Sub

    <Fact>
    Public Sub UploadListAndFetchAcrossTwoListPages()
        ' 22 files are more than BlogServer's 20 per list page, so seeing all 22 needs the second
        ' page; 1500 bytes round up to 2 KB.
        Dim files As String() = make_files(22, 1500)
        Dim frm As FrmTop = top("taro", "pass1", "tblog")
        frm.lstFiles.Items.AddRange(files)
        frm.upload()
        Assert.Contains("(22/22)img21.jpg...転送完了", frm.txtMessage.Text)
        Assert.Contains(DF_URL_USR + "tblog/img00.jpg" + vbCrLf, frm.txtMessage.Text)
        Assert.DoesNotContain("ブログにありません", frm.txtMessage.Text)
        Assert.False(frm.frmProgress.Visible)
        ' The progress window is hidden afterwards but still shows the last file's name.
        Assert.Equal("img21.jpg", frm.frmProgress.lblFname.Text)

        frm.image_list()
        Assert.Equal(22, frm.lvImages.Items.Count)
        Dim names As New List(Of String)
        For Each item As ListViewItem In frm.lvImages.Items
            names.Add(item.Text)
            Assert.Equal("2", item.SubItems(1).Text)
            Assert.InRange(Date.Parse(item.SubItems(2).Text), Now.AddMinutes(-2), Now)
        Next
        Assert.Equal(files.Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n), names.OrderBy(Function(n) n))
        ' BlogServer puts each new upload first, so row 0 is img21, the last file sent.
        Dim url As String = frm.lvImages.Items(0).SubItems(3).Text
        Assert.Equal(File.ReadAllBytes(files(21)), ClassReadLog.HttpGetBin(url))

        '上書きしない設定では同名の画像は置き換わらない
        File.WriteAllBytes(files(21), {1, 2, 3})
        ' The first upload below must keep the 1500 bytes; after chkRewrite is checked,
        ' set_account passes the flag on and the same upload replaces them with the 3 new bytes.
        frm.lstFiles.Items.Clear()
        frm.lstFiles.Items.Add(files(21))
        frm.upload()
        Assert.Equal(1500, ClassReadLog.HttpGetBin(url).Length)
        frm.chkRewrite.Checked = True
        frm.upload()
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, ClassReadLog.HttpGetBin(url))

        frm.lvImages.Items(0).Selected = True
        ' copy_url copies the URL column of row 0, which must equal the URL fetched above.
        frm.copy_url()
        Assert.Equal(url, Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub UploadRefusesAFileOverTheSizeLimit()
        Dim frm As FrmTop = top("taro", "pass1", "tblog")
        ' A limit of 1 against a 2000-byte file leaves nothing to send, so both the refusal and
        ' the nothing-to-transfer message appear.
        frm.numUploadSize.Value = 1
        frm.lstFiles.Items.AddRange(make_files(1, 2000))
        frm.upload()
        Assert.Contains("img00.jpg...容量オーバー(1KBを越えています)", frm.txtMessage.Text)
        Assert.Contains("転送できるファイルが存在しません", frm.txtMessage.Text)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheSelectedImagesAndReportsAMissingOne()
        Dim frm As FrmTop = top("ken", "pass4", "kblog")
        frm.lstFiles.Items.AddRange(make_files(3, 100))
        frm.upload()
        frm.image_list()
        Assert.Equal(3, frm.lvImages.Items.Count)
        ' A separate ClassReadLog deletes img01 behind the form's back, so the list view still
        ' shows it.
        Dim gone As New ClassReadLog With {._p_frm = frm, .id = "ken", .password = "pass4", .blog_name = "kblog"}
        Assert.Equal({True}, gone.delete_blog_image({"img01.jpg"}))

        For Each item As ListViewItem In frm.lvImages.Items
            ' img00 and the already deleted img01 are selected: one delete succeeds, one is
            ' reported missing, and the reload leaves only img02.
            item.Selected = item.Text <> "img02.jpg"
        Next
        frm.delete_images()
        Assert.Contains("(o)img00.jpgを削除しました", frm.txtMessage.Text)
        Assert.Contains("(x)img01.jpgは存在しないため削除できません", frm.txtMessage.Text)
        Assert.Equal(1, frm.lvImages.Items.Count)
        Assert.Equal("img02.jpg", frm.lvImages.Items(0).Text)
    End Sub

    <Fact>
    Public Sub EachJobNamesEveryEmptyAccountField()
        ' The form is never shown, so Load has not run and every account field is empty;
        ' image_list stops at set_account with one line for each field.
        Dim frm As New FrmTop
        frm.image_list()
        Assert.Equal("地域ブログ名が指定されていません" + vbCrLf + "会員IDが指定されていません" + vbCrLf + _
                     "パスワードが指定されていません" + vbCrLf + "ブログ名が指定されていません" + vbCrLf, frm.txtMessage.Text)
    End Sub
End Class
