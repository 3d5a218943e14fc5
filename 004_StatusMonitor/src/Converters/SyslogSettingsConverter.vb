' Maps syslog settings between the internal settings type and the contract type, in both
' directions. The log level, initial message and status time are copied directly. The address list
' is rebuilt entry by entry through SyslogAddressConverter. Each direction returns Nothing for a
' Nothing input, so a missing settings object stays missing on the other side.
Option Explicit On
Option Infer On
Option Strict On

Namespace Converters
    Public Class SyslogSettingsConverter

        Public Shared Function Convert(ByVal Item As StatusMonitor.Settings.SyslogSettings) As Contracts.SyslogSettings
            If Item Is Nothing Then Return Nothing
            Dim rVal As New Contracts.SyslogSettings With {
                .LogLevel = Item.LogLevel,
                .InitMsg = Item.InitMsg,
                .StatusTime = Item.StatusTime
            }
            ' The internal type exposes its addresses only through GetAddressList. rVal.Addresses
            ' is not created here, so the Add calls rely on the contract type supplying that list,
            ' and a Nothing address list leaves it as constructed.
            Dim AddressList As List(Of Settings.SyslogAddress) = Item.GetAddressList()
            If AddressList IsNot Nothing Then
                For Each entry As Settings.SyslogAddress In AddressList
                    Dim NextAddress As Contracts.SyslogAddress = SyslogAddressConverter.Convert(entry)
                    rVal.Addresses.Add(NextAddress)
                Next
            End If
            Return rVal
        End Function

        Public Shared Function Convert(ByVal Item As Contracts.SyslogSettings) As StatusMonitor.Settings.SyslogSettings
            If Item Is Nothing Then Return Nothing
            Dim rVal As New StatusMonitor.Settings.SyslogSettings With {
                .LogLevel = CType(Item.LogLevel, Enums.LogLevels),
                .InitMsg = Item.InitMsg,
                .StatusTime = Item.StatusTime
            }
            If Item.Addresses IsNot Nothing Then
                ' A fresh list is built and handed over whole through SetAddressList. When
                ' Item.Addresses is Nothing the setter is not called, and the new object keeps its
                ' default address list.
                Dim NewList As New List(Of StatusMonitor.Settings.SyslogAddress)
                For Each entry As Contracts.SyslogAddress In Item.Addresses
                    Dim NewAddress As StatusMonitor.Settings.SyslogAddress = SyslogAddressConverter.Convert(entry)
                    NewList.Add(NewAddress)
                Next
                rVal.SetAddressList(NewList)
            End If
            Return rVal
        End Function
    End Class
End Namespace
