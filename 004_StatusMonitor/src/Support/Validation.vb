' Validates and normalises entered network and mail values. Most character checks match one
' regular expression against the whole string and return False if matching throws, while
' HasToolCharsOnly instead searches for forbidden characters. ValidNetAddress sends text shaped
' like four numbers through ValidIP, which relies on ValidIPSyntax. It splits anything else into
' dotted sections and passes each one through ValidHostNameSection. The mail helpers build an
' address from a name and a domain, and test it with a pattern followed by MailAddress parsing.
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports StatusMonitor.DataItems

Namespace Support
	Public Module Validation
		Private Const HOST_NAME_SECT_LEN As Integer = 63
		Private Const HOST_NAME_FULL_LEN As Integer = 255

		Public Enum IPHOST_TYPE
			None
			IPAddr
			HostName
		End Enum

		''' <summary>
		''' An address that already contains "@" is returned unchanged. Otherwise "@" and the domain
		''' are appended when a domain is given. An empty or whitespace address gives an empty
		''' string.
		''' </summary>
		Public Function BuildMailAddressString(ByVal Address As String, ByVal Domain As String) As String
			Dim AddrRes As String
			Dim AddrStr As String = String.Empty

			Try
				If Not String.IsNullOrWhiteSpace(Address) Then
					AddrStr = Address
					' if the address does not contain @ then append the domain
					If Not Address.Contains("@") Then
						If Not String.IsNullOrWhiteSpace(Domain) Then
							AddrStr = String.Format("{0}@{1}", Address, Domain)
						End If
					End If
				End If

				AddrRes = AddrStr

			Catch ex As Exception
				Trace.WriteLine(ex.ToString)
				AddrRes = ""
			End Try

			Return AddrRes
		End Function


		Public Function FixIP(ByVal IPAddr As String) As String
			Dim IPRes As String

			Try
				If Not ValidIPSyntax(IPAddr) Then
					IPRes = IPAddr
				Else
					IPRes = ""
					Dim MyIP() As String = Split(IPAddr, ".")

					For ndx As Integer = 0 To 3
						' this CInt() removes the leading 0's from each segment of the IP address
						IPRes &= CInt(MyIP(ndx))
						If ndx < 3 Then
							IPRes &= "."
						End If
					Next
				End If

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
				IPRes = IPAddr
			End Try

			Return IPRes
		End Function

		Public Function HasIPCharsOnly(ByVal str As String) As Boolean
			Dim bRes As Boolean

			Try
				' The * quantifier lets an empty string pass, as in the similar checks below, and
				' a Nothing argument makes Match throw, which returns False.
				Dim Valid As New Regex("\A[0-9.]*\z")

				Dim Matches As Match = Valid.Match(str)
				bRes = Matches.Success

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
				bRes = False
			End Try

			Return bRes
		End Function

		Public Function HasMacCharsOnly(ByVal str As String) As Boolean
			Dim bRes As Boolean

			Try
				' The hyphen is the only separator accepted, and case is ignored.
				Dim Valid As New Regex("\A[0-9A-F-]*\z", RegexOptions.IgnoreCase)

				Dim Matches As Match = Valid.Match(str)
				bRes = Matches.Success

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
				bRes = False
			End Try

			Return bRes
		End Function

		Public Function HasHexCharsOnly(ByVal str As String) As Boolean
			Dim bRes As Boolean

			Try
				Dim Valid As New Regex("\A[0-9A-F]*\z", RegexOptions.IgnoreCase)

				Dim Matches As Match = Valid.Match(str)
				bRes = Matches.Success

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
				bRes = False
			End Try

			Return bRes
		End Function

		Public Function HasMQTTTopicCharsOnly(ByVal str As String) As Boolean
			Dim bRes As Boolean

			Try
				' Only ASCII letters, digits, slash, underscore and hyphen are allowed, so spaces
				' and the characters + and # fail.
				Dim Valid As New Regex("\A[0-9A-Za-z/_-]*\z")

				Dim Matches As Match = Valid.Match(str)
				bRes = Matches.Success

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
				bRes = False
			End Try

			Return bRes
		End Function

		Public Function HasToolCharsOnly(ByVal str As String) As Boolean
			Dim bRes As Boolean

			Try
				' This pattern is not anchored; it finds a comma or double quote anywhere, and the
				' text passes only when none is found, so an empty string passes.
				Dim Invalid As New Regex("[,""]+")

				Dim Matches As Match = Invalid.Match(str)
				bRes = Not (Matches.Success)

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
				bRes = False
			End Try

			Return bRes
		End Function

		Public Function IsDigitString(ByVal str As String) As Boolean
			Dim bRes As Boolean

			Try
				' Unlike the checks above, + needs at least one digit, so an empty string fails.
				Dim Valid As New Regex("\A[0-9]+\z")

				Dim Matches As Match = Valid.Match(str)
				bRes = Matches.Success

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
				bRes = False
			End Try

			Return bRes
		End Function

		''' <summary>
		''' Checks run in order and stop at the first failure, so ErrMsg holds only that failure's
		''' message, and ErrMsg is left untouched when the section is valid. SecDesc only labels the
		''' message, with a default chosen by IsDomainSec.
		''' </summary>
		Public Function ValidHostNameSection(ByVal SecDesc As String, ByVal SecName As String, ByVal IsDomainSec As Boolean, ByRef ErrMsg As String) As Boolean
			Dim strChar As String
			Dim bRes As Boolean
			Dim edx As Integer
			Dim SectText As String

			Try
				bRes = True
				If SecDesc Is Nothing Then SecDesc = ""
				If SecDesc.Length = 0 Then
					SecDesc = If(IsDomainSec, "Domain Name", "Host Name")
				End If
				SectText = "Each " & SecDesc & " section "

				If SecName Is Nothing Then SecName = ""

				If SecName.Length = 0 Then
					bRes = False
					ErrMsg = "The " & SecDesc & " that was entered is not valid."
				End If

				' per RFC 1035, each section can only contain 63 characters
				If bRes AndAlso SecName.Length > HOST_NAME_SECT_LEN Then
					bRes = False
					ErrMsg = SectText & "cannot contain more than " & HOST_NAME_SECT_LEN & " characters."
				End If

				' validate that section can only contain alphanumeric and hyphen characters
				If bRes Then
					' Each character is upper-cased before the range test, so letters of either
					' case pass, while dots and underscores fail.
					For edx = 1 To SecName.Length
						strChar = UCase(Mid(SecName, edx, 1))
						If Not (((strChar >= "0") And (strChar <= "9")) _
							 Or ((strChar >= "A") And (strChar <= "Z")) _
							 Or strChar = "-") Then
							bRes = False
							ErrMsg = SectText & "can only contain alphanumeric (a-z, A-Z, 0-9) and hyphen (-) characters."
							Exit For
						End If
					Next
				End If

				' validate the first character of the section
				If bRes Then
					' Empty names were rejected earlier, so Mid always has a first and a last
					' character to read here.
					strChar = UCase(Mid(SecName, 1, 1))
					If strChar = "-" Then
						bRes = False
						ErrMsg = SectText & "must begin with an alphanumeric character (a-z, A-Z, 0-9)."
					End If
				End If

				' validate the last character of the section
				If bRes Then
					strChar = UCase(Mid(SecName, SecName.Length, 1))
					If strChar = "-" Then
						bRes = False
						ErrMsg = SectText & "must end with an alphanumeric character (a-z, A-Z, 0-9)."
					End If
				End If

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
				bRes = False
			End Try

			Return bRes
		End Function

		Public Function ValidIP(ByVal IPAddr As String) As Boolean
			Return ValidIP(IPAddr, False, False)
		End Function

		Public Function ValidIP(ByVal IPAddr As String, ByVal LimitEnd As Boolean) As Boolean
			Return ValidIP(IPAddr, LimitEnd, False)
		End Function

		Public Function ValidIP(ByVal IPAddr As String, ByVal LimitEnd As Boolean, ByVal FullRange As Boolean) As Boolean
			Dim MinVal As Integer
			Dim MaxVal As Integer

			Dim MyIP() As String
			Dim MyIPAddr(0 To 3) As Integer
			Dim ndx As Integer
			Dim empVal As Integer
			Dim bRes As Boolean

			Try
				bRes = False
				If Not ValidIPSyntax(IPAddr) Then Exit Try

				MyIP = Split(IPAddr, ".")

				'first do a preliminary check on the IP address to determine if it is valid. if any one
				'of these checks is found to be false, then the IP is determined to be invalid.
				For ndx = 0 To 3
					MinVal = 0
					MaxVal = HOST_NAME_FULL_LEN

					empVal = CInt(MyIP(ndx))
					MyIPAddr(ndx) = empVal

					If Not FullRange Then
						If ndx = 0 Then
							MinVal = 1
							MaxVal = 223
						ElseIf ndx = 3 Then
							' LimitEnd limits the last octet to 1 through 254. Without it, 1.0.0.x
							' needs x of at least 1, 223.255.255.x needs x of at most 254, and
							' other addresses allow 0 through 255.
							If LimitEnd Then
								MinVal = 1
								MaxVal = 254

							ElseIf MyIPAddr(0) = 1 And MyIPAddr(1) = 0 And MyIPAddr(2) = 0 Then
								MinVal = 1
								MaxVal = HOST_NAME_FULL_LEN

							ElseIf MyIPAddr(0) = 223 And MyIPAddr(1) = HOST_NAME_FULL_LEN And MyIPAddr(2) = HOST_NAME_FULL_LEN Then
								MinVal = 0
								MaxVal = 254
							End If
						End If

						' these are reserved class A network that we don't want to use
						If ndx = 0 And empVal = 127 Then Exit For
					End If

					If (empVal < MinVal) Or (empVal > MaxVal) Then Exit For
					If ndx = 3 Then bRes = True
				Next

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
			End Try

			Return bRes
		End Function

		Public Function ValidIPSyntax(ByVal IPAddr As String) As Boolean
			Dim bRes As Boolean

			Try
				Dim Valid As New Regex("\A\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}\z")

				Dim Matches As Match = Valid.Match(IPAddr)
				bRes = Matches.Success

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
				bRes = False
			End Try

			Return bRes
		End Function

		Public Function ValidMacAddress(ByVal str As String) As Boolean
			Dim bRes As Boolean

			Try
				' Requires exactly six hex pairs joined by hyphens, such as "00-1A-2b-3C-4d-5E",
				' so colon separators fail.
				Dim Valid As New Regex("\A([0-9A-F][0-9A-F]-){5}([0-9A-F][0-9A-F])\z", RegexOptions.IgnoreCase)

				Dim Matches As Match = Valid.Match(str)
				bRes = Matches.Success

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
				bRes = False
			End Try

			Return bRes
		End Function

		Public Function ValidMailAddress(ByVal Address As String) As Boolean
			Dim bRes As Boolean

			Try
				If Not String.IsNullOrWhiteSpace(Address) Then
					If Not Address.Contains(" ") Then
						' The pattern is not anchored, so it only has to find an address-like
						' substring. Building a MailAddress is then a second check, and any
						' exception it throws lands in the empty Catch, which leaves bRes False.
						Dim Valid As New Regex("[a-z0-9!#$%&'*+/=?^_`{|}~-]+(?:\.[a-z0-9!#$%&'*+/=?^_`{|}~-]+)*@(?:[a-z0-9](?:[a-z0-9-]*[a-z0-9])?\.)+[a-z0-9](?:[a-z0-9-]*[a-z0-9])?", RegexOptions.IgnoreCase)
						Dim Matches As Match = Valid.Match(Address)

						If Matches.Success Then
							Dim MailAddr As New MailAddress(Address)
							bRes = True
						End If
					End If
				End If

			Catch ex As Exception
			End Try

			Return bRes
		End Function

		Public Function ValidNetAddress(ByVal AddrStr As String, ByRef AddrType As IPHOST_TYPE) As Boolean
			Return ValidNetAddress(AddrStr, False, AddrType)
		End Function

		Public Function ValidNetAddress(ByVal AddrStr As String, ByVal LimitEndIP As Boolean, ByRef AddrType As IPHOST_TYPE) As Boolean
			Dim bRes As Boolean

			Try
				Dim Matches As Match
				Dim sErr As String
				Dim value As String

				bRes = False
				AddrType = IPHOST_TYPE.None

				If String.IsNullOrWhiteSpace(AddrStr) Then
					Exit Try
				End If

				' \d+ allows any number of digits, so text such as "1.2.3.4444" is treated as an
				' IP address and rejected by ValidIP rather than tested as a host name.
				Dim IPv4Test As New Regex("\A\d+\.\d+\.\d+\.\d+\z")

				Matches = IPv4Test.Match(AddrStr)
				If Matches.Success Then
					If ValidIP(AddrStr, LimitEndIP) Then
						AddrType = IPHOST_TYPE.IPAddr
						bRes = True
					End If

				ElseIf AddrStr.Length <= HOST_NAME_FULL_LEN Then
					Dim HostNames() As String = Nothing
					HostNames = Split(AddrStr, ".")

					If HostNames.Length > 0 Then
						Dim Valid As Boolean = True

						For Each value In HostNames
							sErr = String.Empty
							If Not ValidHostNameSection("", value, False, sErr) Then
								Valid = False
								Exit For
							End If
						Next

						If Valid Then
							AddrType = IPHOST_TYPE.HostName
							bRes = True
						End If
					End If
				End If

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
				bRes = False
			End Try

			Return bRes
		End Function
	End Module
End Namespace
