' Checks the files the program reads and turns the outcomes into messages. ValidImportFile
' inspects only a CSV header row for required columns. ValidStatusFile scans an INI-style
' [VERSION_INFO] section for a matching file tag and an acceptable version. Both treat a missing
' file as SuccessAlt rather than an error, return Exception when reading throws, and close their
' reader in Finally. IsFileErrorState and GetFileErrorString let callers turn a ReadResults value
' into a decision and a user message, and GetMD5HashFromFile fingerprints a file's contents.
Imports System.IO
Imports System.Security.Cryptography
Imports StatusMonitor.Enums


Namespace Support
Public Class FileValidation
#Region " File Validation Shared Routines "

#Region " File Function Result Methods "

    ''' <summary>
    ''' ErrorOnly drops the advisory second sentence. For example, FileVersionError with ErrorOnly
    ''' False gives both sentences, while True gives only the first. Success values give an empty
    ''' string, and values outside the listed cases get the "could not be determined" text with no
    ''' advice.
    ''' </summary>
    Public Shared Function GetFileErrorString(ByVal FileResult As ReadResults, ByVal ErrorOnly As Boolean) As String
        Dim msg As String
        Try
            msg = ""

            Select Case FileResult
                Case ReadResults.Success, ReadResults.SuccessAlt
                    msg = ""
                Case ReadResults.FileContentError
                    msg = "The current configuration file is invalid or corrupt."
                    If Not (ErrorOnly) Then msg &= "  Please start a new session or load a different file."
                Case ReadResults.FileVersionError
                    msg = "The current configuration file was created with a newer version of the tool and cannot be used."
                    If Not (ErrorOnly) Then msg &= "  Please install the latest tool, start a new session, or load a different file."
                Case ReadResults.Exception
                    msg = "Errors occurred while loading the current configuration file."
                    If Not (ErrorOnly) Then msg &= "  Please start a new session or load a different file."
                Case ReadResults.None
                    msg = "The current configuration file has not been loaded."
                    If Not (ErrorOnly) Then msg &= "  Please start a new session or load a different file."
                Case Else
                    msg = "The state of the current configuration file could not be determined."
            End Select

            Return msg

        Catch ex As Exception
            Return ""

        End Try
    End Function

    ''' <summary>
    ''' Returns the MD5 digest as Base64, so the 16 hash bytes become a 24-character string. A
    ''' missing file, a zero-length file or a read failure gives an empty string instead of a hash.
    ''' </summary>
    Public Shared Function GetMD5HashFromFile(ByVal FileName As String) As String
        Dim md5Hash As String = ""
        Try
            If (File.Exists(FileName)) AndAlso (New FileInfo(FileName).Length > 0) Then
                Dim rawHash() As Byte
                Using md5 As MD5 = MD5.Create
                    Using inputStr As Stream = File.OpenRead(FileName)
                        rawHash = md5.ComputeHash(inputStr)
                        If (rawHash.Length > 0) Then md5Hash = Convert.ToBase64String(rawHash)
                    End Using
                End Using
            End If

        Catch ex As Exception

        End Try
        Return md5Hash
    End Function

    ''' <summary>
    ''' True only for a non-success value that is defined in ReadResults. An out-of-range number
    ''' gives False, even though GetFileErrorString still produces a message for it.
    ''' </summary>
    Public Shared Function IsFileErrorState(ByVal FileResult As ReadResults) As Boolean
        Dim retVal As Boolean = False
        Try
            If (Not FileResult = ReadResults.Success) And (Not FileResult = ReadResults.SuccessAlt) Then
                If [Enum].IsDefined(GetType(ReadResults), FileResult) Then
                    retVal = True
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return retVal
    End Function

#End Region

#Region " File Import Validation "

    Public Shared Function ValidImportFile(ByVal FileName As String) As ReadResults
        Dim lineData As String()
        Dim funcResult As ReadResults
        Dim sr As StreamReader = Nothing

        Dim typePos As Integer
        Dim boxPos As Integer
        Try
            funcResult = ReadResults.None

            ' A missing file is reported as SuccessAlt, not as an error.
            If Not (File.Exists(FileName)) Then
                funcResult = ReadResults.SuccessAlt
            Else
                sr = File.OpenText(FileName)

                If (sr.Peek = -1) Then
                    funcResult = ReadResults.FileContentError
                Else
                    ' The header is lowercased and split on commas with no trimming.
                    ' "IPAddress,TypeID,BoxName" matches in any column order, but "ipaddress,
                    ' typeid" fails because " typeid" is not an exact element.
                    lineData = Split(LCase(sr.ReadLine), ",")
                    If (lineData.Length = 0) Then
                        funcResult = ReadResults.FileContentError
                    Else
                        Dim ipPos = Array.IndexOf(lineData, "ipaddress")
                        typePos = Array.IndexOf(lineData, "typeid")
                        boxPos = Array.IndexOf(lineData, "boxname")

                        ' All three columns must be present. Only the header is checked here; data
                        ' rows are never read.
                        If (ipPos < 0) Or (typePos < 0) Or (boxPos < 0) Then
                            funcResult = ReadResults.FileContentError
                        Else
                            funcResult = ReadResults.Success
                        End If
                    End If
                End If
            End If

            Return funcResult

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return ReadResults.Exception
        Finally
            If (sr IsNot Nothing) Then
                sr.Close()
                sr = Nothing
            End If
        End Try
    End Function

