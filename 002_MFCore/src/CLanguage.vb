' Keeps one shared table that maps phrase keys to display text, filled from a text file of key =
' value lines and read back by key. f_ParseLanguage either loads new keys into that table or, in
' test mode, checks a file against the keys already loaded without changing the table. A test is
' therefore only meaningful after a normal load. Failures come back as a False result plus a
' message in the ByRef error string.
Imports System.IO

Public Class CLanguage

	''' <summary>
	''' Shared by every caller. Keys are case-sensitive, and the first value loaded for a key wins.
	''' </summary>
	Private Shared m_Phrases As New Dictionary(Of String, String)

	''' <summary>
	''' A missing key does not throw. The returned text names the key instead, so a missing "title"
	''' shows "Unknown key: title".
	''' </summary>
	Public Shared Function f_GetPhrase(ByVal key As String) As String
		If m_Phrases.ContainsKey(key) Then
			Return m_Phrases.Item(key)
		End If
		Return "Unknown key: " & key
	End Function

	''' <summary>
	''' With testOnly False, it adds unseen keys to the table. With testOnly True, it only counts
	''' file keys that the table already has.
	''' </summary>
	Public Shared Function f_ParseLanguage(ByVal sFileName As String, ByRef sError As String, ByVal testOnly As Boolean) As Boolean

		Dim bResult As Boolean = True

		If sFileName Is Nothing Then
			sError = "No file name specified"
			Return False
		End If

		Dim fiFile As New FileInfo(sFileName)
		If fiFile Is Nothing Then
			sError = "Invalid file name specified"
			Return False
		End If

		If Not File.Exists(sFileName) Then
			sError = "File does not exist"
			Return False
		End If

		Dim iPos As Integer
		Dim reader As StreamReader = Nothing
		Dim iCheckCount As Integer

		Try
			'Try to open the file for reading
			reader = New StreamReader(sFileName)

			Dim sCurrLine As String = reader.ReadLine
			Dim sKey As String
			Dim sValue As String

			'File IO
			Do Until sCurrLine Is Nothing

				'Parse lines in the file
				If sCurrLine IsNot Nothing Then

					' Lines with no "=" are skipped. The split happens at the first "=", so a
					' value may itself contain "=".
					If sCurrLine.IndexOf("=") <> -1 Then

						'Read name and value
						iPos = sCurrLine.IndexOf("=")
						sKey = sCurrLine.Substring(0, iPos).Trim
						iPos += 1
						' The value is trimmed of spaces and then of surrounding quotes, so
						' greeting = "Hello" stores key greeting with value Hello.
						sValue = sCurrLine.Substring(iPos, sCurrLine.Length - iPos).Trim.Trim(New Char() {""""c})

						' An unknown key aborts the test through the exception, and the catch
						' block keeps this message.
						If testOnly Then 'make sure this key exists in the current system
							If Not m_Phrases.ContainsKey(sKey) Then
								sError = "Invalid language key"
								Throw New Exception
							Else
								iCheckCount += 1
							End If
						Else 'normal loading
							' A repeated key keeps its first value and only raises a console
							' warning.
							If Not m_Phrases.ContainsKey(sKey) Then
								m_Phrases.Add(sKey, sValue)
							Else
								'log warning: duplicated language key
								UTILITY.ConsoleMessage("Duplicated language key: " & sKey, EConsoleMessageType.Warning)
							End If
						End If

					End If

				End If

				'Next line
				sCurrLine = reader.ReadLine()
			Loop
		Catch ex As System.Exception
			bResult = False
			' This generic text is used only if no earlier step set a message.
			If sError = "" Then sError = "File is corrupt"
		Finally
			If reader IsNot Nothing Then reader.Close()
		End Try

		' With 10 loaded phrases, a test file holding 8 known keys gives "2 phrase(s) are
		' missing", and one holding 12 gives "2 phrase(s) are duplicated".
		If testOnly = True And bResult And iCheckCount <> m_Phrases.Count Then
			bResult = False
			Dim difference As Integer = m_Phrases.Count - iCheckCount
			If difference < 0 Then
				sError = 0 - difference & " phrase(s) are duplicated"
			Else
				sError = difference & " phrase(s) are missing"
			End If
		End If

		Return bResult

	End Function

End Class
