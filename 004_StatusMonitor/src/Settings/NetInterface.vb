' Describes one network interface by ID, description, IP address text, interface type, operational
' status and an active flag, using the System.Net.NetworkInformation enums for type and status.
' Two read-only properties turn those enums into display text, and StatusDesc splits the status
' name into words through AddUpperSpaces. SetItemDefaults fills in a placeholder entry for an
' interface known only by its ID. CopyProperties, Clone and Equals let callers copy and compare
' entries value by value.
Imports System.Net.NetworkInformation
Imports System.Text

Namespace Settings

    Public Class NetInterface : Implements ICloneable

        ''' <summary>
        ''' Starts every string as an empty string rather than Nothing and both enums at Unknown, so
        ''' descriptions and comparisons begin from defined values.
        ''' </summary>
        Public Sub New()
            Me.ID = ""
            Me.Description = ""
            Me.IPAddr = ""
            Me.NetType = NetworkInterfaceType.Unknown
            Me.Status = OperationalStatus.Unknown
            Me.IsActive = False
        End Sub
        Public Property ID() As String
        Public Property Description() As String
        Public Property IPAddr() As String
        Public Property NetType() As NetworkInterfaceType
        Public Property Status() As OperationalStatus
        Public Property IsActive() As Boolean
        ''' <summary>
        ''' Returns the enum member name, or an empty string when NetType holds a number that is not
        ''' a defined NetworkInterfaceType member.
        ''' </summary>
        Public ReadOnly Property TypeDesc() As String
            Get
                Dim strReturn As String = ""
                Try
                    'Convert to name
                    If [Enum].IsDefined(GetType(NetworkInterfaceType), NetType) Then
                        'Get description of the Interface Type
                        strReturn = [Enum].GetName(GetType(NetworkInterfaceType), NetType)
                    End If

                Catch ex As Exception
                End Try
                Return strReturn
            End Get
        End Property
        ''' <summary>
        ''' Example: OperationalStatus.LowerLayerDown becomes "Lower Layer Down"; an undefined value
        ''' or any exception gives an empty string.
        ''' </summary>
        Public ReadOnly Property StatusDesc() As String
            Get
                Dim strReturn As String = ""
                Try
                    'Convert to name
                    If [Enum].IsDefined(GetType(OperationalStatus), Status) Then

                        'Get description of the Operational Status
                        strReturn = [Enum].GetName(GetType(OperationalStatus), Status)

                        'Add spaces before any capitals, to try to make smaller sentences
                        strReturn = Me.AddUpperSpaces(strReturn)

                    End If

                Catch ex As Exception
                End Try
                Return strReturn
            End Get
        End Property

        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Me.Clone()
        End Function
        Public Function Clone() As NetInterface
            Return CType(Me.MemberwiseClone(), NetInterface)
        End Function

        ''' <summary>
        ''' Copies all six values and returns True; Nothing as the source changes nothing and
        ''' returns False.
        ''' </summary>
        Public Function CopyProperties(SrcItem As NetInterface) As Boolean
            Dim bReturn As Boolean = True
            Try
                If SrcItem Is Nothing Then
                    bReturn = False
                Else
                    Me.ID = SrcItem.ID
                    Me.Description = SrcItem.Description
                    Me.IPAddr = SrcItem.IPAddr
                    Me.NetType = SrcItem.NetType
                    Me.Status = SrcItem.Status
                    Me.IsActive = SrcItem.IsActive
                End If

            Catch ex As Exception
                bReturn = False
                Trace.WriteLine(ex.ToString)
            End Try
            Return bReturn
        End Function

        ''' <summary>
        ''' Equal only when all six values match, with the three strings compared through StrComp.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim bRtn As Boolean
            Try
                bRtn = False
                Dim pn As NetInterface = TryCast(obj, NetInterface)
                If pn IsNot Nothing Then
                    If (StrComp(Me.ID, pn.ID) <> 0) Then
                        bRtn = False
                    ElseIf (StrComp(Me.Description, pn.Description) <> 0) Then
                        bRtn = False
                    ElseIf (StrComp(Me.IPAddr, pn.IPAddr) <> 0) Then
                        bRtn = False
                    ElseIf Me.NetType <> pn.NetType Then
                        bRtn = False
                    ElseIf Me.Status <> pn.Status Then
                        bRtn = False
                    ElseIf Me.IsActive <> pn.IsActive Then
                        bRtn = False
                    Else
                        bRtn = True
                    End If
                End If
            Catch ex As Exception
            End Try
            Return bRtn
        End Function

        ''' <summary>
        ''' Marks the entry active yet NotPresent, with the ID also used as its description, for an
        ''' interface known only by its ID.
        ''' </summary>
        Public Sub SetItemDefaults(InterfaceID As String)
            Me.ID = InterfaceID
            Me.Description = InterfaceID
            Me.IPAddr = ""
            Me.NetType = NetworkInterfaceType.Unknown
            Me.Status = OperationalStatus.NotPresent
            Me.IsActive = True
        End Sub

        Private Function AddUpperSpaces(str As String) As String

            If (str Is Nothing) Then Return Nothing

            ' Capacity is twice the input length because each character adds at most one space.
            Dim sb As New StringBuilder(str.Length * 2)

            Dim c As Char
            For Each c In str
                ' The length check keeps a space from being added before the first character, so
                ' "NotPresent" becomes "Not Present" and not " Not Present".
                If Char.IsUpper(c) AndAlso sb.Length > 0 Then
                    sb.Append(" ")
                End If
                sb.Append(c)
            Next

            ' Trim removes any whitespace the input already had at either end.
            Return sb.ToString().Trim()
        End Function

    End Class

End Namespace
