Imports ADECommon
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core
Imports Xunit

' The module's data library and the host keep shared state, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ModuleStartTests

    <Fact>
    Public Sub Initialize_RegistersTheModuleCommandsInTheAppSpace()
        Dim host As New Host(New ISHSqlServerDS("ADE"))
        Using host.StartModule()
            Assert.Equal("Datenpunkte warten", host.AppSpace.GetCommand(Commands.ADE_NodeConfig).Text)
            Assert.NotNull(host.AppSpace.GetCommand(Commands.ADE_NodeAssign))
        End Using
    End Sub

End Class
