' Shared helpers for file cleanup and listing, the clipboard, opening folders, loading bitmaps,
' INI settings, mail header encoding, CRAM-MD5 replies and a key check. INI settings go through
' the Win32 profile functions. They travel in a Hashtable keyed by "section.name.type" strings,
' where type is int, str or bool, and read_ini_int and read_ini_str wrap read_ini_file for one
' key. Several helpers swallow exceptions and report only through return values.
Imports System.Text
Imports System.Drawing
Imports System.Web
Imports System.IO
Imports System.Security.Cryptography

Module lib_common

	'////////////////////////////////////////////////////////////////////////////////
	' win32api
	Public Declare Auto Function GetPrivateProfileString Lib "KERNEL32.DLL" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
	Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
	Public Declare Auto Function GetPrivateProfileInt Lib "KERNEL32.DLL" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer

	'ファイル操作系
	Public Function delete_file_from_path(ByVal path As String, ByVal pattern As String, Optional ByVal parent As Boolean = False, Optional ByVal check As Boolean = False, Optional ByVal offset As Integer = 0) As Integer

		' Counts every file matching pattern here and in all subfolders, deleting each one unless
		' check is True, which makes a dry-run count. Files that fail to delete still count.
		' Emptied folders are removed too, except the starting folder when parent is True.
		Dim dirs As String()
		Dim files As String()
		Dim dir As String
		Dim file As String
		Dim rval As Integer = 0

		files = IO.Directory.GetFiles(path, pattern)
		For Each file In files

			rval += 1
			Try
				If check = False Then
					IO.File.Delete(file)
				End If
			Catch ex As Exception
			End Try

		Next

		' GetFileSystemEntries sees both files and folders, so the folder counts as empty only
		' when the file pass left nothing behind.
		dirs = IO.Directory.GetFileSystemEntries(path)
		If dirs.Length = 0 Then
			If parent = False Then
				Try
					If check = False Then
						IO.Directory.Delete(path)
					End If
				Catch ex As Exception
				End Try
			End If
		Else
			dirs = IO.Directory.GetDirectories(path)
			For Each dir In dirs
				' Subfolders are always visited with parent False so they can be removed once
				' empty; their counts add to this folder's total.
				rval += delete_file_from_path(dir, pattern, False, check, rval + offset)
			Next

			' Checked again after recursion, because removing subfolders may have emptied this
			' one.
			If (parent = False And IO.Directory.GetFileSystemEntries(path).Length = 0) Then
				Try
					If check = False Then
						IO.Directory.Delete(path)
					End If
				Catch ex As Exception
				End Try
			End If
		End If

		Return rval
	End Function

	'クリップボードにコピー
	Public Function send_clipboard(ByVal data As DataObject, ByRef message As String, Optional ByVal flag As Boolean = False) As Boolean

		' On failure this returns False and puts the exception text into message; on success
		' message is left as it was. With flag True, SetDataObject keeps the data on the clipboard
		' after the program exits.
		Dim rval As Boolean = True

		Try
			Clipboard.SetDataObject(data, flag)
		Catch ex As Exception
			rval = False
			message = ex.Message
		End Try

		Return rval
	End Function

	'フォルダオープン
	Public Sub open_folder(ByVal path As String)
		' Empty or missing paths are silently ignored; Process.Start on a folder opens it in the
		' shell, and any error is swallowed.
		If path = "" Then
			Exit Sub
		End If
		If IO.Directory.Exists(path) = False Then
			Exit Sub
		End If

		Try
			Process.Start(path)
		Catch ex As Exception
		End Try

	End Sub

	'bool>int
	Public Function bool2int(ByVal flag As Boolean) As Integer
		Dim rval As Integer = 0

		If flag = True Then
			rval = 1
		End If

		Return rval
	End Function

	'int>bool
	Public Function int2bool(ByVal v As Integer) As Boolean
		Dim rval As Boolean = False

		If v <> 0 Then
			rval = True
		End If

		Return rval
	End Function

	'画像配列の初期化
	Public Function init_bmp(ByVal sum As Integer) As Bitmap()
		Dim rval As Bitmap()
		Dim i As Integer

		ReDim rval(0 To sum - 1)
		For i = 0 To sum - 1
			rval(i) = Nothing
		Next
		Return rval
	End Function

	'文字列配列の初期化
	Public Function init_str(ByVal sum As Integer) As String()
		Dim rval As String()
		Dim i As Integer

		ReDim rval(0 To sum - 1)
		For i = 0 To sum - 1
			rval(i) = ""
		Next
		Return rval
	End Function

	'画像ファイルの読み込み
	Public Function read_bmp(ByVal fname As String) As Bitmap
		' Nothing here catches errors, so a missing or non-image file raises to the caller.
		Dim tmp As New System.IO.FileStream(fname, IO.FileMode.Open, IO.FileAccess.Read)
		'画像は読み込んだストリームを使い続けるので、メモリに写してファイルだけ閉じる
		Dim mem As New System.IO.MemoryStream()
		tmp.CopyTo(mem)
		tmp.Close()
		Dim rval As Bitmap = Image.FromStream(mem)
		Return rval
	End Function

	'ini save
	Public Function write_ini_file(ByVal fname As String, ByVal ht As Hashtable) As Boolean
		' Returns True as soon as any key has at least three dot-separated parts, even if the
		' write then fails. Example: key "view.rotate.int" with value 2 writes rotate=2 under
		' [view].
		Dim rval As Boolean = False
		Dim len As Integer
		Dim delim As String
		Dim key As String
		Dim parts As String()
		Dim sect As String
		Dim name As String
		Dim type As String
		Dim v As Object

		If ht Is Nothing Then
			Exit Function
		End If

		If ht.Count <= 0 Then
			Exit Function
		End If

		'save
		For Each key In ht.Keys

			delim = "."
			parts = Split(key, delim)
			len = parts.Length
			If len < 3 Then
				Continue For
			End If

			rval = True

			sect = parts(0)
			name = parts(1)
			type = parts(2)

			Try
				If type = "bool" Then
					' Booleans are stored as 1 or 0, so read_ini_file's bool branch can read them
					' back with GetPrivateProfileInt.
					If CBool(ht(key)) Then
						v = 1
					Else
						v = 0
					End If
				Else
					v = ht(key)
				End If

				len = WritePrivateProfileString(sect, name, CStr(v), fname)
			Catch ex As Exception
			End Try

		Next

		Return rval
	End Function

	'ini read by int
	Public Function read_ini_int(ByVal fname As String, ByVal str As String) As Integer
		' With an empty table the INI default is 0, so a missing file or a missing entry both give
		' 0.
		Dim tmp As New Hashtable
		Dim key() As String = {str}
		If read_ini_file(fname, key, tmp) = False Then
			Return 0
		End If

		Return CInt(tmp(str))
	End Function

	'ini read by str
	Public Function read_ini_str(ByVal fname As String, ByVal str As String) As String
		Dim tmp As New Hashtable
		Dim key() As String = {str}
		If read_ini_file(fname, key, tmp) = False Then
			Return ""
		End If

		Return CStr(tmp(str))
	End Function

	'ini read all
	Public Function read_ini_file(ByVal fname As String, ByVal key() As String, ByRef ht As Hashtable) As Boolean
		' Values already in ht act as defaults: each key is read from the file, falls back to its
		' ht value, and the result overwrites that entry. Returns False only for an empty key list
		' or a missing file. Keys with fewer than three parts or an unknown type leave ht
		' unchanged.
		If key Is Nothing Then
			Return False
		End If

		If key.Length <= 0 Then
			Return False
		End If

		If ht Is Nothing Then
			ht = New Hashtable
		End If

		If IO.File.Exists(fname) = False Then
			Return False
		End If

		' One 65536-character buffer is reused for every string read, and longer values are cut to
		' fit it.
		Dim bufSize As Integer = 65536
		Dim len As Integer
		Dim buf As StringBuilder

		len = 0
		buf = New StringBuilder
		buf.Capacity = bufSize

		Dim i As Integer
		Dim v As Object

		'read
		For i = 0 To key.Length - 1

			Dim delim As String
			Dim fkey As String
			Dim parts() As String
			Dim section As String
			Dim name As String
			Dim type As String

			fkey = key(i)
			delim = "."
			parts = Split(fkey, delim)
			If parts.Length < 3 Then
				Continue For
			End If
			section = parts(0)
			name = parts(1)
			type = parts(2)

			v = Nothing
			If type = "int" Then
				Dim value As Integer = 0
				If ht.Contains(fkey) Then
					value = CInt(ht(fkey))
				End If
				v = GetPrivateProfileInt(section, name, value, fname)

			ElseIf type = "str" Then
				Dim value As String = ""
				If ht.Contains(fkey) Then
					value = CStr(ht(fkey))
				End If
				' Example: ht holds "user.name.str" = "guest" and the file lacks that key, so buf
				' receives "guest".
				len = GetPrivateProfileString(section, name, value, buf, buf.Capacity, fname)
				v = buf.ToString

			ElseIf type = "bool" Then
				Dim value As Integer = 0
				If ht.Contains(fkey) Then
					If CBool(ht(fkey)) Then
						value = 1
					End If
				End If
				v = GetPrivateProfileInt(section, name, value, fname)
				' Any nonzero integer counts as True, so a stored 2 reads back as True.
				If CInt(v) <> 0 Then
					v = True
				Else
					v = False
				End If
			End If

			If v IsNot Nothing Then
				If ht.ContainsKey(key(i)) Then
					ht(key(i)) = v
				Else
					ht.Add(key(i), v)
				End If
			End If
		Next

		Return True
	End Function

	'ヘッダエンコード
	Public Function EncodeMailHeader(ByVal str As String, ByVal enc As System.Text.Encoding) As String
		' Builds a MIME B-encoded word from str's bytes in enc; UTF-8 "abc" gives
		' =?utf-8?B?YWJj?=.
		Dim s As String = Convert.ToBase64String(enc.GetBytes(str))
		s = String.Format("=?{0}?B?{1}?=", enc.BodyName, s)
		Return s
	End Function

	'md5
	Public Function AuthenticateCRAM_MD5(ByVal challenge As String, ByVal user As String, ByVal pass As String) As String
		'CRAM-MD5で応答部分を作成する関数
		Dim hmac As New HMACMD5(System.Text.Encoding.ASCII.GetBytes(pass))
		' The Base64 challenge is decoded and run through HMAC-MD5 keyed with the ASCII password.
		' The digest becomes 32 lowercase hex digits, and the reply is the Base64 of "user
		' digest". An invalid challenge throws inside the Try, so the result is the empty string.
		Dim rval As String = ""
		Dim cc As Byte()
		Try
			cc = Convert.FromBase64String(challenge)
			Dim hash As Byte() = hmac.ComputeHash(cc)
			Dim md5 As String
			md5 = ""
			Dim b As Byte
			For Each b In hash
				md5 += b.ToString("x02")
			Next

			rval = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(String.Format("{0} {1}", user, md5)))
		Catch ex As Exception
		End Try

		Return rval
	End Function

	''' <summary>
	''' Returns sorted matches in path, then, when flag is True, each subfolder's results in turn.
	''' Sorting applies only within each folder. Returns Nothing for a missing folder or when
	''' nothing matches anywhere.
	''' </summary>
	Public Function get_fname_from_path(ByVal path As String, ByVal pattern As String, ByVal flag As Boolean) As String()

		If IO.Directory.Exists(path) = False Then
			Return Nothing
		End If

		Dim dirs As String()
		Dim files As String()
		Dim dir As String
		Dim file As String
		Dim cnt As Integer = 0
		Dim sum As Integer = 10000
		Dim i As Integer

		' Room for 10001 names is reserved and grown in steps of 1000, then trimmed to cnt, so
		' Array.Sort sees no empty slots.
		ReDim files(0 To sum)

		For Each file In IO.Directory.GetFiles(path, pattern)
			If cnt >= sum Then
				sum += 1000
				ReDim Preserve files(0 To sum)
			End If

			files(cnt) = file
			cnt += 1

		Next
		If cnt > 0 Then
			ReDim Preserve files(0 To cnt - 1)
			Array.Sort(files)
		Else
			files = Nothing
		End If

		If flag Then
			dirs = IO.Directory.GetDirectories(path)
			For Each dir In dirs
				Dim sub_files As String()

				sub_files = get_fname_from_path(dir, pattern, flag)
				If sub_files IsNot Nothing Then
					If sub_files.Length > 0 Then
						If files Is Nothing Then
							i = 0
						Else
							i = files.Length
						End If
						' When this folder had no matches, i is 0 and the array is created fresh
						' from the subfolder list.
						ReDim Preserve files(0 To i + sub_files.Length - 1)
						Array.Copy(sub_files, 0, files, i, sub_files.Length)
					End If
				End If
			Next
		End If

		Return files
	End Function

	'シリアルキー済み
	Public Function check_key(ByVal key As String) As Boolean

		' Only 10-character keys are considered. The key's ASCII bytes are MD5-hashed, written as
		' lowercase hex without BitConverter's dashes, and compared with the stored digest in
		' pass.
		If key.Length <> 10 Then
			Return False
		End If

		Dim pass As String

		pass = "1cea051faeb40ac1ae1331f5b499ca87"
		Dim md5 As New MD5CryptoServiceProvider()
		Dim baseValue As Byte() = System.Text.Encoding.ASCII.GetBytes(key)
		Dim baseHash As Byte() = md5.ComputeHash(baseValue)
		Dim baseHS As String = System.BitConverter.ToString(baseHash)
		baseHS = baseHS.ToLower()
		baseHS = baseHS.Replace("-", "")

		If baseHS = pass Then
			Return True
		End If

		Return False
	End Function

End Module
