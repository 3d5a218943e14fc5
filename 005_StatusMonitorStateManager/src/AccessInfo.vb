''' <summary>
''' A snapshot of the service's access settings and current access token, handed out by
''' ServerStateManager.GetAccessInfo and with the AccessInfoChanged event.
''' </summary>
Public Class AccessInfo

    Public Property AccessToken As String = ""
    Public Property AllowRemote As Boolean = False
    Public Property Password As String = ""
    Public Property ProtectLocal As Boolean = False

    Public ReadOnly Property HasPassword As Boolean
        Get
            Return Not String.IsNullOrEmpty(Password)
        End Get
    End Property

    ''' <summary> True only when a password is set and Pass matches it exactly (case-sensitive). </summary>
    Public Function ValidPassword(ByVal Pass As String) As Boolean
        Return HasPassword AndAlso StrComp(Password, Pass, CompareMethod.Binary) = 0
    End Function

    ''' <summary> True only when a token is set and Token matches it exactly. </summary>
    Public Function ValidToken(ByVal Token As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(AccessToken) AndAlso StrComp(AccessToken, Token, CompareMethod.Binary) = 0
    End Function

    ''' <summary>
    ''' A local caller gets the token without a password unless local access is protected by a
    ''' password. A remote caller needs remote access allowed and the valid password.
    ''' </summary>
    Public Function CanReturnToken(ByVal Pass As String, ByVal IsLocal As Boolean) As Boolean
        If IsLocal Then
            If Not (ProtectLocal AndAlso HasPassword) Then Return True
        ElseIf Not AllowRemote Then
            Return False
        End If
        Return ValidPassword(Pass)
    End Function

End Class
