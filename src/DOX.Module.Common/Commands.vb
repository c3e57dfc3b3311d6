Namespace Global.DOX.Module.Common
    ''' <summary>
    ''' Names of the commands (TORTERIO_DOX.COMMAND) an app space lets its groups execute.
    ''' </summary>
    Public Class Commands
        Public Const INV_ShowInventory As String = "INV_ShowInventory"
        Public Const INV_ShowAllInventory As String = "INV_ShowAllInventory"
        Public Const INV_EditInventory As String = "INV_EditInventory"
        Public Const INV_CreateShortInventory As String = "INV_CreateShortInventory"
        Public Const INV_ShowAPILogs As String = "INV_ShowAPILogs"
    End Class
End Namespace
