' Provides helpers for ordering addresses and test items, plus a stop signal for threads.
' IPAddressSorter zero-pads each dotted segment so that a plain string comparison follows numeric
' order. TestBaseSorter chains several keys and uses that IP comparison as its last tie-break.
' StopSignal keeps a Stopped flag in step with a ManualResetEvent that it owns until Dispose.
Imports StatusMonitor.DataItems

Namespace Support
	Public Class IPAddressSorter
		Implements IComparer


		''' <summary>
		''' Pads on the left to three digits and keeps the last three characters, so "7" becomes
		''' "007" and "45" becomes "045".
		''' </summary>
		Private Function PadIPSegment(ByVal s As String) As String
			Return Strings.Right(s.PadLeft(3, "0"c), 3)
		End Function

		''' <summary>
		''' Null, empty or whitespace values sort after any real value, and two of them are equal.
		''' Any exception outside the padding step ends in the outer Catch and gives 0.
		''' </summary>
		Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
			Dim iRes As Integer

			Try
				If String.IsNullOrWhiteSpace(x) And String.IsNullOrWhiteSpace(y) Then
					iRes = 0
					Exit Try
				ElseIf String.IsNullOrWhiteSpace(x) Then
					iRes = 1
					Exit Try
				ElseIf String.IsNullOrWhiteSpace(y) Then
					iRes = -1
					Exit Try
				End If

				Dim SectX As String = x
				Dim SectY As String = y

				Try
					Dim cnvt As Converter(Of String, String) = New Converter(Of String, String)(AddressOf PadIPSegment)

					Dim ipX() As String = Array.ConvertAll(Split(SectX, "."), cnvt)
					Dim ipY() As String = Array.ConvertAll(Split(SectY, "."), cnvt)

					Dim SortX As String = String.Format("{0}{1}{2}{3}", ipX)
					Dim SortY As String = String.Format("{0}{1}{2}{3}", ipY)
					iRes = StrComp(SortX, SortY)

				Catch
					iRes = StrComp(SectX, SectY)
				End Try

			Catch
				iRes = 0
			End Try

			Return iRes
		End Function
	End Class

	Public Class StopSignal
		Implements IDisposable

		Private m_Disposed As Boolean = False
		Private m_Stopped As Boolean = False
		''' <summary>
		''' Created in the constructor and set to Nothing by Dispose, so after disposal Reset and
		''' SetSignal hit their Catch and return False.
		''' </summary>
		Private m_Signal As Threading.ManualResetEvent = Nothing


		Public Sub New()

			m_Stopped = False
			m_Signal = New Threading.ManualResetEvent(False)
		End Sub

		Public ReadOnly Property Signal As Threading.ManualResetEvent
			Get
				Return m_Signal
			End Get
		End Property

		Public ReadOnly Property Stopped As Boolean
			Get
				Return m_Stopped
			End Get
		End Property

		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			Try
				If Not m_Disposed Then
					m_Disposed = True

					If disposing Then
						' Dispose of managed objects here.
						If m_Signal IsNot Nothing Then
							m_Signal.Dispose()
							m_Signal = Nothing
						End If

					End If
				End If

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
			End Try
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
			Try
				Dispose(True)
				GC.SuppressFinalize(Me)

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
			End Try
		End Sub

		Public Function Reset() As Boolean
			Dim bRes As Boolean

			Try
				m_Stopped = False
				bRes = m_Signal.Reset()

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
				bRes = bRes
			End Try

			Return bRes
		End Function

		Public Function SetSignal() As Boolean
			Dim bRes As Boolean

			Try
				' Stopped is raised before the event is set, so the flag is already True when
				' waiters are released.
				m_Stopped = True
				bRes = m_Signal.Set()

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
				bRes = bRes
			End Try

			Return bRes
		End Function
	End Class

	Public Class TestBaseSorter
		Inherits Comparer(Of TestBase)


		Protected m_IPSorter As IPAddressSorter
		Private m_MethodSorter As TestMethodSorter
		Private m_DevTypes As Dictionary(Of Integer, DeviceType)

		Public Property UseTestMethod As Boolean = False


		Public Sub New()
			m_IPSorter = New IPAddressSorter
			m_MethodSorter = New TestMethodSorter
		End Sub

		Public Property DevTypes As Dictionary(Of Integer, DeviceType)
			Get
				Return m_DevTypes
			End Get
			Set(ByVal value As Dictionary(Of Integer, DeviceType))
				m_DevTypes = value
			End Set
		End Property

		''' <summary>
		''' Nothing sorts after any item. Keys are tried in turn while the earlier ones tie: test
		''' method (only when UseTestMethod is set), device-type description, case-insensitive
		''' title, then DisplayIP. An exception returns whatever result had been reached.
		''' </summary>
		Public Overrides Function Compare(ByVal x As TestBase, ByVal y As TestBase) As Integer
			Dim iRes As Integer
			Dim xDT As Integer
			Dim yDT As Integer
			Dim DTdescX As String = ""
			Dim DTdescY As String = ""

			Try
				iRes = 0
				If x Is Nothing And y Is Nothing Then
					iRes = 0

				ElseIf x Is Nothing Then
					iRes = 1

				ElseIf y Is Nothing Then
					iRes = -1

				Else
					If UseTestMethod Then
						iRes = m_MethodSorter.Compare(x.TestMethod, y.TestMethod)
					End If

					If iRes = 0 Then
						' sort devices on the same entry by device type, title, and IP address
						xDT = x.DevType
						yDT = y.DevType
						' Descriptions are looked up only when the type codes differ and DevTypes
						' is set. A type with no entry gets an empty description and sorts after
						' one that has a description, and two missing descriptions tie, so the
						' title decides.
						If xDT <> yDT And m_DevTypes IsNot Nothing Then
							If m_DevTypes.ContainsKey(xDT) Then DTdescX = m_DevTypes(xDT).Description
							If m_DevTypes.ContainsKey(yDT) Then DTdescY = m_DevTypes(yDT).Description

							If DTdescX.Length > 0 And DTdescY.Length > 0 Then
								iRes = StrComp(DTdescX, DTdescY, CompareMethod.Text)
							ElseIf DTdescX.Length = 0 And DTdescY.Length = 0 Then
								iRes = 0
							ElseIf DTdescX.Length = 0 Then
								iRes = 1
							Else
								iRes = -1
							End If
						End If

						If iRes = 0 Then
							iRes = StrComp(x.Title, y.Title, CompareMethod.Text)
							If iRes = 0 Then
								iRes = m_IPSorter.Compare(x.DisplayIP, y.DisplayIP)
							End If
						End If
					End If
				End If

			Catch
			End Try

			Return iRes
		End Function
	End Class

End Namespace
