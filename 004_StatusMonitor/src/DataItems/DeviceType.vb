' Holds one device type record (numeric ID, description and test method), defaulting to
' UnknownType, empty text and Ping. ToString and CompareTo base display and sorting on
' Description. Clone and CopyProperties duplicate all three fields, and SettingsMatch reports
' whether another instance has identical settings.
Option Explicit On
Option Strict On

Namespace DataItems
Public Class DeviceType
	Implements IComparable, ICloneable
	''' <summary>
	''' Sentinel ID for a type not yet assigned; ToString returns an empty string for it when there
	''' is no description.
	''' </summary>
	Public Const UnknownType As Integer = -1

#Region "Properties"
	Private _TypeID As Integer
	Public Property TypeID() As Integer
		Get
			Return _TypeID
		End Get
		Set(ByVal value As Integer)
			_TypeID = value
		End Set
	End Property

	Private _Description As String
	Public Property Description() As String
		Get
			Return _Description
		End Get
		Set(ByVal value As String)
			_Description = value
		End Set
	End Property

	Private _TestMethod As Enums.TestMethods
	Public Property TestMethod() As Enums.TestMethods
		Get
			Return _TestMethod
		End Get
		Set(ByVal value As Enums.TestMethods)
			_TestMethod = value
		End Set
	End Property
#End Region

#Region "Constructs"
	Public Sub New()
		TypeID = UnknownType
		Description = ""
		TestMethod = Enums.TestMethods.Ping
	End Sub
#End Region

#Region "Public Functions"
	''' <summary>
	''' Falls back from Description to the ID, so TypeID 5 with a blank description gives "Device
	''' 5".
	''' </summary>
	Public Overloads Overrides Function ToString() As String
		If Not String.IsNullOrWhiteSpace(_Description) Then
			Return _Description
		ElseIf _TypeID = UnknownType Then
			Return ""
		Else
			Return "Device " & _TypeID
		End If
	End Function

	''' <summary>
	''' Sorts by Description ignoring case; an argument that is not a DeviceType makes CType throw.
	''' </summary>
	Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
		If obj Is Nothing Then Return 1

		Dim other As DeviceType = CType(obj, DeviceType)
		Return StrComp(Description, other.Description, CompareMethod.Text)
	End Function

	Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
		Return CType(Clone(), DeviceType)
	End Function

	''' <summary>
	''' MemberwiseClone copies the three fields into a new instance.
	''' </summary>
	Public Shadows Function Clone() As DeviceType
		Return CType(MemberwiseClone(), DeviceType)
	End Function

	''' <summary>
	''' Returns False and leaves this object unchanged when SrcItem is Nothing.
	''' </summary>
	Public Function CopyProperties(ByVal SrcItem As DeviceType) As Boolean
		Dim Result As Boolean = True
		Try
			If SrcItem Is Nothing Then
				Result = False
			Else
				TypeID = SrcItem.TypeID
				Description = SrcItem.Description
				TestMethod = SrcItem.TestMethod
			End If
		Catch e As Exception
			Result = False
			System.Diagnostics.Trace.WriteLine(e.ToString)
		End Try
		Return Result
	End Function

	''' <summary>
	''' Nothing counts as a mismatch, and Description is compared case-sensitively, unlike
	''' CompareTo, so "Panel" and "panel" sort equal but do not match.
	''' </summary>
	Public Function SettingsMatch(ByVal OtherItem As DeviceType) As Boolean
		Try
			'See if the major properties are the same...
			Dim Result As Boolean = False
			If OtherItem Is Nothing Then
				Result = True
			ElseIf TypeID <> OtherItem.TypeID Then
				Result = True
			ElseIf StrComp(Description, OtherItem.Description, CompareMethod.Binary) <> 0 Then
				Result = True
			ElseIf TestMethod <> OtherItem.TestMethod Then
				Result = True
			End If
			Return (Not Result)

		Catch e As Exception
			'Trace the error
			System.Diagnostics.Trace.WriteLine(e.ToString)
			Return False
		End Try
	End Function
#End Region

End Class
End Namespace
