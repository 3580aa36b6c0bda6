' Talks to a blog administration site over HTTP on behalf of a desktop form: it logs in, selects a
' blog, reads the page-view count and the footprint list, and lists, checks, uploads and deletes
' images. The entry points main_upload, delete_blog_image and get_blog_image_info log in
' themselves. They pass the resulting CookieContainer down to HttpGet, HttpPost, ExistsImage and
' upload_image, so the session is carried by that container. Results are pulled from the returned
' HTML by scanning it for fixed marker strings. Failures are mostly reported through
' _p_frm.disp_message and the console rather than thrown, and they surface as empty strings, False
' or Nothing. The id, password and blog_name fields must be set before the entry points are
' called, and accountcheck reports which ones are missing.
Imports System
Imports System.Collections
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Windows.Forms

Public Class ClassReadLog
    ''' <summary>
    ''' Form that receives status and progress messages. Most methods call disp_message on it
    ''' directly, so it must be assigned before any request is made. Only delete_blog_image and the
    ''' completion message in main_upload test it for Nothing.
    ''' </summary>
    Public _p_frm As FrmTop = Nothing
    ''' <summary>
    ''' Endpoint URLs are built from the module-level DF_URL_ADMIN when the instance is created.
    ''' DF_URL_SELECT_BLOG and DF_URL_BLOG_MENU point at the same page: SelectBlog posts to it and
    ''' GetPV reads it.
    ''' </summary>
    Public DF_URL_LOGIN As String = DF_URL_ADMIN + "login.php"
    Public DF_URL_LOGOUT As String = DF_URL_ADMIN + "logout.php"
    Public DF_URL_ASHIATO As String = DF_URL_ADMIN + "ashiato.php"
    Public DF_URL_IMGLIST As String = DF_URL_ADMIN + "img_list.php"
    Public DF_URL_SELECT_BLOG As String = DF_URL_ADMIN + "blog_menu.php"
    Public DF_URL_BLOG_MENU As String = DF_URL_ADMIN + "blog_menu.php"

    ''' <summary>
    ''' Used by disp_img_list to work out how many list pages to request, so it is assumed to match
    ''' the server's page size.
    ''' </summary>
    Private Const DF_IMAGE_SUM As Integer = 20 '1ページの表示件数（画像ファイル）
    ''' <summary>
    ''' A value of 0 means no blog has been chosen, as accountcheck treats it.
    ''' </summary>
    Public blog_id As Integer = 0
    Public id As String = ""
    Public password As String = ""
    Public blog_name As String = ""
    ''' <summary>
    ''' Passed by main_upload to upload_image, where True sends "on" in the img_rewrite form field
    ''' and False sends an empty value.
    ''' </summary>
    Public flag_rewrite As Boolean = False
    Public resize As Boolean = False
    Public width As Integer = DF_SMALL_WIDTH
    Public rotate As Integer = 0
    ''' <summary>
    ''' Decodes the responses of HttpGet(url, cc) and HttpPost, encodes POST values, and drives the
    ''' URL decoding in GetPV and disp_ashiato.
    ''' </summary>
    Public encoder As Encoding = System.Text.Encoding.GetEncoding("utf-8")

    ''--------------------------------------------------------------------------------
    '' 機能      : アカウント入力チェック
    '' 返り値    : 空文字=入力チェックエラーなし、それ以外＝入力チェックエラー
    Public Function accountcheck() As String
        ' Each missing item appends its own line ending in CRLF, so the caller can show every
        ' problem at once; for example, an empty id and an empty password give two lines. An empty
        ' result means all four values are set.
        Dim msg As String = ""
        If blog_id = 0 Then
            msg = msg + "地域ブログ名が指定されていません" + vbCrLf
        End If
        If id = "" Then
            msg = msg + "会員IDが指定されていません" + vbCrLf
        End If
        If password = "" Then
            msg = msg + "パスワードが指定されていません" + vbCrLf
        End If
        If blog_name = "" Then
            msg = msg + "ブログ名が指定されていません" + vbCrLf
        End If
        Return msg
    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : HTTP GET での画像の存在チェック
    '' 返り値    : true=存在する, fasle=存在しない
    '' 作成日    : 2012.12.2
    Public Function ExistsImage(ByVal url As String, ByVal cc As CookieContainer, _
                                ByRef fsize As Long, ByRef fdate As Date) As Boolean
        Dim req As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
        req.Timeout = DF_GET_REQUEST_TIMEOUT
        If (cc IsNot Nothing) Then
            req.CookieContainer = cc
        End If
        ' Asking for a copy modified since now lets the server answer 304 Not Modified with no
        ' body. HttpWebRequest raises that answer as a ProtocolError WebException, which the Catch
        ' below counts as existing.
        req.IfModifiedSince = Now
        Dim exists As Boolean = False
        Dim res As HttpWebResponse = Nothing
        Try
            ' A 200 answer also counts as existing, with size and date taken from the headers.
            ' fsize and fdate are left untouched when the image is not found.
            res = DirectCast(req.GetResponse(), HttpWebResponse)
            If res.StatusCode = HttpStatusCode.OK Then
                exists = True
                fsize = res.ContentLength
                fdate = res.LastModified
            End If
        Catch ex As WebException
            If ex.Status = WebExceptionStatus.ProtocolError Then
                Dim errres As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                ' The response URI must equal the requested URL, so an answer that ended somewhere
                ' else after a redirect is not taken as the image existing. The delete flow relies
                ' on this to detect removal.
                If errres.StatusCode = HttpStatusCode.NotModified AndAlso
                        errres.ResponseUri.AbsoluteUri = url Then
                    exists = True
                    fsize = errres.ContentLength
                    fdate = errres.LastModified
                End If
                ' Any other protocol error, such as 404, leaves exists False without showing a
                ' message.
                errres.Close()
            Else
                ' Non-protocol failures such as timeouts or name resolution errors are shown on
                ' the form, and the method returns False.
                Console.WriteLine(ex.Message) '例外メッセージを表示
                _p_frm.disp_message(ex.Message)
            End If
        Finally
            If (res IsNot Nothing) Then
                res.Close()
            End If
        End Try
        Return exists
    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : HTTP Get呼び出し
    '' 引数      : url(in)    呼び出し先url
    '' 返り値    : 帰ってきたデータ(ソース全体）
    Public Function HttpGet(ByVal url As String) As String
        '************************************************************************** 
        'URL指定とGET指定でリクエストを作成し、応答を取得 
        '************************************************************************** 
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Timeout = DF_GET_REQUEST_TIMEOUT

        Dim response As WebResponse = Nothing
        ' Only obtaining the response is guarded: a failure shows the message and returns an empty
        ' string, which callers test for. This overload sends no cookies and always decodes the
        ' body as UTF-8, whatever the encoder field holds.
        Try
            response = request.GetResponse()
        Catch ex As Exception
            Console.WriteLine(ex.Message) '例外メッセージを表示
            _p_frm.disp_message(ex.Message)
            Return ""
        End Try

        '************************************************************************** 
        '出力された内容を読み込む 
        '************************************************************************** 
        Dim stream As System.IO.Stream = response.GetResponseStream()
        Dim reader As New System.IO.StreamReader(stream, System.Text.Encoding.GetEncoding("utf-8"))
        Dim html As String = reader.ReadToEnd()

        '************************************************************************** 
        'リソースを解放する 
        '************************************************************************** 
        reader.Close()
        stream.Close()
        response.Close()

        Return html

    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : HTTP Get 呼び出し（バイナリデータで帰ってくる場合）
    '' 引数      : url(in)    呼び出し先url
    '' 返り値    : 帰ってきたデータ(byte配列）
    Public Shared Function HttpGetBin(ByVal url As String) As Byte()
        'URL指定とGET指定でリクエストを作成し、応答を取得 
        Dim rc As Byte()
        ' Shared, so it cannot reach _p_frm. Failures go only to the console and the method
        ' returns Nothing.
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Timeout = DF_GET_REQUEST_TIMEOUT

        Try
            Dim response As WebResponse = Nothing
            response = request.GetResponse()

            '************************************************************************** 
            ''出力された内容を読み込む 
            '************************************************************************** 
            Dim stream As System.IO.Stream = response.GetResponseStream()
            Dim reader As New System.IO.BinaryReader(stream)
            ' ContentLength is -1 when the server sends no length, for example with chunked
            ' transfer. In that case the whole stream is copied to memory instead of reading a
            ' fixed count.
            If response.ContentLength < 0 Then
                '長さのない応答（chunked など）は終わりまで読む
                Dim mem As New System.IO.MemoryStream()
                stream.CopyTo(mem)
                rc = mem.ToArray()
            Else
                ' With a known length, ReadBytes returns up to that many bytes, and fewer if the
                ' stream ends early.
                rc = reader.ReadBytes(response.ContentLength)
            End If

            '************************************************************************** 
            ''リソースを解放する 
            '************************************************************************** 
            reader.Close()
            stream.Close()
            response.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message) '例外メッセージを表示
            Return Nothing
        End Try
        Return rc
    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : HTTP Get呼び出し
    '' 引数      : url(in)    呼び出し先url
    '' 引数      : cc(in)     cookieのコンテナを渡す
    '' 返り値    : 帰ってきたデータ(ソース全体）
    Public Function HttpGet(ByVal url As String, ByVal cc As CookieContainer) As String
        'URL指定とGET指定でリクエストを作成し、応答を取得 
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Timeout = DF_GET_REQUEST_TIMEOUT
        ' Cookies are attached only when a container is given, so passing Nothing makes an
        ' anonymous request.
        If (cc IsNot Nothing) Then
            request.CookieContainer = cc
        End If

        Dim resp As WebResponse = Nothing
        Dim strm As Stream = Nothing
        Dim reader As StreamReader = Nothing
        Dim html As String = ""
        ' The Finally block closes whatever was opened, including when the Catch returns early.
        ' The body is decoded with the encoder field.
        Try
            resp = request.GetResponse()
            strm = resp.GetResponseStream()
            reader = New StreamReader(strm, encoder)
            html = reader.ReadToEnd()
        Catch ex As Exception
            Console.WriteLine(ex.Message) '例外メッセージを表示
            _p_frm.disp_message(ex.Message)
            Return ""
        Finally
            If (reader IsNot Nothing) Then
                reader.Close()
            End If
            If (strm IsNot Nothing) Then
                strm.Close()
            End If
            If (resp IsNot Nothing) Then
                resp.Close()
            End If
        End Try
        Return html

    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : HTTP Post呼び出し
    '' 引数      : url(in)    呼び出し先url
    '' 引数      : vals(in)   POSTパラメータ
    '' 引数      : cc(in)     cookieのコンテナを渡す
    '' 返り値    : 帰ってきたデータ(ソース全体）
    Public Function HttpPost(ByVal url As String, ByVal vals As Hashtable, ByVal cc As CookieContainer) As String

        'URL指定とPOST指定でリクエストを作成する 
        'name1=value1&name2=value2 
        Dim postString As String = ""
        ' Builds name=value pairs, each followed by "&". Only values are URL-encoded (with
        ' encoder); keys are sent as they are. Pair order follows Hashtable enumeration, which is
        ' not insertion order. For example, login_id = "a b" becomes "login_id=a+b&".
        For Each key As String In vals.Keys
            postString = postString + String.Format("{0}={1}&", key, System.Web.HttpUtility.UrlEncode(CStr(vals(key)), encoder))
        Next
        ' After URL encoding the string contains only ASCII characters, so the ASCII byte count is
        ' exactly the ContentLength.
        Dim postData As Byte() = System.Text.Encoding.ASCII.GetBytes(postString)
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        ' POST requests use a fixed 30-second timeout instead of DF_GET_REQUEST_TIMEOUT.
        request.Timeout = 30000
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        request.ContentLength = postData.Length
        ' cc is assigned without a Nothing check. Session cookies set by the response are stored
        ' in this container, and later calls send them from it.
        request.CookieContainer = cc

        '************************************************************************** 
        '送信するcontextを書き込む 
        '************************************************************************** 
        Dim html As String = ""
        Try
            Dim reqStream As System.IO.Stream = request.GetRequestStream()
            reqStream.Write(postData, 0, postData.Length)
            reqStream.Close()

            '************************************************************************** 
            'URL指定とGET指定でリクエストを作成し、応答を取得 
            '************************************************************************** 
            Dim resp As WebResponse = Nothing
            ' A failure while reading the response returns an empty string. A failure while
            ' sending is caught by the outer handler, which also ends by returning the still empty
            ' html.
            Try
                resp = request.GetResponse()
                Dim respStream As Stream = resp.GetResponseStream()
                Dim reader As StreamReader = New StreamReader(respStream, encoder)
                html = reader.ReadToEnd()
                reader.Close()
                respStream.Close()
                resp.Close()
            Catch ex As Exception
                Console.WriteLine(ex.Message) '例外メッセージを表示
                _p_frm.disp_message(ex.Message)
                Return ""
            End Try
        Catch ex As Exception
            Console.WriteLine(ex.Message) '例外メッセージを表示
            _p_frm.disp_message(ex.Message)
        End Try

        Return html

    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : ログインする
    '' 引数      : id(in)         会員ID
    '' 引数      : password(in)   会員パスワード
    '' 引数      : cc(in)         ログインしたcookieを受け取る
    '' 返り値    : true(成功), false(失敗)
    Public Function Login(ByVal id As String, ByVal password As String, ByVal cc As CookieContainer) As Boolean
        Dim postlist As Hashtable = New Hashtable()
        postlist("next_url") = "/admin/login.php"
        postlist("login_id") = id
        postlist("login_pass") = password
        postlist("action") = "login"
        Dim htmlstr As String
        Dim result As Boolean = False

        htmlstr = HttpPost(DF_URL_LOGIN, postlist, cc)
        ' An empty page means the POST itself failed.
        If htmlstr = "" Then
            Return result
        End If
        ' Success is decided by elimination: any non-empty page that contains neither of the two
        ' known error phrases counts as logged in. The cookies from that response stay in cc for
        ' later calls.
        If htmlstr.IndexOf("入力されたID、PASSが正しくありません") >= 0 Then
            result = False
        ElseIf htmlstr.IndexOf("入力されたIDかPASSが間違っております") >= 0 Then
            result = False
        Else
            result = True
        End If
        Return result
    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : ログアウトする
    '' 引数      : cc(in)         ログインしたcookieを受け取る
    '' 返り値    : true(成功), false(失敗)
    Public Function logout(ByVal cc As CookieContainer) As Boolean
        ' The logout page is requested with the session cookies, but the response is not
        ' inspected. result keeps its default value of False.
        HttpGet(DF_URL_LOGOUT, cc)
        Dim result As Boolean
        Return result
    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : ブログの選択を行う
    '' 引数      : blog_name(in) ブログ名
    '' 引数      : cc(in)         ログインしたcookieを受け取る
    '' 返り値    : true(成功), false(失敗)
    Public Function SelectBlog(ByVal blog_name As String, ByVal cc As CookieContainer) As Boolean
        Dim htmlstr As String
        Dim result As Boolean = False
        Dim postlist As Hashtable = New Hashtable()

        ' The field posted is the blog_name argument.
        postlist("change_blog_id") = blog_name

        ' Posted with the session cookies. An empty page, meaning the request failed, returns
        ' False.
        htmlstr = HttpPost(DF_URL_SELECT_BLOG, postlist, cc)
        If htmlstr = "" Then
            Return result
        End If
        Dim html_lines() As String = htmlstr.Split(vbCrLf)

        ' Success means the fixed marker text appears on at least one line of the response.
        For Each tmp_line As String In html_lines
            If tmp_line.IndexOf("ブログを表示する") >= 0 Then
                result = True
                Exit For
            End If
        Next

        Return result

    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : pv（PV数の読み取り)
    '' 引数      : cc(in)         ログインしたcookieを受け取る
    '' 返り値    : アクセス数 "123"などの文字列
    Public Function GetPV(ByVal cc As CookieContainer) As String
        Dim result As String = ""

        ' flag becomes True on the line holding the total-access header cell. The value is then
        ' taken from the first later line that contains <strong>.
        Dim flag As Boolean = False
        Dim htmlstring As String = HttpGet(DF_URL_BLOG_MENU, cc)
        If htmlstring = "" Then
            Return ""
        End If

        Dim html_lines() As String = htmlstring.Split(vbCrLf)
        For Each tmp_line As String In html_lines
            If flag Then
                If tmp_line.IndexOf("<strong>") >= 0 Then
                    ' parse_line(1) is the text between <strong> and </strong>. It is URL-decoded
                    ' twice and its thousands separators are removed, so "<strong>1,234</strong>"
                    ' gives "1234". An empty string is returned when either the header line or the
                    ' value line is missing.
                    Dim parse_line As String() = tmp_line.Split(New String() {"<strong>", "</strong>"}, StringSplitOptions.None)
                    Dim utf8str As String = System.Web.HttpUtility.UrlDecode(parse_line(1), encoder)
                    result = System.Web.HttpUtility.UrlDecode(utf8str, encoder)
                    result = result.Replace(",", "")
                    Exit For
                End If
            Else
                If tmp_line.IndexOf("<th>全てのアクセス数</th>") >= 0 Then
                    flag = True
                End If
            End If
        Next

        Return result

    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : 足跡の表示
    '' 引数      : cc(in)         ログインしたcookieを受け取る
    '' 引数      : txtBOX(out)    足跡表示先のテキストボックス
    Public Sub disp_ashiato(ByVal cc As CookieContainer, ByRef txtBox As TextBox)
        Dim htmlstring As String = HttpGet(DF_URL_ASHIATO, cc)
        If htmlstring = "" Then
            Return
        End If

        '先に足跡の解析をする
        Dim html_lines() As String = htmlstring.Split(vbCrLf)
        Dim lines As List(Of String) = New List(Of String)
        ' Two-state scanner. While time_search is set it looks for an ashiato.php?mn= link and
        ' keeps the link's value. It then switches to name_search and looks for the 130px centered
        ' cell. Each link paired with the next such cell produces one record, and other links seen
        ' while waiting for the cell are ignored.
        Dim time_search = True
        Dim name_search = False
        Dim getone = False
        Dim naiyou As String = ""
        Dim datetimestr As String = ""
        For Each tmp_line As String In html_lines
            If time_search Then
                If tmp_line.IndexOf("a href=""ashiato.php?mn=") >= 0 Then
                    ' parse_line(1) is the text between "mn=" and the closing quote-bracket of the
                    ' link. It is URL-decoded twice with encoder.
                    Dim parse_line As String() = tmp_line.Split(New String() {"a href=""ashiato.php?mn=", """>"}, StringSplitOptions.None)
                    Dim utf8str As String = System.Web.HttpUtility.UrlDecode(parse_line(1), encoder)
                    naiyou = System.Web.HttpUtility.UrlDecode(utf8str, encoder)
                    time_search = False
                    name_search = True
                End If
            ElseIf name_search Then
                If tmp_line.IndexOf("<td align=""center"" style=""width:130px;"">") >= 0 Then
                    Dim parse_line As String() = tmp_line.Split(New String() {"<td align=""center"" style=""width:130px;"">", "</td>"}, StringSplitOptions.None)
                    ' The cell text becomes the first column of the record and marks the pair as
                    ' complete.
                    datetimestr = parse_line(1)
                    time_search = True
                    name_search = False
                    getone = True
                End If
            Else
                time_search = True
                name_search = False
            End If
            ' Each record is written as "cellText,linkValue" and the getone flag is cleared so the
            ' same pair is not added twice.
            If getone Then
                Dim str As String = datetimestr + "," + naiyou
                lines.Add(str)
                Console.WriteLine(str)
                getone = False
            End If
        Next

        ' Records are appended after the scan in page order, each followed by CRLF. Existing text
        ' in the box is kept.
        If lines.Count > 0 Then
            For i As Integer = 0 To lines.Count - 1
                txtBox.AppendText(lines(i) & vbCrLf)
            Next
        End If

    End Sub

    ''--------------------------------------------------------------------------------
    '' 機能      : 画像の表示枚数を取得
    '' 引数      : html(in)   img_list.phpの内容を受け取る
    '' 返り値    : 画像の表示枚数
    Public Shared Function get_image_sum(ByVal html As String) As Integer
        Dim sum As Integer = 0
        Dim pos As Integer = html.IndexOf("件中　")
        If pos >= 0 Then
            html = html.Substring(0, pos)
            pos = html.LastIndexOf(vbTab)
            Dim num_str As String = html.Substring(pos + 1)
            sum = CInt(num_str)
        End If
        Return sum
    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : 画像のリストを取得
    '' 引数      : cc(in)         ログインしたcookieを受け取る
    '' 返り値    : 画像ファイル名の配列(画像ファイル名,サイズ）
    Public Function disp_img_list(ByVal cc As CookieContainer) As String()
        Dim result As String() = Nothing
        Dim url As String = ""
        Dim html As String = ""

        ' Page 0 is fetched first because its total image count decides how many further pages to
        ' request.
        url = DF_URL_IMGLIST + "?p=0"
        html = HttpGet(url, cc)
        If html = "" Then Return Nothing

        Dim max_img_sum As Integer = get_image_sum(html)
        If max_img_sum <= 0 Then
            Return Nothing
        End If
        ' max_page is the last zero-based page index. For 45 images at 20 per page, 45\20 = 2, so
        ' pages 0 to 2 are read. For 40 images the result is also 2, but it is reduced to 1
        ' because 2*20 = 40 exactly fills page 1.
        Dim max_page As Integer = max_img_sum \ DF_IMAGE_SUM
        If (max_page * DF_IMAGE_SUM = max_img_sum) Then
            max_page = max_page - 1
        End If
        Dim list As List(Of String) = New List(Of String)
        Dim total_img_sum As Integer = 0
        For p As Integer = 0 To max_page
            ' Page 0's html is reused for the first pass. A later page that fails ends the loop
            ' and keeps the entries gathered so far.
            If p <> 0 Then
                url = DF_URL_IMGLIST + "?p=" + CStr(p)
                html = HttpGet(url, cc)
                If html = "" Then
                    Exit For
                End If
            End If

            Dim html_lines() As String = html.Split(vbCrLf)
            ' size_next marks that the line after an image link holds another cell, whose text is
            ' appended to that image's entry.
            Dim size_next As Boolean = False
            For Each tmp_line As String In html_lines
                If size_next Then
                    size_next = False
                    '<td>533&nbsp;KB</td>
                    Dim parse_line As String() = tmp_line.Split(New String() {"<td>", "</td>"}, _
                                                                StringSplitOptions.None)
                    If (parse_line.Length >= 3) Then
                        ' total_img_sum equals list.Count at this point, so this index is the
                        ' entry just added. "&nbsp;" is replaced by a space.
                        list(total_img_sum - 1) += "," + parse_line(1).Replace("&nbsp;", " ")
                    End If
                ElseIf tmp_line.IndexOf("<td><a href=""" + Module1.DF_URL_USR + blog_name + "/") >= 0 Then
                    Dim parse_line As String() = tmp_line.Split(New String() {"<td><a href=""" + Module1.DF_URL_USR + blog_name + "/", _
                                                        """ target=""_blank"">"}, _
                                                        StringSplitOptions.None)
                    ' fname takes the path between that prefix and the target attribute. The text
                    ' between the full-width parenthesis and "KB）" on the same line is then
                    ' appended. Once the next line is processed, the entry has the form
                    ' "name,size,nextCellText".
                    Dim fname As String = parse_line(1)
                    parse_line = tmp_line.Split(New String() {"（", "KB）"}, _
                                                StringSplitOptions.None)
                    fname += "," + parse_line(1)
                    Console.WriteLine(fname)
                    list.Add(fname)
                    size_next = True
                    total_img_sum += 1
                End If
            Next

        Next
        ' When no image lines matched, result is Nothing rather than an empty array.
        If list.Count > 0 Then
            ReDim result(list.Count - 1)
            For i As Integer = 0 To list.Count - 1
                result(i) = list(i)
            Next
        End If
        Return result
    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : 画像のURL作成
    '' 引数      : fname(in)       画像のファイル名（ファイル名だけでURLエンコードはこの関数内でする！）
    '' 引数      : blog_name2(in)  ブログ名
    '' 返り値    : 画像のフルパスURL
    Public Shared Function get_blog_image_url(ByVal fname As String, _
                                               ByVal blog_name2 As String) As String
        ' Concatenates the parts as given, with no encoding. check_image, delete_blog_image and
        ' get_blog_image_info pass a name already URL-encoded as UTF-8.
        Return DF_URL_USR + blog_name2 + "/" + fname
    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : 画像の削除URL作成（※ログインが必要です！）
    '' 引数      : fname(in)   画像のファイル名（ファイル名だけでURLエンコードはこの関数外でする！）
    Public Function get_blog_image_del_url(ByVal fname As String) As String
        ' A GET to this URL with the session cookies is what deletes the image in
        ' delete_blog_image. fname must already be URL-encoded.
        Return DF_URL_ADMIN + "img_list.php?action=del&name=" + fname + "&i=&p=0&sort="
    End Function

    '-----------------------------------------------------------------------------------------------
    ' 機能    : ファイルがある＆サイズチェックする
    ' 引数    : full_fname(in)  ファイルのフルパス
    '         : exists(out)     true=ある,false=ない
    '         : size_check(out) true=サイズ内,false=サイズオーバー
    Private Sub check_file(ByVal full_fname As String, ByRef exists As Boolean, ByRef size_check As Boolean)
        ' Both outputs start as False, so an empty path or a missing file yields False for both.
        exists = False
        size_check = False
        If full_fname <> "" Then
            If (File.Exists(full_fname)) Then
                exists = True
                Dim finfo As System.IO.FileInfo = New System.IO.FileInfo(full_fname)
                ' The limit is the global setting in KB times 1024, and the comparison is
                ' inclusive: a setting of 500 allows files of up to 512000 bytes.
                If (finfo.Length <= 1024 * CInt(_p_frm.global_keys("image.upload_size.int"))) Then
                    size_check = True
                End If
            End If
        End If
    End Sub


    ''--------------------------------------------------------------------------------
    '' 機能      : 画像のアップロード
    '' 返り値    : 空文字=アップロードOK、それ以外＝エラーメッセージ
    '' 備考      : 本関数が呼ばれる時点でログインが成功している必要がある
    Private Function upload_image(ByVal filePath() As String, ByRef cc As CookieContainer, _
                                  ByVal top_no As Integer, ByVal total_no As Integer, _
                                  Optional ByVal flag_rewrite As Boolean = True) As String
        Dim returnMsg As String = ""

        Dim i, length As Integer
        Dim contentType As String
        Dim utf8enc As Encoding = System.Text.Encoding.GetEncoding("utf-8")
        Dim disposition As Encoding = System.Text.Encoding.GetEncoding("utf-8")
        ' length is the array's upper bound, not its count, so arrays declared with it get exactly
        ' one slot per path.
        length = filePath.GetUpperBound(0)
        'ファイル名のURLエンコード
        Dim encfilePath(length) As String
        For i = 0 To encfilePath.GetUpperBound(0)
            ' Only the file-name part of each path is sent as the multipart filename, without URL
            ' encoding.
            encfilePath(i) = System.IO.Path.GetFileName(filePath(i))
        Next

        'URLを指定
        Dim url As String = DF_URL_ADMIN + "img_list.php"

        'Multipart/form-dataのバウンダリー文字列を作成
        Dim boundary As String = System.Environment.TickCount.ToString
        '送信するデータを作成 (アップロードするファイル以外を設定）
        Dim Header As String
        ' The boundary is the current tick count as text. It is declared in the Content-Type
        ' header and separates every part written below.
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Timeout = 30000
        request.CookieContainer = cc
        request.Method = "POST"
        request.ContentType = "multipart/form-data; boundary=" & boundary
        contentType = "application/octet-stream"
        ' Preamble made of an empty "i" field and action=up. It ends with a boundary so that the
        ' first file part's header can follow directly.
        Header = "--" & boundary & vbCrLf &
        "Content-Disposition: form-data; name=""i""" & vbCrLf &
        vbCrLf &
        vbCrLf & "--" & boundary & vbCrLf &
        "Content-Disposition: form-data; name=""action""" & vbCrLf &
        vbCrLf &
        "up" & vbCrLf &
        "--" & boundary & vbCrLf

        'byte配列に変換 
        Dim bytesReqData() As Byte = disposition.GetBytes(Header)
        ' bytes(i) holds the part header for slot i. A slot without a usable file gets an
        ' empty-filename part that already ends with its own boundary, so it needs no trailer.
        Dim bytes(length)() As Byte

        Dim attach_cnt As Integer = 0
        For i = 0 To bytes.GetUpperBound(0)
            '画像ファイルが存在していて、サイズ内に収まっているか？
            Dim exists_file As Boolean = False
            Dim size_check As Boolean = True
            ' check_file resets both flags. The same check is repeated further down when the file
            ' streams are opened.
            check_file(filePath(i), exists_file, size_check)
            If exists_file And size_check Then
                'サイズがオーバーしていない
                _p_frm.disp_message("(" + CStr(top_no + i) + "/" + CStr(total_no) + ")" + _
                                    System.IO.Path.GetFileName(filePath(i)) + "...データ生成中")
                Header = "Content-Disposition: form-data; name=""upload_img[]""; filename=""" & _
                    encfilePath(i) & """" & vbCrLf & _
                    "Content-Type: " & contentType & vbCrLf & _
                    "Content-Transfer-Encoding: binary" & vbCrLf & vbCrLf
            Else
                If (filePath(i) <> "") Then
                    If exists_file = False Then
                        _p_frm.disp_message("(" + CStr(top_no + i) + "/" + CStr(total_no) + ")" + _
                                            System.IO.Path.GetFileName(filePath(i)) + "...存在しません")
                    Else
                        _p_frm.disp_message("(" + CStr(top_no + i) + "/" + CStr(total_no) + ")" + _
                                            System.IO.Path.GetFileName(filePath(i)) + "...容量オーバー(" + _
                                            CStr(CInt(_p_frm.global_keys("image.upload_size.int"))) + _
                                            "KBを越えています)")
                    End If
                End If
                Header = "Content-Disposition: form-data; name=""upload_img[]""; filename=""""" _
                    + vbCrLf + vbCrLf + vbCrLf + "--" & boundary & vbCrLf
            End If
            bytes(i) = disposition.GetBytes(Header)
            Console.WriteLine(Header)
        Next

        ' Trailer written after each attached file's content: a CRLF followed by the boundary that
        ' opens the next part.
        Header = vbCrLf & "--" & boundary & vbCrLf
        Dim lastbytesReqData() As Byte = disposition.GetBytes(Header)

        '最後のバウンダリ
        Dim last_rewrite As String = "on"
        If flag_rewrite = False Then
            last_rewrite = ""
        End If
        ' Closing fields: img_rewrite is "on" or empty depending on flag_rewrite, resize is always
        ' "0" and width is empty. The final boundary ends with "--".
        Header = "Content-Disposition: form-data; name=""img_rewrite""" & vbCrLf & _
                    vbCrLf & last_rewrite & vbCrLf & _
                    "--" & boundary & vbCrLf & _
                    "Content-Disposition: form-data; name=""resize""" & vbCrLf & _
                    vbCrLf & "0" & vbCrLf & _
                    "--" & boundary & vbCrLf & _
                    "Content-Disposition: form-data; name=""width""" & vbCrLf & _
                    vbCrLf & vbCrLf & _
                    "--" & boundary & "--" & vbCrLf

        Dim lastbytesEndData() As Byte = disposition.GetBytes(Header)

        'アップロードファイルストリームを作成
        Dim upFileStream(length) As System.IO.FileStream

        ' ContentLength must equal the exact number of bytes written, otherwise the request fails.
        ' It starts with the preamble and the closing fields, and the loop below adds each slot's
        ' header plus, for attached files, the file length and the trailer.
        request.ContentLength = bytesReqData.Length + lastbytesEndData.Length

        '*********************************************
        '事前にファイル存在・サイズチェックして対象をカウントする
        '*********************************************
        For i = 0 To upFileStream.GetUpperBound(0)
            Dim exists_file As Boolean = False
            Dim size_check As Boolean = True
            check_file(filePath(i), exists_file, size_check)
            If (exists_file And size_check) Then
                upFileStream(i) = New System.IO.FileStream(filePath(i), _
                    System.IO.FileMode.Open, System.IO.FileAccess.Read)
                request.ContentLength += bytes(i).Length + upFileStream(i).Length + _
                                            lastbytesReqData.Length
                _p_frm.disp_message("(" + CStr(top_no + i) + "/" + CStr(total_no) + ")" + _
                                    System.IO.Path.GetFileName(filePath(i)) + "...転送中")
                attach_cnt += 1
            Else
                If (filePath(i) <> "") Then
                    _p_frm.disp_message("(" + CStr(top_no + i) + "/" + CStr(total_no) + ")" + _
                                        System.IO.Path.GetFileName(filePath(i)) + "...転送不可")
                End If
                upFileStream(i) = Nothing
                request.ContentLength += bytes(i).Length
            End If
        Next
        ' No file stream was opened when every slot is unusable, so returning here leaves nothing
        ' open and sends nothing.
        If attach_cnt <= 0 Then
            returnMsg = "転送できるファイルが存在しません"
            Return returnMsg
        End If

        'データ送信ストリームを取得してデータに送信する
        Try
            Dim reqStream As System.IO.Stream = Nothing
            ' The write order mirrors the ContentLength sum: preamble, then for each slot either
            ' header, file bytes and trailer or just the empty part, then the closing fields.
            reqStream = request.GetRequestStream()
            reqStream.Write(bytesReqData, 0, bytesReqData.Length)
            For i = 0 To upFileStream.GetUpperBound(0)
                If Not (upFileStream(i) Is Nothing) Then
                    reqStream.Write(bytes(i), 0, bytes(i).Length)
                    ' buffer(4096) has 4097 elements because VB array declarations give the upper
                    ' bound.
                    Dim buffer(4096) As Byte
                    Dim size As Integer = 0
                    Do
                        size = upFileStream(i).Read(buffer, 0, buffer.Length)
                        If size = 0 Then Exit Do
                        reqStream.Write(buffer, 0, size)
                    Loop
                    upFileStream(i).Close()
                    reqStream.Write(lastbytesReqData, 0, lastbytesReqData.Length)
                Else
                    reqStream.Write(bytes(i), 0, bytes(i).Length)
                End If
            Next
            reqStream.Write(lastbytesEndData, 0, lastbytesEndData.Length)
            reqStream.Close()

            'サーバーからの応答を受信するためのWebResponseを取得
            Dim res As HttpWebResponse = request.GetResponse()
            Dim resStream As System.IO.Stream = res.GetResponseStream()
            'POST後の結果を受け取る
            Dim sReader As New System.IO.StreamReader(resStream, utf8enc)
            Dim resResult As String = ""
            Try
                ' The response body is only logged. Success depends solely on no exception
                ' occurring, so a page that reports an error still produces an empty return
                ' message.
                resResult = sReader.ReadToEnd()
                Console.WriteLine(resResult)
            Catch ex As Exception
                Console.WriteLine(ex.Message) '例外メッセージを表示
                _p_frm.disp_message(ex.Message)
            End Try

            'リソースを解放だー
            sReader.Close()
            resStream.Close()
            res.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message) '例外メッセージを表示
            _p_frm.disp_message(ex.Message)

            ' Any failure while sending or receiving returns a message that includes the exception
            ' text.
            returnMsg = "転送中にエラーが発生しました" & vbCrLf & ex.Message
        Finally
            '送信の途中で失敗しても、開いたファイルを閉じる
            For i = 0 To upFileStream.GetUpperBound(0)
                If Not (upFileStream(i) Is Nothing) Then upFileStream(i).Close()
            Next
        End Try

        Return returnMsg
    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : ブログ管理に存在しているか調べる
    '' 返り値    : true=存在している, false=存在しない
    '' 作成日    : 2012.12.2
    '' 備考      : 本関数が呼ばれる時点でログインが成功している必要がある
    Public Function check_image(ByVal fullpath As String, ByVal cc As CookieContainer) As Boolean
        Dim utf8enc As Encoding = System.Text.Encoding.GetEncoding("utf-8")
        ' Only the file name is used, URL-encoded as UTF-8, to build the public image URL under
        ' blog_name. cc is passed on so the existence check runs with the session.
        Dim enccd As String = System.Web.HttpUtility.UrlEncode(System.IO.Path.GetFileName(fullpath), utf8enc)
        Dim url As String = get_blog_image_url(enccd, blog_name)
        Dim fdate As Date
        Dim fsize As Long
        If ExistsImage(url, cc, fsize, fdate) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : 画像をブログから削除する
    '' 返り値    : ファイルごとの削除結果（true=削除OK）、ログインできなかった場合はNothing
    '' 備考      : 本関数内でログインする
    Public Function delete_blog_image(ByVal fname() As String) As Boolean()
        ' One result per name, all False until a deletion is confirmed. An empty input array gives
        ' an empty result.
        Dim result As Boolean() = New Boolean(fname.GetUpperBound(0)) {}
        For i As Integer = 0 To result.GetUpperBound(0)
            result(i) = False
        Next
        Dim retmsg As String = ""

        'ログインする
        Dim cc As CookieContainer = New CookieContainer()

        ' Logs in with the id and password fields using a fresh container. On failure it returns
        ' Nothing rather than an array.
        If Login(id, password, cc) = False Then
            retmsg = "ログインできませんでした"
            If _p_frm IsNot Nothing Then
                _p_frm.disp_message(retmsg)
            End If
            Return Nothing
        End If
        'ログインして削除フローはじまり
        For i As Integer = 0 To fname.GetUpperBound(0)
            Dim utf8enc As Encoding = System.Text.Encoding.GetEncoding("utf-8")
            Dim enccd As String = System.Web.HttpUtility.UrlEncode(System.IO.Path.GetFileName(fname(i)), utf8enc)
            Dim del_url As String = get_blog_image_del_url(enccd)
            Dim url As String = get_blog_image_url(enccd, blog_name)
            Dim fdate As Date
            Dim fsize As Long
            ' The first existence check is sent without cookies. A name that does not answer as
            ' existing is reported and its result stays False.
            If ExistsImage(url, Nothing, fsize, fdate) Then
                ' The delete response is ignored. The outcome is confirmed by checking the image
                ' URL again with the session cookies: no longer getting a 200, or a 304 at its own
                ' URL, counts as deleted.
                HttpGet(del_url, cc) '削除
                If (ExistsImage(url, cc, fsize, fdate)) Then
                    '削除できていない
                    retmsg = "(x)" + enccd + "は削除できませんでした"
                Else
                    'また、はね飛ばされた→削除完了
                    result(i) = True
                    retmsg = "(o)" + enccd + "を削除しました"
                End If
            Else
                retmsg = "(x)" + enccd + "は存在しないため削除できません"
            End If
            ' One message per file, showing the URL-encoded name.
            If _p_frm IsNot Nothing Then
                _p_frm.disp_message(retmsg)
            End If
        Next
        Return result
    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : 現在の画像情報を取得する
    '' 返り値    : 空文字=取得OK、それ以外＝エラーメッセージ
    '' 引数      : BlogInfo(out)  取得した情報を返すリスト
    '' 備考      : 本関数内でログインする
    Public Function get_blog_image_info(ByRef BlogInfo As List(Of ImageInfo)) As String
        Dim retmsg As String = ""
        'ログインする
        Dim cc As CookieContainer = New CookieContainer()

        ' Login failure returns the message before BlogInfo is cleared, so the caller's list keeps
        ' its previous contents.
        If Login(id, password, cc) = False Then
            retmsg = "ログインできませんでした"
            Return retmsg
        End If
        'ログインして画像情報取得はじまり
        Dim imglist As String() = disp_img_list(cc)
        ' After a successful login the list is cleared even when no images are found. An empty
        ' return still means success.
        BlogInfo.Clear()
        If imglist Is Nothing Then
            Return retmsg
        End If
        For i As Integer = 0 To imglist.GetUpperBound(0)
            Dim utf8enc As Encoding = System.Text.Encoding.GetEncoding("utf-8")
            Dim s() As String
            s = Split(imglist(i), ",")
            ' Entries from disp_img_list have the form "name,size,cell". s(1) becomes fsize
            ' through CInt and s(2) is parsed as a date, and entries with fewer than three fields
            ' are skipped. A non-numeric size or an unparsable date throws.
            If s.Length >= 3 Then
                Dim enccd As String = System.Web.HttpUtility.UrlEncode(System.IO.Path.GetFileName(s(0)), utf8enc)
                Dim url As String = get_blog_image_url(enccd, blog_name)
                Dim img_info As ImageInfo = Nothing
                img_info.url = url
                img_info.fname = s(0)
                img_info.fsize = CInt(s(1))
                img_info.fdate = DateTime.Parse(s(2))

                BlogInfo.Add(img_info)
            End If
        Next
        Return retmsg
    End Function

    ''--------------------------------------------------------------------------------
    '' 機能      : 画像のアップロード
    Public Function main_upload(ByRef fname() As String, ByRef cc As CookieContainer) As String
        Dim retmsg As String = ""
        ' cc is ByRef: when the caller passes Nothing, a new logged-in container is handed back
        ' for reuse. It is set back to Nothing if the login fails.
        If cc Is Nothing Then
            cc = New CookieContainer()
            If Login(id, password, cc) = False Then
                retmsg = "サーバーにログインできませんでした"
                cc = Nothing
                Return retmsg
            End If
        End If

        'ファイルを1個ずつアップしてゆく
        Dim i, j As Integer
        For i = 0 To fname.GetUpperBound(0)

            ' The progress form shows the 1-based position and the name of the current file.
            _p_frm.frmProgress.no = i + 1
            _p_frm.frmProgress.fname = System.IO.Path.GetFileName(fname(i))
            _p_frm.frmProgress.Refresh()

            ' Each file is sent in its own request. The one-element array is padded with empty
            ' paths up to DF_MAX_UPLOAD_FILE slots, which upload_image sends as empty file parts;
            ' with a limit of 3, {path} becomes {path, "", ""}.
            Dim attachs As String() = {fname(i)}
            If attachs.Length < DF_MAX_UPLOAD_FILE Then
                Dim sv As Integer = attachs.Length
                ReDim Preserve attachs(DF_MAX_UPLOAD_FILE - 1)
                For j = sv To attachs.GetUpperBound(0)
                    attachs(j) = ""
                Next
            End If

            ' i + 1 and fname.Length form the "(n/total)" prefix of upload_image's messages.
            ' Messages accumulate, so the first non-empty one stops the loop and is returned.
            retmsg = retmsg + upload_image(attachs, cc, i + 1, fname.Length, flag_rewrite)
            If retmsg <> "" Then
                Exit For
            End If
            If (_p_frm IsNot Nothing) Then
                _p_frm.disp_message("(" + CStr(i + 1) + "/" + CStr(fname.Length) + ")" + _
                                    System.IO.Path.GetFileName(attachs(0)) + "...転送完了")
            End If
        Next

        Return retmsg

    End Function

End Class
