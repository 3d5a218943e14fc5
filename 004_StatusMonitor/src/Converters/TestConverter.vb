' Translates test items between the internal test model and the service contract. ToContract
' flattens any TestBase into a Contracts.TestItem and turns the method, type and result enums into
' integers. ToClient and ToServer rebuild the two concrete DataItems classes from a contract with
' the reverse CType casts. ToResultParams copies only the identity, result, notify stamp and the
' three parameter blocks. Nested parameter blocks go through their own converters, and every
' method returns Nothing for a Nothing input.
Option Explicit On
Option Infer On
Option Strict On

Imports StatusMonitor.Enums

Namespace Converters
    Public Class TestConverter

#Region "TestBase to TestItem"
        ''' <summary>
        ''' Takes the base type so that TestClient and TestServer instances share one mapping; both
        ''' ToContract overloads in TestStateResultConverter call this method.
        ''' </summary>
        Public Shared Function ToContract(ByVal Item As DataItems.TestBase) As Contracts.TestItem
            If Item Is Nothing Then Return Nothing
            Dim ContractItem As New Contracts.TestItem With {
                .ItemID = Item.ItemID,
                .Title = Item.Title,
                .Description = Item.Description,
                .MacAddress = Item.MacAddress,
                .DevType = Item.DevType,
                .TestMethod = CType(Item.TestMethod, Integer),
                .ItemType = CType(Item.ItemType, Integer),
                .PrimaryIP = Item.PrimaryIP,
                .SecondaryIP = Item.SecondaryIP,
                .VirtualIP = Item.VirtualIP,
                .Port = Item.Port,
                .Disabled = Item.Disabled,
                .Result = CType(Item.Result, Integer),
                .NotifyStamp = Item.NotifyStamp,
                .MonitorParams = Converters.MonitorResponseConverter.Convert(Item.MonitorParams),
                .ExtSuperParams = Converters.ExtSuperResponseConverter.Convert(Item.ExtSuperParams),
                .FirePanelParams = Converters.FirePanelDataConverter.Convert(Item.FirePanelParams)
            }
            Return ContractItem
        End Function
        ''' <summary>
        ''' ToClient and ToServer differ only in the class they construct. A field added to the
        ''' contract has to be mapped here, in ToServer and in ToContract, or it is silently dropped
        ''' in that direction.
        ''' </summary>
        Public Shared Function ToClient(ByVal Item As Contracts.TestItem) As DataItems.TestClient
            If Item Is Nothing Then Return Nothing
            Dim ClientItem As New DataItems.TestClient With {
                .ItemID = Item.ItemID,
                .Title = Item.Title,
                .Description = Item.Description,
                .MacAddress = Item.MacAddress,
                .DevType = Item.DevType,
                .TestMethod = CType(Item.TestMethod, TestMethods),
                .ItemType = CType(Item.ItemType, TestTypes),
                .PrimaryIP = Item.PrimaryIP,
                .SecondaryIP = Item.SecondaryIP,
                .VirtualIP = Item.VirtualIP,
                .Port = Item.Port,
                .Disabled = Item.Disabled,
                .Result = CType(Item.Result, TestResults),
                .NotifyStamp = Item.NotifyStamp,
                .MonitorParams = Converters.MonitorResponseConverter.Convert(Item.MonitorParams),
                .ExtSuperParams = Converters.ExtSuperResponseConverter.Convert(Item.ExtSuperParams),
                .FirePanelParams = Converters.FirePanelDataConverter.Convert(Item.FirePanelParams)
            }
            Return ClientItem
        End Function
        Public Shared Function ToServer(ByVal Item As Contracts.TestItem) As DataItems.TestServer
            If Item Is Nothing Then Return Nothing
            Dim ServerItem As New DataItems.TestServer With {
                .ItemID = Item.ItemID,
                .Title = Item.Title,
                .Description = Item.Description,
                .MacAddress = Item.MacAddress,
                .DevType = Item.DevType,
                .TestMethod = CType(Item.TestMethod, TestMethods),
                .ItemType = CType(Item.ItemType, TestTypes),
                .PrimaryIP = Item.PrimaryIP,
                .SecondaryIP = Item.SecondaryIP,
                .VirtualIP = Item.VirtualIP,
                .Port = Item.Port,
                .Disabled = Item.Disabled,
                .Result = CType(Item.Result, TestResults),
                .NotifyStamp = Item.NotifyStamp,
                .MonitorParams = Converters.MonitorResponseConverter.Convert(Item.MonitorParams),
                .ExtSuperParams = Converters.ExtSuperResponseConverter.Convert(Item.ExtSuperParams),
                .FirePanelParams = Converters.FirePanelDataConverter.Convert(Item.FirePanelParams)
            }
            Return ServerItem
        End Function
#End Region

#Region "TestBase to ResultParams"
        ''' <summary>
        ''' Title, description, addresses, port and Disabled are not copied here, so ItemID is the
        ''' only link from this result back to the full test item.
        ''' </summary>
        Public Shared Function ToResultParams(ByVal Item As DataItems.TestBase) As Contracts.ResultParams
            If Item Is Nothing Then Return Nothing
            Dim EntryItem As New Contracts.ResultParams With {
                .ItemID = Item.ItemID,
                .Result = CType(Item.Result, Integer),
                .NotifyStamp = Item.NotifyStamp,
                .MonitorParams = Converters.MonitorResponseConverter.Convert(Item.MonitorParams),
                .ExtSuperParams = Converters.ExtSuperResponseConverter.Convert(Item.ExtSuperParams),
                .FirePanelParams = Converters.FirePanelDataConverter.Convert(Item.FirePanelParams)
            }
            Return EntryItem
        End Function
#End Region

    End Class
End Namespace
