Imports Settings = StatusMonitor.Settings
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    ''' <summary>
    ''' Nothing gives Nothing in both directions, and apart from the mail times every member is set
    ''' inside one object initializer.
    ''' </summary>
    Public Class MailSettingsConverter
        ''' <summary>
        ''' Enums travel as integers. The mail times go over as a copy of the settings' list.
        ''' </summary>
        Public Shared Function Convert(Item As Settings.MailSettings) As Contracts.MailSettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' SecureType and MailMode become the integer values of their enums; ToAddressList
                ' and the other strings are assigned as they are, with no address check here.
                Return New Contracts.MailSettings With {
                    .Enabled = Item.Enabled,
                    .FromAddress = Item.FromAddress,
                    .ToAddressList = Item.ToAddressList,
                    .Domain = Item.Domain,
                    .Host = Item.Host,
                    .Port = Item.Port,
                    .ServerTimeout = Item.ServerTimeout,
                    .UseSSL = Item.UseSSL,
                    .SecureType = CType(Item.SecureType, Integer),
                    .IgnoreCerts = Item.IgnoreCerts,
                    .AuthRequired = Item.AuthRequired,
                    .UserName = Item.UserName,
                    .Passwd = Item.Passwd,
                    .UseCurrentPasswd = Item.UseCurrentPasswd,
                    .BufferMultiple = Item.BufferMultiple,
                    .BufferTimeout = Item.BufferTimeout,
                    .MailMode = CType(Item.MailMode, Integer),
                    .SendNormal = Item.SendNormal,
                    .InitMsg = Item.InitMsg,
                    .MailTimes = Item.GetMailTimes()
                }
            End If
        End Function
        ''' <summary>
        ''' SetMailTimes copies the contract's list; a Nothing list leaves no mail times.
        ''' </summary>
        Public Shared Function Convert(Item As Contracts.MailSettings) As Settings.MailSettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' SecureType and MailMode are cast back with CType, which keeps a number that is
                ' not a defined Enums.SecureMailTypes or Enums.MailModes value. The mail times are
                ' left out of this initializer and are set afterwards through SetMailTimes.
                Dim rVal As New Settings.MailSettings With {
                    .Enabled = Item.Enabled,
                    .FromAddress = Item.FromAddress,
                    .ToAddressList = Item.ToAddressList,
                    .Domain = Item.Domain,
                    .Host = Item.Host,
                    .Port = Item.Port,
                    .ServerTimeout = Item.ServerTimeout,
                    .UseSSL = Item.UseSSL,
                    .SecureType = CType(Item.SecureType, Enums.SecureMailTypes),
                    .IgnoreCerts = Item.IgnoreCerts,
                    .AuthRequired = Item.AuthRequired,
                    .UserName = Item.UserName,
                    .Passwd = Item.Passwd,
                    .UseCurrentPasswd = Item.UseCurrentPasswd,
                    .BufferMultiple = Item.BufferMultiple,
                    .BufferTimeout = Item.BufferTimeout,
                    .MailMode = CType(Item.MailMode, Enums.MailModes),
                    .SendNormal = Item.SendNormal,
                    .InitMsg = Item.InitMsg
                }
                ' Runs once the object exists; because the list is copied, an entry added to the
                ' contract's MailTimes after this call does not reach the settings.
                rVal.SetMailTimes(Item.MailTimes)
                Return rVal
            End If
        End Function
    End Class
End Namespace
