Option Explicit On
Option Strict On
Option Infer Off
Imports System
Imports System.DateTime

Namespace Proxy

    ''' <summary>
    ''' Carries one synchronization request: an identifier, its UTC start time and whether it
    ''' succeeded.
    ''' </summary>
    Friend Class ProxySynchArgs
        Inherits EventArgs
        Implements ICloneable

#Region "Constructors"

        Public Sub New()
            'Initialize default property settings
            RequestID = ""
            SynchResult = False
        End Sub

#End Region

#Region "Public Properties"

        ''' <summary>Gets or sets the current request identifier</summary>
        ''' <remarks></remarks>
        Public Property RequestID As String

        ''' <summary>Gets or sets the current request time</summary>
        ''' <remarks></remarks>
        Public Property RequestTime As DateTime

        ''' <summary>Gets or sets the synchronization result code</summary>
        ''' <remarks></remarks>
        Public Property SynchResult As Boolean

#End Region

#Region "Public Methods"

        ''' <summary>Create a copy of the current instance for the ICloneable interface</summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary>Create a new deep copy of the current instance</summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Clone() As ProxySynchArgs
            ' MemberwiseClone copies the fields. All are String, DateTime or Boolean, so setting a
            ' property on the copy never affects the original.
            Return DirectCast(Me.MemberwiseClone(), ProxySynchArgs)
        End Function

        ''' <summary>Reset the current instance</summary>
        ''' <remarks></remarks>
        Public Sub Reset()
            ' RequestTime is kept. ValidRequest looks only at RequestID, so after Reset the
            ' request reads as invalid.
            SynchResult = False
            RequestID = ""
        End Sub

        ''' <summary>Start a new request</summary>
        '''  <remarks></remarks>
        Public Sub StartNew()
            SynchResult = False
            ' Each call produces a new lowercase GUID string of 36 characters (32 hex digits and
            ' four hyphens), which makes ValidRequest True.
            RequestID = Guid.NewGuid.ToString.ToLower
            RequestTime = DateTime.UtcNow
        End Sub

#End Region

#Region "Public ReadOnly Properties"

        ''' <summary>Returns true if the current request is valid</summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ValidRequest As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(RequestID)
            End Get
        End Property

#End Region

    End Class 'ProxySynchArgs

End Namespace
