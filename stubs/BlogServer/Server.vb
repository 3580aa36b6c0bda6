' Stand-in for the regional blog service that picapupu's ClassReadLog talks to: the admin pages
' under /admin/ (login, blog menu, footprints, image list, upload, delete) and the public images
' under /usr/BLOG/NAME. It answers what ClassReadLog sends and reads, from state kept in memory:
' the members given on the command line, sessions by cookie, each blog's images, and the access
' counts and footprints of the requests it gets.
'
' Start: mono BlogServer.exe PORT id:password:blog_name [id:password:blog_name ...]
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web

Public Module Server

    Public Class Member
        Public id As String
        Public password As String
        Public blog_name As String
        Public images As New List(Of StoredImage)
        Public access As Integer = 0
        '新しい順（訪問者のブログ名と日時）
        Public footprints As New List(Of KeyValuePair(Of String, DateTime))
    End Class

    Public Class StoredImage
        Public name As String
        Public data As Byte()
        Public time As DateTime 'UTC、秒単位
    End Class

    Private Const DF_IMAGE_SUM As Integer = 20 '1ページの表示件数
    Private members As New List(Of Member)
    Private sessions As New Dictionary(Of String, Member)
    Private latin1 As Encoding = Encoding.GetEncoding(28591)

    Sub Main(ByVal args As String())
        Start(args)
        Console.WriteLine("BlogServer: http://127.0.0.1:" + args(0) + "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Adds the members args(1..) and serves on port args(0) on a background thread.
    ''' </summary>
    Public Function Start(ByVal args As String()) As HttpListener
        For i As Integer = 1 To args.Length - 1
            Dim s As String() = args(i).Split(":"c)
            members.Add(New Member With {.id = s(0), .password = s(1), .blog_name = s(2)})
        Next
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://*:" + args(0) + "/")
        listener.Start()
        Dim th As New Threading.Thread(Sub() serve(listener))
        th.IsBackground = True
        th.Start()
        Return listener
    End Function

    Private Sub serve(ByVal listener As HttpListener)
        Do While listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception
                Exit Do
            End Try
            Try
                handle(ctx)
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
                ctx.Response.StatusCode = 500
            End Try
            ctx.Response.Close()
        Loop
    End Sub

    Private Sub handle(ByVal ctx As HttpListenerContext)
        Dim req As HttpListenerRequest = ctx.Request
        Dim path As String = req.Url.AbsolutePath
        Dim sid As Cookie = req.Cookies("sid")
        Dim member As Member = Nothing
        If sid IsNot Nothing Then
            sessions.TryGetValue(sid.Value, member)
        End If

        If path.StartsWith("/usr/") Then
            public_image(ctx, path.Substring(5), member)
            Return
        End If
        If path = "/admin/login.php" AndAlso req.HttpMethod = "POST" Then
            Dim form As Specialized.NameValueCollection = HttpUtility.ParseQueryString(read_body(req), Encoding.UTF8)
            member = members.Find(Function(m) m.id = form("login_id") AndAlso m.password = form("login_pass"))
            If member Is Nothing Then
                write_page(ctx, "<p>入力されたID、PASSが正しくありません</p>")
            Else
                Dim new_sid As String = Guid.NewGuid().ToString("N")
                sessions(new_sid) = member
                ctx.Response.AppendHeader("Set-Cookie", "sid=" + new_sid + "; path=/")
                write_page(ctx, "<p>" + HttpUtility.HtmlEncode(member.id) + "さん、ようこそ</p>")
            End If
            Return
        ElseIf path = "/admin/login.php" Then
            write_page(ctx, "<form action=""login.php"" method=""post"">ログイン</form>")
            Return
        ElseIf path = "/admin/logout.php" Then
            If sid IsNot Nothing Then
                sessions.Remove(sid.Value)
            End If
            write_page(ctx, "<p>ログアウトしました</p>")
            Return
        End If

        If member Is Nothing Then
            ctx.Response.Redirect("/admin/login.php")
            Return
        End If
        Dim lines As New List(Of String)
        If path = "/admin/blog_menu.php" AndAlso req.HttpMethod = "POST" Then
            Dim form As Specialized.NameValueCollection = HttpUtility.ParseQueryString(read_body(req), Encoding.UTF8)
            If form("change_blog_id") = member.blog_name Then
                lines.Add("<a href=""/usr/" + member.blog_name + "/"">ブログを表示する</a>")
            Else
                lines.Add("<p>ブログが見つかりません</p>")
            End If
        ElseIf path = "/admin/blog_menu.php" Then
            lines.Add("<tr><th>全てのアクセス数</th>")
            lines.Add("<td><strong>" + member.access.ToString("#,0") + "</strong></td></tr>")
        ElseIf path = "/admin/ashiato.php" Then
            For Each fp As KeyValuePair(Of String, DateTime) In member.footprints
                lines.Add("<tr><td><a href=""ashiato.php?mn=" + HttpUtility.UrlEncode(fp.Key) + """>" + _
                          HttpUtility.HtmlEncode(fp.Key) + "</a></td>")
                lines.Add("<td align=""center"" style=""width:130px;"">" + fp.Value.ToLocalTime().ToString("yyyy/MM/dd HH:mm") + "</td></tr>")
            Next
        ElseIf path = "/admin/img_list.php" Then
            If req.HttpMethod = "POST" Then
                upload(req, member)
            ElseIf req.QueryString("action") = "del" Then
                member.images.RemoveAll(Function(img) img.name = req.QueryString("name"))
            End If
            '一覧（p ページ目）
            Dim p As Integer = CInt(Val(req.QueryString("p")))
            lines.Add("<p>" + vbTab + CStr(member.images.Count) + "件中　" + CStr(p + 1) + "ページ目</p>")
            For i As Integer = p * DF_IMAGE_SUM To Math.Min(member.images.Count, (p + 1) * DF_IMAGE_SUM) - 1
                Dim img As StoredImage = member.images(i)
                lines.Add("<td><a href=""http://" + req.Headers("Host") + "/usr/" + member.blog_name + "/" + img.name + _
                          """ target=""_blank"">" + img.name + "</a>（" + CStr((img.data.Length + 1023) \ 1024) + "KB）</td>")
                lines.Add("<td>" + img.time.ToLocalTime().ToString("yyyy/MM/dd'&nbsp;'HH:mm") + "</td>")
            Next
        Else
            ctx.Response.StatusCode = 404
        End If
        write_page(ctx, String.Join(vbCrLf, lines))
    End Sub

    '公開画像：アクセス数と足跡を記録して返す
    Private Sub public_image(ByVal ctx As HttpListenerContext, ByVal rest As String, ByVal visitor As Member)
        Dim s As String() = rest.Split(New Char() {"/"c}, 2)
        Dim owner As Member = members.Find(Function(m) m.blog_name = HttpUtility.UrlDecode(s(0)))
        Dim img As StoredImage = Nothing
        If owner IsNot Nothing Then
            owner.access += 1
            If visitor IsNot Nothing AndAlso visitor IsNot owner Then
                owner.footprints.Insert(0, New KeyValuePair(Of String, DateTime)(visitor.blog_name, DateTime.UtcNow))
            End If
            If s.Length > 1 Then
                img = owner.images.Find(Function(i) i.name = HttpUtility.UrlDecode(s(1)))
            End If
        End If
        If img Is Nothing Then
            ctx.Response.StatusCode = 404
            Return
        End If
        Dim since As String = ctx.Request.Headers("If-Modified-Since")
        If since IsNot Nothing AndAlso _
                DateTime.ParseExact(since, "r", Global.System.Globalization.CultureInfo.InvariantCulture) >= img.time Then
            ctx.Response.StatusCode = 304
            Return
        End If
        ctx.Response.AddHeader("Last-Modified", img.time.ToString("r"))
        ctx.Response.ContentType = "application/octet-stream"
        ctx.Response.ContentLength64 = img.data.Length
        ctx.Response.OutputStream.Write(img.data, 0, img.data.Length)
    End Sub

    'multipart/form-data の upload_img[] を保存する（img_rewrite が on のときだけ同名を置き換える）
    Private Sub upload(ByVal req As HttpListenerRequest, ByVal member As Member)
        Dim body As String
        Using ms As New MemoryStream
            req.InputStream.CopyTo(ms)
            body = latin1.GetString(ms.ToArray())
        End Using
        Dim boundary As String = req.ContentType.Substring(req.ContentType.IndexOf("boundary=") + 9)
        '終端の区切り（--boundary--）より後は読まない
        Dim close_at As Integer = body.IndexOf("--" + boundary + "--")
        If close_at >= 0 Then body = body.Substring(0, close_at)
        Dim rewrite As Boolean = False
        Dim files As New List(Of StoredImage)
        For Each part As String In body.Split(New String() {"--" + boundary}, StringSplitOptions.None)
            If part.StartsWith(vbCrLf) Then part = part.Substring(2)
            If part.EndsWith(vbCrLf) Then part = part.Substring(0, part.Length - 2)
            'ヘッダの終わり
            Dim head_end As Integer = part.IndexOf(vbCrLf + vbCrLf)
            If head_end < 0 Then Continue For
            Dim name As String = header_param(part.Substring(0, head_end), "name")
            Dim fname As String = header_param(part.Substring(0, head_end), "filename")
            Dim value As String = part.Substring(head_end + 4)
            If name = "img_rewrite" Then
                rewrite = (value = "on")
            ElseIf name = "upload_img[]" AndAlso fname <> "" Then
                Dim now As DateTime = DateTime.UtcNow
                files.Add(New StoredImage With {.name = Encoding.UTF8.GetString(latin1.GetBytes(fname)), _
                    .data = latin1.GetBytes(value), .time = now.AddTicks(-(now.Ticks Mod TimeSpan.TicksPerSecond))})
            End If
        Next
        For Each f As StoredImage In files
            Dim old As StoredImage = member.images.Find(Function(i) i.name = f.name)
            If old IsNot Nothing Then
                If Not rewrite Then Continue For
                member.images.Remove(old)
            End If
            member.images.Insert(0, f)
        Next
    End Sub

    'Content-Disposition の行から ; key="value" の値を取り出す
    Private Function header_param(ByVal heads As String, ByVal key As String) As String
        For Each line As String In heads.Split(New String() {vbCrLf}, StringSplitOptions.None)
            Dim pos As Integer = line.IndexOf("; " + key + "=""")
            If pos >= 0 Then
                pos += key.Length + 4
                Return line.Substring(pos, line.IndexOf("""", pos) - pos)
            End If
        Next
        Return ""
    End Function

    Private Function read_body(ByVal req As HttpListenerRequest) As String
        Using reader As New StreamReader(req.InputStream, Encoding.ASCII)
            Return reader.ReadToEnd()
        End Using
    End Function

    Private Sub write_page(ByVal ctx As HttpListenerContext, ByVal content As String)
        Dim data As Byte() = Encoding.UTF8.GetBytes("<html><body>" + vbCrLf + content + vbCrLf + "</body></html>" + vbCrLf)
        ctx.Response.ContentType = "text/html; charset=utf-8"
        ctx.Response.ContentLength64 = data.Length
        ctx.Response.OutputStream.Write(data, 0, data.Length)
    End Sub
End Module
