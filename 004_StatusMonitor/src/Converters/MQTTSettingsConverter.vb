Imports Settings = StatusMonitor.Settings
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    ''' <summary>
    ''' Every member is copied both ways, including Passwd and UseCurrentPasswd, and this converter
    ''' neither chooses between them nor alters either.
    ''' </summary>
    Public Class MQTTSettingsConverter
        Public Shared Function Convert(Item As Settings.MQTTSettings) As Contracts.MQTTSettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' MsgFormat goes over as the integer value of its enum; the strings and the port
                ' pass through unchanged, so an empty ServerName or Topic is not caught here.
                Return New Contracts.MQTTSettings With {
                    .Enabled = Item.Enabled,
                    .InitMsg = Item.InitMsg,
                    .ServerName = Item.ServerName,
                    .ServerPort = Item.ServerPort,
                    .Topic = Item.Topic,
                    .AuthRequired = Item.AuthRequired,
                    .UserName = Item.UserName,
                    .Passwd = Item.Passwd,
                    .UseCurrentPasswd = Item.UseCurrentPasswd,
                    .UseSecure = Item.UseSecure,
                    .MsgFormat = CType(Item.MsgFormat, Integer),
                    .AreaID = Item.AreaID
                }
            End If
        End Function
        ''' <summary>
        ''' MsgFormat is cast back to Enums.MQTTFormats with CType, which keeps a number that names
        ''' no format.
        ''' </summary>
        Public Shared Function Convert(Item As Contracts.MQTTSettings) As Settings.MQTTSettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                Return New Settings.MQTTSettings With {
                    .Enabled = Item.Enabled,
                    .InitMsg = Item.InitMsg,
                    .ServerName = Item.ServerName,
                    .ServerPort = Item.ServerPort,
                    .Topic = Item.Topic,
                    .AuthRequired = Item.AuthRequired,
                    .UserName = Item.UserName,
                    .Passwd = Item.Passwd,
                    .UseCurrentPasswd = Item.UseCurrentPasswd,
                    .UseSecure = Item.UseSecure,
                    .MsgFormat = CType(Item.MsgFormat, Enums.MQTTFormats),
                    .AreaID = Item.AreaID
                }
            End If
        End Function
    End Class
End Namespace
