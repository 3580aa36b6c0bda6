' Holds the application's shared enums, constants and global settings, plus the entry point. Main
' quits if another process with the same name is running. Otherwise it shows the splash dialog
' modally, records the current directory in ApplicationPath, and runs the top form with
' enable_save_button cleared until the message loop ends.
Imports System.IO
Imports System.Web

Public Module Module1

	Public Enum ENUM_TRANSFER_DIRECTION
		upload = 0
		download = 1
	End Enum
	Public Enum ENUM_IMAGE_ROTATION
		r0 = 0
		r90 = 1
		r180 = 2
		r270 = 3
	End Enum
	Public Enum ENUM_UPLOAD_MODE
		none = 0
		compress = 1
		small = 2
	End Enum
	Public Enum ENUM_APPEND_MODE
		append = 0
		clear = 1
	End Enum

	Public Structure ImageInfo
		Dim url As String
		Dim fname As String
		Dim fsize As Long
		Dim fdate As DateTime
		Dim width As Integer
		Dim height As Integer
	End Structure

	Public Const DF_UPLOAD_SIZE As Integer = 5000
	Public Const DF_JPEG_QUALITY As Integer = 75
	Public Const DF_SMALL_WIDTH As Integer = 350
	Public Const DF_WORK_PATH As String = "picapupu_work"
	Public Const DF_GET_REQUEST_TIMEOUT As Integer = 30000
	Public ApplicationPath As String = ""
	Public ApplicationName As String = "picapupu"
	Public ApplicationNameEN As String = "picapupu"
	Public ApplicationNameJA As String = "写真あっぷっぷ"
	Public ApplicationCopyright As String = "Copyright(C)2009 Example Works,INC"
	Public ApplicationVersion As String = "0.02"
	Public ApplicationWorkPath As String = ""
	Public DF_MAX_UPLOAD_FILE As Integer = 5
	Public DF_URL_BLOG As String = "http://[BLOG_NAME].blog.example/"
	Public DF_URL_USR As String = "http://blog.example/usr/"
	Public DF_URL_ADMIN As String = "http://blog.example/admin/"

	Public enable_save_button As Boolean = True

	Sub Main()
		Dim plist() As Process = _
		System.Diagnostics.Process.GetProcessesByName( _
			System.Diagnostics.Process.GetCurrentProcess.ProcessName)
		' GetProcessesByName also returns this process, so UBound above 0 means at least two
		' instances exist, and this one exits before showing any window.
		If UBound(plist) > 0 Then
			Exit Sub
		End If

		'splash
		Dim frm_splash As New FrmSplash
		frm_splash.StartPosition = FormStartPosition.CenterScreen
		frm_splash.ShowDialog()

		'get pwd
		ApplicationPath = System.IO.Directory.GetCurrentDirectory

		'top form
		enable_save_button = False
		Dim frm_top As FrmTop = New FrmTop
		' Application.Run blocks until the top form closes, so the flag stays False for the form's
		' whole lifetime.
		Application.Run(frm_top)
		enable_save_button = True

	End Sub

End Module
