''' <summary>
''' Shows the running transfer count and file name, taken from no and fname, whenever Refresh is
''' called.
''' </summary>
Public Class FrmProgress
    Public no As Integer = 0
    Public fname As String = ""

    '転送中のファイルの番号と名前を表示する
    Public Overrides Sub Refresh()
        lblNo.Text = CStr(no) + "件目"
        lblFname.Text = fname
        MyBase.Refresh()
    End Sub
End Class
