' Integer version constants: TRACK_VERSION is 8 and the SV_ values run from 2 to 8, with two pairs
' sharing a value (3 and 8) and the largest equal to TRACK_VERSION.
Namespace Trackers
Public Module TrackConstants
    Public Const TRACK_VERSION As Integer = 8

    Public Const SV_SYSLOG_OPTIONS As Integer = 2
    Public Const SV_HBEAT_BOOLEAN_FIX As Integer = 3
    Public Const SV_VALERT_SETTINGS As Integer = 3
    Public Const SV_MQTT_SETTINGS As Integer = 4
    Public Const SV_MQTT_AREA_ID As Integer = 5
    Public Const SV_MAIL_SCHEDULE As Integer = 6
    Public Const SV_FIRE_PANEL As Integer = 7
    Public Const SV_MAIL_SECURE As Integer = 8
    Public Const SV_MAIL_INIT_MSG As Integer = 8
End Module
End Namespace
