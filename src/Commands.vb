Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core

''' <summary>
''' The module's commands. They are registered in the app space, where the host grants them and
''' the toolbar button shows a command's Text.
''' </summary>
Public Class Commands
    Public Const ADE_NodeConfig As String = "ADE_NodeConfig"
    Public Const ADE_NodeAssign As String = "ADE_NodeAssign"

    Public Shared Sub RegisterCommands(ds As ISHDataSource, appSpace As ApplicationSpace)
        appSpace.RegisterCommand(New UICommand(ADE_NodeConfig, "Datenpunkte warten"))
        appSpace.RegisterCommand(New UICommand(ADE_NodeAssign, "Datenpunkt zuweisen"))
    End Sub
End Class
