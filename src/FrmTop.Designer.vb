<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmTop
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblBlogId = New System.Windows.Forms.Label()
        Me.numBlogId = New System.Windows.Forms.NumericUpDown()
        Me.lblId = New System.Windows.Forms.Label()
        Me.txtId = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblBlogName = New System.Windows.Forms.Label()
        Me.txtBlogName = New System.Windows.Forms.TextBox()
        Me.chkRewrite = New System.Windows.Forms.CheckBox()
        Me.lblUploadSize = New System.Windows.Forms.Label()
        Me.numUploadSize = New System.Windows.Forms.NumericUpDown()
        Me.btnAccess = New System.Windows.Forms.Button()
        Me.lblPV = New System.Windows.Forms.Label()
        Me.txtAshiato = New System.Windows.Forms.TextBox()
        Me.lstFiles = New System.Windows.Forms.ListBox()
        Me.btnAddFiles = New System.Windows.Forms.Button()
        Me.btnUpload = New System.Windows.Forms.Button()
        Me.btnList = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnCopyUrl = New System.Windows.Forms.Button()
        Me.lvImages = New System.Windows.Forms.ListView()
        Me.txtMessage = New System.Windows.Forms.TextBox()
        Me.colName = New System.Windows.Forms.ColumnHeader()
        Me.colSize = New System.Windows.Forms.ColumnHeader()
        Me.colDate = New System.Windows.Forms.ColumnHeader()
        Me.colUrl = New System.Windows.Forms.ColumnHeader()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'lblBlogId
        '
        Me.lblBlogId.Location = New System.Drawing.Point(12, 15)
        Me.lblBlogId.Name = "lblBlogId"
        Me.lblBlogId.Size = New System.Drawing.Size(66, 20)
        Me.lblBlogId.Text = "地域ブログ"
        '
        'numBlogId
        '
        Me.numBlogId.Location = New System.Drawing.Point(80, 12)
        Me.numBlogId.Name = "numBlogId"
        Me.numBlogId.Size = New System.Drawing.Size(80, 23)
        Me.numBlogId.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        '
        'lblId
        '
        Me.lblId.Location = New System.Drawing.Point(180, 15)
        Me.lblId.Name = "lblId"
        Me.lblId.Size = New System.Drawing.Size(58, 20)
        Me.lblId.Text = "会員ID"
        '
        'txtId
        '
        Me.txtId.Location = New System.Drawing.Point(240, 12)
        Me.txtId.Name = "txtId"
        Me.txtId.Size = New System.Drawing.Size(120, 23)
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(380, 15)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(68, 20)
        Me.lblPassword.Text = "パスワード"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(450, 12)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(120, 23)
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        '
        'lblBlogName
        '
        Me.lblBlogName.Location = New System.Drawing.Point(12, 43)
        Me.lblBlogName.Name = "lblBlogName"
        Me.lblBlogName.Size = New System.Drawing.Size(66, 20)
        Me.lblBlogName.Text = "ブログ名"
        '
        'txtBlogName
        '
        Me.txtBlogName.Location = New System.Drawing.Point(80, 40)
        Me.txtBlogName.Name = "txtBlogName"
        Me.txtBlogName.Size = New System.Drawing.Size(180, 23)
        '
        'chkRewrite
        '
        Me.chkRewrite.Location = New System.Drawing.Point(280, 40)
        Me.chkRewrite.Name = "chkRewrite"
        Me.chkRewrite.Size = New System.Drawing.Size(90, 23)
        Me.chkRewrite.Text = "上書き"
        '
        'lblUploadSize
        '
        Me.lblUploadSize.Location = New System.Drawing.Point(380, 43)
        Me.lblUploadSize.Name = "lblUploadSize"
        Me.lblUploadSize.Size = New System.Drawing.Size(68, 20)
        Me.lblUploadSize.Text = "上限(KB)"
        '
        'numUploadSize
        '
        Me.numUploadSize.Location = New System.Drawing.Point(450, 40)
        Me.numUploadSize.Name = "numUploadSize"
        Me.numUploadSize.Size = New System.Drawing.Size(120, 23)
        Me.numUploadSize.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        '
        'btnAccess
        '
        Me.btnAccess.Location = New System.Drawing.Point(12, 70)
        Me.btnAccess.Name = "btnAccess"
        Me.btnAccess.Size = New System.Drawing.Size(100, 25)
        Me.btnAccess.Text = "アクセス解析"
        '
        'lblPV
        '
        Me.lblPV.Location = New System.Drawing.Point(120, 75)
        Me.lblPV.Name = "lblPV"
        Me.lblPV.Size = New System.Drawing.Size(200, 20)
        '
        'txtAshiato
        '
        Me.txtAshiato.Location = New System.Drawing.Point(12, 100)
        Me.txtAshiato.Name = "txtAshiato"
        Me.txtAshiato.Size = New System.Drawing.Size(300, 100)
        Me.txtAshiato.Multiline = True
        Me.txtAshiato.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        '
        'lstFiles
        '
        Me.lstFiles.Location = New System.Drawing.Point(328, 100)
        Me.lstFiles.Name = "lstFiles"
        Me.lstFiles.Size = New System.Drawing.Size(300, 100)
        Me.lstFiles.HorizontalScrollbar = True
        '
        'btnAddFiles
        '
        Me.btnAddFiles.Location = New System.Drawing.Point(328, 205)
        Me.btnAddFiles.Name = "btnAddFiles"
        Me.btnAddFiles.Size = New System.Drawing.Size(100, 25)
        Me.btnAddFiles.Text = "ファイル追加"
        '
        'btnUpload
        '
        Me.btnUpload.Location = New System.Drawing.Point(434, 205)
        Me.btnUpload.Name = "btnUpload"
        Me.btnUpload.Size = New System.Drawing.Size(100, 25)
        Me.btnUpload.Text = "アップロード"
        '
        'btnList
        '
        Me.btnList.Location = New System.Drawing.Point(12, 235)
        Me.btnList.Name = "btnList"
        Me.btnList.Size = New System.Drawing.Size(100, 25)
        Me.btnList.Text = "画像一覧"
        '
        'btnDelete
        '
        Me.btnDelete.Location = New System.Drawing.Point(118, 235)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(100, 25)
        Me.btnDelete.Text = "削除"
        '
        'btnCopyUrl
        '
        Me.btnCopyUrl.Location = New System.Drawing.Point(224, 235)
        Me.btnCopyUrl.Name = "btnCopyUrl"
        Me.btnCopyUrl.Size = New System.Drawing.Size(100, 25)
        Me.btnCopyUrl.Text = "URLコピー"
        '
        'lvImages
        '
        Me.lvImages.Location = New System.Drawing.Point(12, 265)
        Me.lvImages.Name = "lvImages"
        Me.lvImages.Size = New System.Drawing.Size(616, 180)
        Me.lvImages.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colName, Me.colSize, Me.colDate, Me.colUrl})
        Me.lvImages.FullRowSelect = True
        Me.lvImages.HideSelection = False
        Me.lvImages.View = System.Windows.Forms.View.Details
        '
        'txtMessage
        '
        Me.txtMessage.Location = New System.Drawing.Point(12, 455)
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.Size = New System.Drawing.Size(616, 130)
        Me.txtMessage.Multiline = True
        Me.txtMessage.ReadOnly = True
        Me.txtMessage.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        '
        'colName
        '
        Me.colName.Text = "ファイル名"
        Me.colName.Width = 180
        '
        'colSize
        '
        Me.colSize.Text = "サイズ(KB)"
        Me.colSize.Width = 80
        '
        'colDate
        '
        Me.colDate.Text = "日付"
        Me.colDate.Width = 120
        '
        'colUrl
        '
        Me.colUrl.Text = "URL"
        Me.colUrl.Width = 230
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "画像ファイル|*.jpg;*.jpeg;*.gif;*.png|すべてのファイル|*.*"
        Me.OpenFileDialog1.Multiselect = True
        '
        'FrmTop
        '
        Me.ClientSize = New System.Drawing.Size(640, 597)
        Me.Controls.Add(Me.lblBlogId)
        Me.Controls.Add(Me.numBlogId)
        Me.Controls.Add(Me.lblId)
        Me.Controls.Add(Me.txtId)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblBlogName)
        Me.Controls.Add(Me.txtBlogName)
        Me.Controls.Add(Me.chkRewrite)
        Me.Controls.Add(Me.lblUploadSize)
        Me.Controls.Add(Me.numUploadSize)
        Me.Controls.Add(Me.btnAccess)
        Me.Controls.Add(Me.lblPV)
        Me.Controls.Add(Me.txtAshiato)
        Me.Controls.Add(Me.lstFiles)
        Me.Controls.Add(Me.btnAddFiles)
        Me.Controls.Add(Me.btnUpload)
        Me.Controls.Add(Me.btnList)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.btnCopyUrl)
        Me.Controls.Add(Me.lvImages)
        Me.Controls.Add(Me.txtMessage)
        Me.Name = "FrmTop"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblBlogId As System.Windows.Forms.Label
    Friend WithEvents numBlogId As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblId As System.Windows.Forms.Label
    Friend WithEvents txtId As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblBlogName As System.Windows.Forms.Label
    Friend WithEvents txtBlogName As System.Windows.Forms.TextBox
    Friend WithEvents chkRewrite As System.Windows.Forms.CheckBox
    Friend WithEvents lblUploadSize As System.Windows.Forms.Label
    Friend WithEvents numUploadSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnAccess As System.Windows.Forms.Button
    Friend WithEvents lblPV As System.Windows.Forms.Label
    Friend WithEvents txtAshiato As System.Windows.Forms.TextBox
    Friend WithEvents lstFiles As System.Windows.Forms.ListBox
    Friend WithEvents btnAddFiles As System.Windows.Forms.Button
    Friend WithEvents btnUpload As System.Windows.Forms.Button
    Friend WithEvents btnList As System.Windows.Forms.Button
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnCopyUrl As System.Windows.Forms.Button
    Friend WithEvents lvImages As System.Windows.Forms.ListView
    Friend WithEvents txtMessage As System.Windows.Forms.TextBox
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colSize As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDate As System.Windows.Forms.ColumnHeader
    Friend WithEvents colUrl As System.Windows.Forms.ColumnHeader
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
End Class
