Imports System.IO
Imports System.Text

Public Class LibCommonTests

    <Fact>
    Public Sub CramMd5AnswersTheRfc2195Example()
        ' A fixed challenge, user and secret with a known answer; input that is not Base64 must
        ' give an empty string.
        Dim challenge As String = "PDE4OTYuNjk3MTcwOTUyQHBvc3RvZmZpY2UucmVzdG9uLm1jaS5uZXQ+"
        Assert.Equal("dGltIGI5MTNhNjAyYzdlZGE3YTQ5NWI0ZTZlNzMzNGQzODkw",
                     AuthenticateCRAM_MD5(challenge, "tim", "tanstaaftanstaaf"))
        Assert.Equal("", AuthenticateCRAM_MD5("not base64!", "tim", "tanstaaftanstaaf"))
    End Sub

    <Fact>
    Public Sub EncodeMailHeaderGivesABase64EncodedWord()
        ' An encoded word in the RFC 2047 form: the charset, B for Base64, then the encoded text.
        Assert.Equal("=?utf-8?B?44OG44K544OI?=", EncodeMailHeader("テスト", Encoding.UTF8))
    End Sub

    <Fact>
    Public Sub CheckKeyRefusesAWrongKeyAndAnotherLength()
        ' Neither a 10-character key nor a 3-character key is accepted.
        Assert.False(check_key("0123456789"))
        Assert.False(check_key("abc"))
    End Sub

    <Fact>
    Public Sub FileHelpersListAndDeleteAFolderTree()
        Dim top As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim subdir As String = Path.Combine(top, "sub")
        Directory.CreateDirectory(subdir)
        For Each f As String In {Path.Combine(top, "b.jpg"), Path.Combine(top, "a.jpg"),
                                 Path.Combine(top, "note.txt"), Path.Combine(subdir, "c.jpg")}
            File.WriteAllText(f, "x")
        Next

        ' a.jpg must come before b.jpg even though b.jpg was written first; note.txt and the
        ' subfolder are left out when not recursing.
        Assert.Equal({Path.Combine(top, "a.jpg"), Path.Combine(top, "b.jpg")}, get_fname_from_path(top, "*.jpg", False))
        Assert.Equal({Path.Combine(top, "a.jpg"), Path.Combine(top, "b.jpg"), Path.Combine(subdir, "c.jpg")},
                     get_fname_from_path(top, "*.jpg", True))
        ' A missing folder gives Nothing, not an empty array.
        Assert.Null(get_fname_from_path(Path.Combine(top, "none"), "*", True))

        ' With the fourth argument True the three jpgs stay in place: the next call still finds
        ' all three and deletes them along with the emptied subfolder.
        Assert.Equal(3, delete_file_from_path(top, "*.jpg", True, True))
        Assert.Equal(3, delete_file_from_path(top, "*.jpg", True))
        Assert.False(Directory.Exists(subdir))
        Assert.Equal({Path.Combine(top, "note.txt")}, Directory.GetFileSystemEntries(top))
        ' Deleting everything removes note.txt but keeps the top folder itself.
        Assert.Equal(1, delete_file_from_path(top, "*", True))
        Assert.True(Directory.Exists(top))
        Directory.Delete(top)
    End Sub
End Class
