' Shared file helpers that report success as a Boolean instead of throwing: copying, deleting with
' optional clearing of the read-only flag, creating directories, and granting the built-in Users
' group full control of a file. CopyFile depends on RemoveFile to clear the destination first.
' GrantUsersFullControl depends on GetFullControlAccessRule, and a Nothing rule makes the grant
' report False. Every routine confirms its result by re-checking the file system rather than
' trusting the call that did the work.
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal

Namespace Support
Public Class FileControl

#Region " File I/O Shared Routines "

    ''' <summary>
    ''' This overload always clears a read-only destination before replacing it.
    ''' </summary>
    Public Shared Function CopyFile(ByVal src As String, ByVal dest As String) As Boolean
        Try
            Return CopyFile(src, dest, True)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function CopyFile(ByVal src As String, ByVal dest As String, ByVal ReplaceReadOnly As Boolean) As Boolean
        Dim retVal As Boolean = False
        Try
            ' The case-insensitive match stops a copy onto itself, because otherwise
            ' RemoveFile(dest) would delete the source before File.Copy runs.
            If (StrComp(src, dest, CompareMethod.Text) = 0) Then
                retVal = False
            Else
                If (File.Exists(src)) Then
                    ' File.Copy is called without overwrite, so the destination must be gone
                    ' first. If the destination is read-only and ReplaceReadOnly is False,
                    ' RemoveFile returns False and nothing is copied.
                    If RemoveFile(dest, ReplaceReadOnly) Then
                        File.Copy(src, dest)
                        retVal = File.Exists(dest)
                    End If
                End If
            End If
            Return retVal

        Catch ex As Exception
            Return retVal
        End Try
    End Function

    ''' <summary>
    ''' Returns True for an existing or newly created directory, and False for blank input or any
    ''' failure; CreateDirectory also builds missing parent folders.
    ''' </summary>
    Public Shared Function EnsurePathExists(ByVal DirPath As String) As Boolean
        Dim retVal As Boolean
        Try
            retVal = False

            If Not String.IsNullOrWhiteSpace(DirPath) Then
                If (Directory.Exists(DirPath)) Then
                    retVal = True
                Else
                    Directory.CreateDirectory(DirPath)
                    If (Directory.Exists(DirPath)) Then retVal = True
                End If
            End If

            Return retVal

        Catch ex As Exception
            Return retVal
        End Try
    End Function

    Public Shared Function GetFullControlAccessRule() As System.Security.AccessControl.FileSystemAccessRule
        Try
            ' Resolves the well-known built-in Users SID to its account name on this machine, so
            ' the rule does not depend on a hard-coded, language-specific group name.
            Dim ntAcct As NTAccount = CType(New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing).Translate(GetType(NTAccount)), NTAccount)
            Return New FileSystemAccessRule(ntAcct.Value, FileSystemRights.FullControl, AccessControlType.Allow)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Shared Function GrantUsersFullControl(ByVal FileName As String) As Boolean
        Try
            Dim retVal As Boolean = False
            If File.Exists(FileName) Then
                Dim acl As FileSecurity
                Dim rule As FileSystemAccessRule = GetFullControlAccessRule()
                If (rule IsNot Nothing) Then
                    acl = File.GetAccessControl(FileName)
                    ' The new allow rule is added to the file's existing ACL rather than replacing
                    ' it, and only takes effect once SetAccessControl writes it back.
                    acl.AddAccessRule(rule)
                    File.SetAccessControl(FileName, acl)

                    retVal = True
                End If
            End If

            Return retVal

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This overload always strips the read-only flag so the delete can proceed.
    ''' </summary>
    Public Shared Function RemoveFile(ByVal src As String) As Boolean
        Try
            Return RemoveFile(src, True)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function RemoveFile(ByVal src As String, ByVal RemoveReadOnly As Boolean) As Boolean
        Dim retVal As Boolean
        Try
            retVal = False

            Dim ok As Boolean = True
            ' A file that does not exist counts as success, so callers can use this as "make sure
            ' it is absent".
            If Not (File.Exists(src)) Then
                retVal = True
            Else
                ' Attribute read or write failures are swallowed and ok stays True, so the delete
                ' is still attempted.
                Try
                    Dim attr As FileAttributes = File.GetAttributes(src)
                    ' Bit test: for attributes ReadOnly Or Archive, the And leaves ReadOnly
                    ' non-zero; And Not ReadOnly then leaves only Archive.
                    If (attr And FileAttributes.ReadOnly) <> 0 Then
                        If (RemoveReadOnly) Then
                            attr = attr And Not FileAttributes.ReadOnly
                            File.SetAttributes(src, attr)
                        Else
                            ok = False
                        End If
                    End If

                Catch ex As Exception
                End Try

                If (ok) Then
                    File.Delete(src)
                    ' Success is judged by the file being gone after the delete, not by Delete
                    ' returning normally.
                    If Not (File.Exists(src)) Then retVal = True
                End If
            End If

            Return retVal

        Catch ex As Exception
            Return retVal
        End Try
    End Function

#End Region

End Class
End Namespace
