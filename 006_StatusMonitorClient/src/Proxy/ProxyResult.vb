Imports StatusMonitor.Client.Proxy.ProxySupport

Namespace Proxy

#Region "Declarations"

    ''' <summary>Base class for proxy method results</summary>
    ''' <remarks></remarks>
    Friend Class ProxyResult

#Region "Properties"

        ''' <summary>Return value for the current operation</summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Code As ProxyCodes = ProxyCodes.None

#End Region

#Region "Constructors"

        ''' <summary>Default constructor</summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' Code starts at None, so Ready and Success are both False until a caller sets a code.
            MyBase.New()
        End Sub
        ''' <summary>Initialize a new instance to the input value</summary>
        ''' <param name="CodeValue">describes the current result value</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal CodeValue As ProxyCodes)
            MyBase.New()
            Me.Code = CodeValue
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>Copy a basic result to the current instance</summary>
        ''' <param name="BaseResult"></param>
        ''' <remarks></remarks>
        Public Sub Merge(ByVal BaseResult As ProxyResult)
            If BaseResult IsNot Nothing Then
                ' A Nothing argument leaves Code unchanged.
                Me.Code = BaseResult.Code
            End If
        End Sub

        ''' <summary>Create a deep copy of the current instance with the base result type</summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ToBase() As ProxyResult
            ' Only Code is copied. The Item of a ProxyResult(Of T) is dropped.
            Return New ProxyResult(Me.Code)
        End Function

#End Region

#Region "ReadOnly Properties"

        ''' <summary>Communications channel is open and ready</summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Ready() As Boolean
            Get
                ' Ready and Success test different codes, so they are never both True.
                If Me.Code = ProxyCodes.Ready Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>Communications call completed successfully</summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Success() As Boolean
            Get
                If Me.Code = ProxyCodes.Success Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

#End Region

    End Class 'ProxyResult

#End Region

#Region "Declarations"

    ''' <summary>Communications proxy method result for specific return values</summary>
    ''' <remarks></remarks>
    Friend Class ProxyResult(Of T)
        Inherits ProxyResult

#Region "Properties"

        ''' <summary>The item returned from a proxy method call</summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Item As T

#End Region

#Region "Constructors"

        ''' <summary>Default constructor</summary>
        ''' <remarks></remarks>
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>Constructor to provide Code value</summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal CodeValue As ProxyCodes)
            MyBase.New(CodeValue)
        End Sub
        ''' <summary>Constructor to provide Code and Item values</summary>
        ''' <param name="CodeValue">default property Code value</param>
        ''' <param name="ItemValue">default property Item value</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal CodeValue As ProxyCodes,
                       ByVal ItemValue As T)
            MyBase.New(CodeValue)
            Me.Item = ItemValue
        End Sub
        ''' <summary>Copy constructor for a base result value</summary>
        ''' <param name="BaseResult"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal BaseResult As ProxyResult)
            MyBase.New()
            ' Only Code comes from BaseResult. Item keeps its default, for example Nothing for a
            ' reference type or 0 for Integer.
            Me.Merge(BaseResult)
        End Sub

#End Region

    End Class 'ProxyResult

#End Region

End Namespace
