Option Explicit On
Option Infer Off
Option Strict On

Imports StatusMonitor.Settings

Namespace Settings
    ''' <summary> Security parameters for general use </summary>
    Public Class SecureSettings
        Implements ICloneable

        ''' <summary> Basic security password if used </summary>
        Public Property Password() As String = ""

        ''' <summary> Basic security password status is current </summary>
        Public Property UseCurrent() As Boolean = False

        ''' <summary> Basic security password is used for local changes in the login form </summary>
        Public Property ProtectLocal() As Boolean = False

        ''' <summary> Allow remote access (uses the special port number) if true, else do not enable the port usage </summary>
        Public Property AllowRemote() As Boolean = False

        ''' <summary> The default login service remoting port number </summary>
        Public Property RemotePortDefault() As Integer = 0

        ''' <summary> The overridden server port number to use in immediate application </summary>
        Public Property RemotePortOverride() As Integer = 0

#Region "ICloneable Support"

        ''' <summary> Copy the parameters to a new item </summary>
        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary> Copy the parameters to a new item </summary>
        Public Function Clone() As SecureSettings
            ' MemberwiseClone copies every field, and all of them are strings or value types, so
            ' the copy does not share changeable state with the source.
            Dim DstItem As SecureSettings = CType(MemberwiseClone(), SecureSettings)
            Return DstItem
        End Function

        ''' <summary> copy properties to the new items </summary>
        Public Function CopyProperties(ByVal SrcItem As SecureSettings) As Boolean
            ' Returns False when the source is Nothing, leaving this object unchanged, or when a
            ' copy step throws.
            CopyProperties = True
            Try
                If SrcItem Is Nothing Then
                    Return False
                End If

                Password = SrcItem.Password
                UseCurrent = SrcItem.UseCurrent
                ProtectLocal = SrcItem.ProtectLocal
                AllowRemote = SrcItem.AllowRemote

                RemotePortDefault = SrcItem.RemotePortDefault
                RemotePortOverride = SrcItem.RemotePortOverride

            Catch EX As Exception
                CopyProperties = False
                Trace.WriteLine(EX.ToString)
            End Try
        End Function

        ''' <summary> convert to the correct EA </summary>
        Public Function GetRemoteEventArgs() As RemoteEventArgs
            ' Carries only the remote-access fields, the same three values that RemoteEquals
            ' compares.
            Return New RemoteEventArgs With {.AllowRemote = AllowRemote,
                                             .RemotePortDefault = RemotePortDefault,
                                             .RemotePortOverride = RemotePortOverride}
        End Function


        ''' <summary>
        ''' Prepares the settings to be sent out: the password is removed, while the flags still
        ''' record whether one was set.
        ''' </summary>
        Public Sub InitForDownload()
            ' The flags must be decided before the password is emptied, because after that this
            ' check would always find no password.
            If String.IsNullOrEmpty(Password) Then
                UseCurrent = False
                ProtectLocal = False
                AllowRemote = False
            Else
                ' Once the field is blank, UseCurrent being True is the only sign left that a
                ' password was set.
                UseCurrent = True
            End If
            Password = "" 'empty the password field for (any) download
        End Sub

        ''' <summary> Compare for equality </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Try
                Dim Result As Boolean = False
                Dim DstItem As SecureSettings = TryCast(obj, SecureSettings)
                If DstItem IsNot Nothing Then
                    ' StrComp treats Nothing as an empty string, so a Nothing password equals ""
                    ' here; Binary makes the match case-sensitive.
                    If StrComp(Password, DstItem.Password, CompareMethod.Binary) <> 0 Then
                        Result = False
                    ElseIf UseCurrent <> DstItem.UseCurrent Then
                        Result = False
                    ElseIf ProtectLocal <> DstItem.ProtectLocal Then
                        Result = False
                    ElseIf AllowRemote <> DstItem.AllowRemote Then
                        Result = False

                    ElseIf RemotePortDefault <> DstItem.RemotePortDefault Then
                        Result = False
                    ElseIf RemotePortOverride <> DstItem.RemotePortOverride Then
                        Result = False

                    Else
                        Result = True
                    End If
                End If
                Return Result
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary> Compare for equality </summary>
        Public Overloads Function RemoteEquals(ByVal obj As Object) As Boolean
            ' Password, UseCurrent and ProtectLocal are ignored, so settings that differ only in
            ' those still compare equal.
            Try
                Dim Result As Boolean = False
                Dim DstItem As SecureSettings = TryCast(obj, SecureSettings)
                If DstItem IsNot Nothing Then
                    If AllowRemote <> DstItem.AllowRemote Then
                        Result = False
                    ElseIf RemotePortDefault <> DstItem.RemotePortDefault Then
                        Result = False
                    ElseIf RemotePortOverride <> DstItem.RemotePortOverride Then
                        Result = False
                    Else
                        Result = True
                    End If
                End If
                Return Result
            Catch ex As Exception
                Return False
            End Try
        End Function

#End Region

        Public Sub Validate()
            Try
                ' Without a password no protection can apply, so all three flags are cleared.
                If String.IsNullOrEmpty(Password) Then
                    UseCurrent = False
                    ProtectLocal = False
                    AllowRemote = False
                ElseIf Not ProtectLocal And Not AllowRemote Then
                    ProtectLocal = True
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub


    End Class
End Namespace
