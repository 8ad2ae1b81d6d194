' Creates and checks MD5 digest files for files in the Far panel or named through the plugin's
' command prefix. For an ordinary file, ProcessMd5 writes its lowercase hex MD5 to the same name
' plus ".md5dig" and copies it to the clipboard. For a ".md5dig" file, it strips that extension,
' rehashes the original and reports whether the stored text matches. With no name, it walks the
' selected panel items, or the current item when none is selected, skipping folders.
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports SHPCE.Net
Imports Far.Net

Public Class Md5Checker
	Inherits FarNetPlugin

	Private md5digExt As String = ".md5dig"

	''' <summary>
	''' Kept in a field so the same delegate registered in RegisterPrefixes can later be passed to
	''' UnregisterPrefix.
	''' </summary>
	Private hPrefixHandler As HandlerWithOneArg = New HandlerWithOneArg(AddressOf ProcessMd5)

	Sub New()
		MyBase.bForPanel = True
		Me.bForPluginsMenu = True

		Me.sName = "Md5.net-checksum!+"
		Me.sPrefix = "md5n"

	End Sub

	Protected Sub ProcessMd5(ByVal FileName As String)
		If FileName <> "" Then

			' Anchored at the end so only the trailing extension is removed, e.g. "a.txt.md5dig"
			' becomes "a.txt".
			Dim md5regex As New Regex(md5digExt & "$")
			Dim md5sum As String
			Dim md5digFileName As String
			Dim currentFile As FileInfo = New FileInfo(FileName)

			If currentFile.Exists = True Then

				If currentFile.Extension = md5digExt Then
					Dim originalFileName As String
					originalFileName = md5regex.Replace(FileName, "")
					Dim originalFile As FileInfo = New FileInfo(originalFileName)
					If originalFile.Exists = True Then
						Dim md5digest As String
						Dim md5sumOriginal As String

						'Get digest
						Dim sr As StreamReader = New StreamReader(currentFile.FullName, System.Text.Encoding.ASCII)
						' Lowercased to match md5File's "x2" output; the whole file text is
						' compared, so any trailing newline or extra text makes the test report
						' failure.
						md5digest = sr.ReadToEnd.ToLower
						sr.Close()


						If md5digest <> "" Then
							md5sumOriginal = md5File(originalFile.FullName)
							oFar.Msg("Test for file [" & originalFileName & "] " & IIf(md5digest = md5sumOriginal, "successful", "failed"), "md5.NET")
						Else
							oFar.Msg("File [" + FileName & "] contains no digest", "md5.NET")
						End If
					Else
						oFar.Msg("File [" & originalFileName & "] not found", "md5.NET")
					End If

				Else

					'Create file
					md5digFileName = FileName & md5digExt
					md5sum = md5File(FileName)
					' An empty result means md5File failed and has already shown any error, so no
					' digest file is written.
					If md5sum = "" Then Exit Sub
					Dim sw As StreamWriter = New StreamWriter(md5digFileName, False)
					Try
						sw.Write(md5sum)
						sw.Close()
						oFar.Msg("File [" & md5digFileName & "] created", "md5.NET")

						oFar.Clipboard = md5sum
					Catch ex As Exception
						oFar.Msg(ex.Message, "md5.NET: Error")
					End Try

				End If

			Else
				oFar.Msg("File [" & FileName & "] not found", "md5.NET")
			End If

		Else
			' An empty name, as from the prefix with no argument, falls back to the panel's
			' selection.
			ProcessMd5()
		End If

	End Sub

	Protected Sub ProcessMd5()
		' Size acts as a Boolean here: any nonzero count means items are selected.
		If oFar.Panel.Selected.Size Then
			Dim i As Integer
			Dim longName As String

			For i = 0 To oFar.Panel.Selected.Size - 1
				If Not oFar.Panel.Selected.Item(i).IsFolder Then
					longName = GetLongName(oFar.Panel.Selected.Item(i))
					If longName <> "" Then
						ProcessMd5(longName)
					End If
				End If
			Next

		Else
			If Not oFar.Panel.Current.IsFolder Then
				Dim longName As String
				longName = GetLongName(oFar.Panel.Current)
				If longName <> "" Then
					ProcessMd5(longName)
				End If
			End If

		End If

	End Sub

	Public Function md5File(ByVal filename As String) As String
		Dim fi As FileInfo = New FileInfo(filename)
		If fi.Exists = True Then
			Dim md5provider As New MD5CryptoServiceProvider
			Dim stream As System.IO.Stream = Nothing
			Try
				stream = New FileStream(filename, FileMode.Open, FileAccess.Read)

				Dim hash() As Byte = md5provider.ComputeHash(stream)

				Dim md5sum As String = ""
				Dim i As Integer
				For i = 0 To (hash.Length - 1) 'convert the byte array to a string
					' "x2" gives two lowercase hex digits per byte, so the 16-byte MD5 becomes 32
					' characters; byte 10 becomes "0a".
					md5sum += hash(i).ToString("x2")
				Next i
				Return md5sum
			Catch ex As Exception
				oFar.Msg(ex.Message, "md5.NET")
				Return ""
			Finally
				' Runs on both the success and error paths, so the file handle is released either
				' way.
				If Not stream Is Nothing Then
					stream.Close()
				End If
			End Try
		Else
			Return ""
		End If

	End Function

	Public Overrides Sub OnOpenItem(ByVal anItem As [Object], ByVal From As Integer)
		ProcessMd5()
	End Sub

	Public Overrides Sub RegisterPrefixes()
		oFar.RegisterPrefix(Me.sPrefix, hPrefixHandler)
	End Sub

	Public Overrides Sub UnRegisterPrefixes()
		If Not hPrefixHandler Is Nothing Then
			oFar.UnregisterPrefix(hPrefixHandler)
		End If
	End Sub

End Class
