Imports System.IO

Public Class IniTests

    <Fact>
    Public Sub IniValuesGoThroughTheKernel32StandIn()
        ' A new random file name, so no earlier ini file exists.
        Dim fname As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".ini")
        Dim saved As New Hashtable
        saved("account.id.str") = "taro"
        saved("account.blog_name.str") = "写真ブログ"
        saved("account.blog_id.int") = 12
        saved("image.rewrite.bool") = True
        Assert.True(write_ini_file(fname, saved))
        ' The second write changes two values, and reading back must give the later ones.
        saved("account.id.str") = "jiro"
        saved("image.rewrite.bool") = False
        Assert.True(write_ini_file(fname, saved))

        Dim keys As String() = {"account.id.str", "account.blog_name.str", "account.blog_id.int",
                                "image.rewrite.bool", "image.upload_size.int"}
        Dim ht As New Hashtable
        ' This key is preset and absent from the file, so read_ini_file must leave 500 in place.
        ht("image.upload_size.int") = 500
        Assert.True(read_ini_file(fname, keys, ht))
        Assert.Equal("jiro", ht("account.id.str"))
        Assert.Equal("写真ブログ", ht("account.blog_name.str"))
        Assert.Equal(12, ht("account.blog_id.int"))
        Assert.Equal(False, ht("image.rewrite.bool"))
        Assert.Equal(500, ht("image.upload_size.int"))
        Assert.Equal(12, read_ini_int(fname, "account.blog_id.int"))
        Assert.Equal("jiro", read_ini_str(fname, "account.id.str"))
        ' A key that is not in the file reads as an empty string.
        Assert.Equal("", read_ini_str(fname, "account.none.str"))
        File.Delete(fname)

        ' Once the file is deleted, read_ini_file returns False and read_ini_int gives 0.
        Assert.False(read_ini_file(fname, keys, ht))
        Assert.Equal(0, read_ini_int(fname, "account.blog_id.int"))
    End Sub

    <Fact>
    Public Sub TheMainWindowKeepsItsSettingsInTheIniFile()
        ' Redirects ini_path to an empty folder; the path is cleared to an empty string at the
        ' end.
        ApplicationPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(ApplicationPath)
        Dim frm As New FrmTop
        ' Show runs Load, and with no ini file yet the upload size is the DF_UPLOAD_SIZE preset.
        frm.Show()
        Assert.Equal(DF_UPLOAD_SIZE, frm.numUploadSize.Value)
        frm.txtId.Text = "taro"
        frm.numUploadSize.Value = 300
        frm.chkRewrite.Checked = True
        ' Close fires FormClosed, which saves the fields for the second window to load.
        frm.Close()

        Dim again As New FrmTop
        again.Show()
        Assert.Equal("taro", again.txtId.Text)
        Assert.Equal(300, again.numUploadSize.Value)
        Assert.True(again.chkRewrite.Checked)
        again.Dispose()
        Directory.Delete(ApplicationPath, True)
        ApplicationPath = ""
    End Sub
End Class
