Imports ADECommon
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core
Imports Xunit

' The module's data library and the host keep shared state, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test builds its own Host and data sources and disposes the started module at the end.
''' </summary>
Public Class ModuleStartTests

    <Fact>
    Public Sub Initialize_RegistersTheModuleCommandsInTheAppSpace()
        Dim host As New Host(New ISHSqlServerDS("ADE"))
        Using host.StartModule()
            ' The NodeConfig command must appear in the AppSpace with its display text.
            Assert.Equal("Datenpunkte warten", host.AppSpace.GetCommand(Commands.ADE_NodeConfig).Text)
            Assert.NotNull(host.AppSpace.GetCommand(Commands.ADE_NodeAssign))
        End Using
    End Sub

    <Fact>
    Public Sub Initialize_TakesTheFirstDataSourceNamedADE_WhateverItsCase()
        ' The list holds "Planung", then "aDe", then "ADE", so the lookup must ignore case and
        ' stop at the first match, "aDe".
        Dim other As New ISHSqlServerDS("Planung"), ade As New ISHSqlServerDS("aDe"), second As New ISHSqlServerDS("ADE")
        Dim host As New Host(other, ade, second)
        Using host.StartModule()
            Assert.True(ade.Data.Tables.Contains("ade.LogSource"))
            Assert.Equal(0, other.Data.Tables.Count + second.Data.Tables.Count + host.DefaultDataSource.Data.Tables.Count)
            ' The log source for the host's AppSpace has the name "Anlage".
            Assert.Equal("Anlage", DataInterface.GetSourceInfo(DataInterface.GetSourceId(host.AppSpace.Id))("Name"))
        End Using
    End Sub

    <Fact>
    Public Sub Initialize_TakesTheDefaultDataSource_WhenItHoldsTheADETables()
        Dim host As New Host(New ISHSqlServerDS("Planung"))
        ' The default database holds the ADE tables; the data library still works on another one.
        DataInterface.InitDataSource(host.DefaultDataSource)
        ' The data library now points at "Vorher", yet the module must still pick the default
        ' source, which holds the ADE tables.
        DataInterface.InitDataSource(New ISHSqlServerDS("Vorher"))
        Using host.StartModule()
            ' The default source gets one log source row for each AppSpace.
            Assert.Equal(Infrastructure.AppSpaces.Count, host.DefaultDataSource.Data.Tables("ade.LogSource").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Initialize_WithoutAnADESource_InitialisesNoData_ButRegistersItsParts()
        Dim planung As New ISHSqlServerDS("Planung")
        Dim host As New Host(planung)
        Using host.StartModule()
            ' No tables are made anywhere, but the command and the "ADE" data provider are still
            ' registered.
            Assert.Equal(0, planung.Data.Tables.Count + host.DefaultDataSource.Data.Tables.Count)
            Assert.NotNull(host.AppSpace.GetCommand(Commands.ADE_NodeConfig))
            Assert.True(host.PlugInManager.ElementsDataProviders.ContainsKey("ADE"))
        End Using
    End Sub

    <Fact>
    Public Sub Initialize_OnEveryStart_KeepsOneProviderAndOneLogSourcePerAppSpace()
        Dim host As New Host(New ISHSqlServerDS("ADE"))
        ' A second AppSpace, "Betrieb", is added to the shared AppSpaces table before start, so it
        ' must get its own log source.
        Dim second As New ApplicationSpace("Betrieb", host.Container)
        Infrastructure.AppSpaces(second.Id) = second
        Using host.StartModule()
            Dim firstProvider = host.PlugInManager.ElementsDataProviders("ADE")
            ' Starting the module again must not add a second provider or duplicate any log
            ' source.
            Using host.StartModule()
                Assert.Same(firstProvider, Assert.Single(host.PlugInManager.ElementsDataProviders.Values))
                Assert.Equal(Infrastructure.AppSpaces.Count, DataInterface.GetSources().Rows.Count)
                Assert.Equal(1, DataInterface.GetSources().Select("Name='Betrieb'").Length)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Initialize_WhenTheADESourceIsNoSqlServerSource_StopsBeforeTheProviderAndLogSources()
        ' The source is named "ADE" but is a plain ISHDataSource and not an ISHSqlServerDS.
        Dim ade As New ISHDataSource("ADE")
        Dim host As New Host(ade)
        Using host.StartModule()
            Assert.NotNull(host.AppSpace.GetCommand(Commands.ADE_NodeConfig))
            ' Start-up stops after registering the commands, so no provider is added and no tables
            ' are made.
            Assert.Empty(host.PlugInManager.ElementsDataProviders)
            Assert.Equal(0, ade.Data.Tables.Count)
        End Using
    End Sub

End Class
