Public Class FrmSplash

    Private Sub FrmSplash_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblName.Text = ApplicationNameJA
        lblVersion.Text = "Version " + ApplicationVersion
        lblCopyright.Text = ApplicationCopyright
        Timer1.Start()
    End Sub

    'しばらくたつか、クリックされたら閉じる
    Private Sub FrmSplash_End(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles Timer1.Tick, MyBase.Click, lblName.Click, lblVersion.Click, lblCopyright.Click
        Timer1.Stop()
        Me.Close()
    End Sub
End Class
