' Public constants for the device type and the status type, version and state strings used in
' status reports.
Namespace JSON
Module JsonConstants
	Public Const REPORT_DEVICE_TYPE As String = "VSM"

	Public Const STATUS_TYPE As String = "status"
	Public Const STATUS_VERS As Integer = 1
	Public Const STATUS_UP As String = "up"
	Public Const STATUS_DOWN As String = "down"
	Public Const STATUS_WARN As String = "warn"
	Public Const STATUS_TEST As String = "test"
	Public Const STATUS_ALARM As String = "alarm"
	Public Const STATUS_DISABLED As String = "disabled"
End Module
End Namespace