#End Region

#Region " File Export Validation "

    ''' <summary>
    ''' The section flag marks whether the reader is inside [VERSION_INFO]. The version and
    ''' tageFound flags accumulate across lines, and the loop ends at end of file or at the first
    ''' non-None result.
    ''' </summary>
    Public Shared Function ValidStatusFile(ByVal FileName As String, ByVal [params] As Settings.ServerParams) As ReadResults
        Dim lineStr As String
        Dim kVal As String
        Dim vVal As String
        Dim eqPos As Integer

        Dim funcResult As ReadResults
        Dim lineNum As Integer
        Dim verNum As Integer
        Dim [section] As Boolean
        Dim version As Boolean
        Dim tageFound As Boolean

        Dim sr As StreamReader = Nothing

        Try
            funcResult = ReadResults.None

            If Not (File.Exists(FileName)) Then
                funcResult = ReadResults.SuccessAlt
            Else
                lineNum = 0
                [section] = False
                sr = File.OpenText(FileName)

                Do Until (sr.Peek = -1) Or (funcResult <> ReadResults.None)
                    kVal = ""
                    vVal = ""

                    lineStr = sr.ReadLine

                    lineNum += 1
                    ' The very first line must be [VERSION_INFO], compared case-insensitively and
                    ' with no surrounding spaces; anything else fails immediately.
                    If (lineNum = 1) Then
                        If (UCase(lineStr) <> "[VERSION_INFO]") Then
                            funcResult = ReadResults.FileContentError
                            Exit Do
                        End If
                    End If

                    If (lineStr.Length > 0) Then
                        ' Any other section header reached before both the tag and the version
                        ' have been accepted makes the file invalid.
                        If (lineStr.StartsWith("[")) Then
                            [section] = False
                            If (UCase(lineStr) = "[VERSION_INFO]") Then
                                [section] = True
                            Else
                                If Not (version) Or Not (tageFound) Then
                                    funcResult = ReadResults.FileContentError
                                End If
                            End If
                        ElseIf ([section]) Then
                            ' InStr is 1-based and eqPos > 1 requires a non-empty key. For
                            ' "Version=3", eqPos is 8, so the key is "version" and the value is
                            ' "3". For "version=", eqPos equals the length and the value stays
                            ' empty. Keys are not trimmed, so "version =3" matches no case and is
                            ' ignored.
                            eqPos = InStr(lineStr, "=")
                            If (eqPos > 1) Then
                                kVal = LCase(Mid(lineStr, 1, eqPos - 1))
                                If (eqPos < lineStr.Length) Then
                                    vVal = Trim(Mid(lineStr, eqPos + 1))
                                End If

                                Select Case kVal
                                    Case "filetag"
                                        If String.IsNullOrWhiteSpace(vVal) Then
                                            funcResult = ReadResults.FileContentError
                                        Else
                                            ' The tag must equal params.File_DataTag exactly,
                                            ' including case.
                                            If (StrComp(vVal, [params].File_DataTag, CompareMethod.Binary) = 0) Then tageFound = True Else funcResult = ReadResults.FileContentError
                                        End If

                                    Case "version"
                                        If Not (Validation.IsDigitString(vVal)) Then
                                            funcResult = ReadResults.FileContentError
                                        Else
                                            ' A digit string too large for Integer makes CInt
                                            ' throw, and the method then returns Exception.
                                            verNum = CInt(vVal)
                                            ' Versions from 1 up to File_DataVersion are accepted.
                                            ' With File_DataVersion 2, a file version of 3 gives
                                            ' FileVersionError, the "newer version" case.
                                            If verNum <= 0 Then
                                                funcResult = ReadResults.FileContentError
                                            ElseIf verNum > [params].File_DataVersion Then
                                                funcResult = ReadResults.FileVersionError
                                            Else
                                                version = True
                                            End If
                                        End If

                                End Select
                            End If
                        End If
                    End If

                    ' Once both items are found the loop exits, and the rest of the file is not
                    ' read.
                    If (version) And (tageFound) Then funcResult = ReadResults.Success

                Loop

                ' End of file was reached with no verdict, which includes a file that is entirely
                ' empty; success then needs both flags, otherwise the content is invalid.
                If funcResult = ReadResults.None Then
                    If (version) And (tageFound) Then funcResult = ReadResults.Success Else funcResult = ReadResults.FileContentError
                End If

            End If

            Return funcResult

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return ReadResults.Exception
        Finally
            If (sr IsNot Nothing) Then
                sr.Close()
                sr = Nothing
            End If
        End Try


    End Function

#End Region

#End Region

End Class
End Namespace
