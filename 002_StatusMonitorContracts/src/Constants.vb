''' <summary>
''' Holds the shared contract namespace and an action prefix built from it.
''' </summary>
Module Constants

    Public Const ContractNS As String = "Nortavio/StatusMonitor"
    Public Const BaseAction As String = ContractNS & "/IMonitorService/"
End Module
