' Maps optional features to the lowest contract version that supports each one, and groups a fixed
' namespace string with three header-name constants.
Imports StatusMonitor.DataItems

Namespace Support

	Public Class VersionInfo

		''' <summary>
		''' Returns True only when ContractVers reaches the feature's required version. For example,
		''' ContractVers 5 gives True for TestThresh (3) but False for LineMetrics (6). Features
		''' without a Case, and any exception, give False.
		''' </summary>
		Public Shared Function HasFeature(ByVal ContractVers As Integer, ByVal fType As Enums.FeatureTypes) As Boolean
			Dim bRes As Boolean = False

			Try
				Dim HasVers = True
				Dim ReqVers As Integer

				Select Case fType
					Case Enums.FeatureTypes.DevMethod
						ReqVers = 2

					Case Enums.FeatureTypes.TestThresh
						ReqVers = 3

					Case Enums.FeatureTypes.DefRetryAttempts
						ReqVers = 4

					Case Enums.FeatureTypes.DevTypeTests
						ReqVers = 5

					Case Enums.FeatureTypes.LineMetrics
						ReqVers = 6

					Case Enums.FeatureTypes.MaintOptions
						ReqVers = 7

					Case Enums.FeatureTypes.FileTimestamps,
						 Enums.FeatureTypes.RemoveFiles,
						 Enums.FeatureTypes.XFeatureOps

						ReqVers = 8

					Case Else
						HasVers = False
						ReqVers = 0
				End Select

				If HasVers And ReqVers > 0 Then
					bRes = ContractVers >= ReqVers
				End If

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
			End Try

			Return bRes
		End Function
	End Class

	Public Class CustomHeaders
		Public Const NAME_SPACE As String = "Nortavio.VIPStatusMonitor"

		Public Const CLIENT_ID As String = "ClientID"
		Public Const ACCESS_TOKEN As String = "AccessToken"
		Public Const SYSTEM_ID As String = "MonitorSystemID"
	End Class

End Namespace
