Imports System.Configuration
Imports System.IO
Imports System.Net
Imports StatusMonitor
Imports StatusMonitor.Client.Proxy

''' <summary>
''' ConfigGUI
''' </summary>
''' <remarks>
''' Used to create the config file using the GUI
''' </remarks>
Partial Class ConfigGUI
    ' Workflow for Creating Configuration:
    ' 1) Populate initial configuration with default values
    ' 2) Save initial configuration
    ' 3) Get Groups from other clients
    ' 4) Get Tests from other clients
    ' 5) Save configs for groups and tests
    ' 6) Get test client compatibility information
    ' 7) Save configs for tests
    ' 8) Save configs for clients

    Private p_DataManager As ClientDataManager

    ''' <summary>
    ''' Keeps the data manager passed in by the caller; the window does not create its own.
    ''' </summary>
    Public Sub New(ByVal DataManager As ClientDataManager)
        InitializeComponent()

        Me.p_DataManager = DataManager
    End Sub

    ''' <summary>
    ''' Value type with field-by-field equality. VB string "=" treats Nothing and "" as equal, so
    ''' two hosts differing only that way compare equal.
    ''' </summary>
    Public Structure HostData
        Implements IEquatable(Of HostData)

        Public ClientID As Integer
        Public Hostname As String
        Public IPAddress As String
        Public MACAddress As String

        Public Sub New(ByVal ClientID As Integer, ByVal Hostname As String, ByVal IPAddress As String, ByVal MACAddress As String)
            Me.ClientID = ClientID
            Me.Hostname = Hostname
            Me.IPAddress = IPAddress
            Me.MACAddress = MACAddress
        End Sub

        ''' <summary>
        ''' Equal only when the ID and all three strings match, compared case-sensitively.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As HostData) As Boolean Implements IEquatable(Of ConfigGUI.HostData).Equals
            Return ClientID = other.ClientID AndAlso Hostname = other.Hostname AndAlso IPAddress = other.IPAddress AndAlso MACAddress = other.MACAddress
        End Function
    End Structure


End Class
