''' <summary>
''' Region names for placing the module's views. They must match the names used where the
''' regions are declared.
''' </summary>
Public Class Regions
    Public Const Region_ElementInfo As String = "ADE_ElementInfo"
    Public Const Region_NodeAssign As String = "ADE_NodeAssign"
    Public Const Region_SystemState As String = "ADE_SystemState"
    ''' <summary>
    ''' The host's toolbar region, where the node-configuration button goes.
    ''' </summary>
    Public Const MainToolBar As String = "MainToolBar"
End Class
