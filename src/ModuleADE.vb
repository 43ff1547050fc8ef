' Plugs the ADE features into a Prism host. Initialize registers commands and fills the toolbar
' and the ADE regions, including regions created later. It also subscribes to aggregator events,
' chooses a data source, registers a data provider and creates one log source per app space. SQL
' change notifications from a separate data source come in off the UI thread, are posted to the
' context captured in the constructor, and restart a one-shot 2-second timer. When the timer
' fires, work is posted back, the provider republishes the current document and the shared
' DataChanged event is raised, so a burst of changes ends in one publish.
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports System.Windows.Markup
Imports ADECommon
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports TORRANOR.Framework.Core.Infrastructure
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.LogHandler
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Modularity
Imports Microsoft.Practices.Prism.Regions
Imports Unity

<[Module](ModuleName:="ADEModule", OnDemand:=False)> _
Public Class ModuleADE
    Implements IModule
    Implements IDisposable

    Private m_AppsSpace As ApplicationSpace
    Private m_Container As IUnityContainer
    Private m_Regionmanager As IRegionManager
    Private m_Registry As IRegionViewRegistry
    Private m_EventAggregator As IEventAggregator
    Private m_ds As ISHDataSource
    Private m_PManager As PlugInManager
    Private m_DataProvider As ADEDataProvider
    Private m_ShowNodeConfigCommand As DelegateCommand(Of Object)

    ''' <summary>
    ''' One-shot debounce timer that is restarted on each change and fires 2000 ms after the last
    ''' one.
    ''' </summary>
    Private m_DataChangedRetriggerTimer As System.Timers.Timer
    ''' <summary>
    ''' Holds the latest notification, which DataChanged passes on; earlier ones in a burst are
    ''' overwritten.
    ''' </summary>
    Private m_SqlChangeEventArgs As SqlNotificationEventArgs
    ''' <summary>
    ''' Context of the constructing thread, used to marshal notification and timer callbacks back
    ''' onto it.
    ''' </summary>
    Private m_UIThreadCtx As SynchronizationContext
    Private m_LastQueryTime As Date


    Public Sub New(appSpace As ApplicationSpace, container As IUnityContainer, regionmanager As IRegionManager, registry As IRegionViewRegistry, eventaggregator As IEventAggregator, PManager As PlugInManager, ds As ISHDataSource)
        m_AppsSpace = appSpace
        m_Container = container
        m_Regionmanager = regionmanager
        m_Registry = registry
        m_EventAggregator = eventaggregator
        m_PManager = PManager
        m_ds = ds

        ' The module must be created on the UI thread, otherwise Current can be Nothing and later
        ' Post calls fail.
        m_UIThreadCtx = SynchronizationContext.Current

        ' AutoReset False gives a single Elapsed per start, and Enabled False keeps the timer idle
        ' until the first change.
        m_DataChangedRetriggerTimer = New System.Timers.Timer(2000) With {.Enabled = False, .AutoReset = False}
        AddHandler m_DataChangedRetriggerTimer.Elapsed, AddressOf OnTimerElapsed
    End Sub

    Public Sub Initialize() Implements IModule.Initialize
        Try
            Commands.RegisterCommands(m_ds, m_AppsSpace)

            ' Created before any region is processed because the toolbar case registers this
            ' command.
            m_ShowNodeConfigCommand = New DelegateCommand(Of Object)(AddressOf OnShowNodeConfigDialog)

            ' Later regions arrive through RegionAdded, while regions that already exist are
            ' replayed by hand below so they are filled too.
            Dim bootstrapper As AppSpaceBootStrapper = m_Container.Resolve(Of AppSpaceBootStrapper)()
            AddHandler bootstrapper.RegionAdded, AddressOf OnRegionAdded

            For Each region In m_Regionmanager.Regions
                OnRegionAdded(Nothing, New RegionAddedEventArgs(region))
            Next

            ' True asks Prism to keep a strong reference to these handlers.
            m_EventAggregator.GetEvent(Of CommandExecutedEvent)().Subscribe(AddressOf OnCommandExecuted, True)
            m_EventAggregator.GetEvent(Of XmlDocChangedEvent)().Subscribe(AddressOf OnXMLDocChanged, True)

            InitializeADE()
            RegisterProvider()
            CreateLogSourceForAppSpaces()

        Catch ex As Exception
            ' A failure at any step skips the remaining steps and is only logged.
            LogError(GetType(ModuleADE), "Fehler beim initialisieren des ADE Modules.", ex)
        End Try
    End Sub

    Private Sub CreateLogSourceForAppSpaces()
        ' Declared outside the loop so the handler can name the failing app space; one failure
        ' stops the remaining ones.
        Dim appSpace As ApplicationSpace = Nothing
        Try
            For Each appSpace In AppSpaces.Values
                DataInterface.CreateLogSource(appSpace.Name, LogValueTypes.InsertOnly, "", appSpace.Id)
            Next
        Catch ex As Exception
            LogError(GetType(Infrastructure), $"Fehler beim Erstellen der LogSource {appSpace.Name}.{Environment.NewLine}{ex.Message}", ex)
        End Try
    End Sub

    Private Sub OnRegionAdded(sender As Object, e As RegionAddedEventArgs)
        Try
            Dim dm As TORRANORRegionManager = m_Container.Resolve(Of TORRANORRegionManager)()

            Select Case e.RegionName
                Case Regions.MainToolBar
                    AddButtonToMainToolbar(e.Region, m_AppsSpace.GetCommand(Commands.ADE_NodeConfig), m_ShowNodeConfigCommand)

                Case "ADE_ElementInfo"
                    e.Region.Add(m_Container.Resolve(Of ElementInfo)())

                Case "ADE_NodeAssign"
                    dm.AddControlToRegionStatic(Of NodeAssign, NodesAssignViewModel)(e, m_AppsSpace, Commands.ADE_NodeAssign)

                Case "ADE_SystemState"
                    dm.AddControlToRegionStatic(Of ADESystemStatePanel)(e, m_AppsSpace)

            End Select
        Catch ex As Exception
            LogError(GetType(ModuleADE), "Fehler beim laden einer Region.", ex)
        End Try
    End Sub

    Private Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        Select Case e.Command.Name
            Case "TORRANOR_Object_Edit"
        End Select
    End Sub

    Private Sub AddButtonToMainToolbar(region As IRegion, cmd As UICommand, command As DelegateCommand(Of Object))
        ' With no UI command defined, no button is added.
        If cmd Is Nothing Then Return
        If m_AppsSpace.CanCommandExecute(cmd.Id) Then
            Dim button As New Controls.Button()

            button.Command = cmd
            button.Content = cmd.Text

            ' Guards against registering the same delegate twice when regions are replayed or
            ' re-added.
            If Not cmd.RegisteredCommands.Contains(command) Then
                cmd.RegisterCommand(command)
            End If

            region.Add(button)
        End If
    End Sub

#Region "Show Dialogs"

    Private Sub OnShowNodeConfigDialog(param As Object)
        ' Each open resolves a fresh view model, and ShowDialog blocks until the dialog closes.
        Dim dlg As FDialog = FDialog.CreateDialog(Of NodeConfig)("Datenpunkte warten", m_Container)
        dlg.UIPart.ViewModel = m_Container.Resolve(Of NodeConfigViewModel)()
        dlg.ShowDialog()
    End Sub

#End Region

#Region "Initializations"

    Private Sub InitializeADE()
        Dim ds As ISHSqlServerDS = Nothing
        ' The name match ignores case, and the first match wins.
        For Each dataSource As ISHDataSource In XMLProject.ActiveProject.DataSources
            If dataSource.Name.ToLower() = "ade" Then
                ds = dataSource
                Exit For
            End If
        Next

        If ds Is Nothing Then
            ' The zero-row query succeeds only if the ade schema table exists; any exception
            ' leaves ds Nothing.
            Try
                ' test if default datasource could be used
                XMLProject.ActiveProject.DefaultDataSource.RunQuery("select top 0 * from ade.LogSource")
                ds = XMLProject.ActiveProject.DefaultDataSource
            Catch ex As Exception

            End Try
        End If

        ' Without a data source there are no change notifications, but the provider is still
        ' registered afterwards.
        If ds Is Nothing Then Return

        DataInterface.InitDataSource(ds)

        ' when its a different ds subscribe to change events
        If ds IsNot XMLProject.ActiveProject.DefaultDataSource Then
            ' Only a separate data source gets debounced change handling; the default one does
            ' not.
            AddHandler ChangeNotifications.DataChanged, AddressOf OnNodeDataChanged

            Try
                ' A failure here is only a warning, and the handler stays attached.
                ChangeNotifications.StartChangeNotifications(ds)
            Catch ex As Exception
                LogWarn(GetType(ModuleADE), $"Fehler beim Initialisieren der ADE ChangeNotifications.{Environment.NewLine}{ex.Message}")
            End Try

            m_LastQueryTime = Now

        End If
    End Sub

    Private Sub RegisterProvider()
        ' Built on the injected data source m_ds, not on the one chosen in InitializeADE.
        m_DataProvider = New ADEDataProvider(m_PManager, m_ds)
        ' If a provider with this name already exists, it is kept.
        If Not m_PManager.ElementsDataProviders.ContainsKey(m_DataProvider.Name) Then
            m_PManager.ElementsDataProviders.Add(m_DataProvider.Name, m_DataProvider)
        End If
    End Sub

#End Region

#Region "Change Handling"

    Private Sub OnNodeDataChanged(sender As Object, e As SqlNotificationEventArgs)
        ' Notifications arrive on a background thread, and posting keeps all timer and state
        ' changes on the UI thread.
        m_UIThreadCtx.Post(AddressOf OnNodeDataChangedUIThread, e)
    End Sub

    Private Sub OnNodeDataChangedUIThread(state As Object)
        Try
            ' restart timer
            m_LastQueryTime = Now
            m_SqlChangeEventArgs = state
            ' Turning Enabled off and on restarts the countdown; for example, changes at 0 s, 1.5
            ' s and 3 s give one publish at 5 s.
            m_DataChangedRetriggerTimer.Enabled = False
            m_DataChangedRetriggerTimer.Enabled = True
        Catch ex As Exception

        End Try
    End Sub

    Private Sub OnTimerElapsed(sender As Object, e As EventArgs)
        Try
            m_DataChangedRetriggerTimer.Enabled = False

            ' Elapsed runs on a thread-pool thread, so publishing is moved to the UI context.
            m_UIThreadCtx.Post(Sub()
                                   OnTimerElapsedSync()
                               End Sub, e)

        Catch ex As Exception
            LogError(GetType(ModuleADE), "Error in DataChangedTimer Async.", ex)
        End Try
    End Sub

    Private Sub OnTimerElapsedSync()
        Try
            If m_DataProvider IsNot Nothing Then
                ' let the data provider publish the data
                m_DataProvider.PublishAll(XMLDoc.CurrentXMLDoc)
            End If

            ' Raised with the args of the most recent change in the burst.
            RaiseEvent DataChanged(Me, m_SqlChangeEventArgs)
        Catch ex As Exception
            LogError(GetType(ModuleADE), "Error in DataChangedTimer Sync.", ex)
        End Try
    End Sub

#End Region

#Region "Event Handlers"

    Private Sub OnXMLDocChanged(e As XmlDocChangedEventArgs)
        ' A document switch republishes at once, without waiting for the timer.
        If m_DataProvider IsNot Nothing Then
            m_DataProvider.PublishAll(XMLDoc.CurrentXMLDoc)
        End If

        If XMLDoc.CurrentXMLDoc?.GraphDoc IsNot Nothing Then
            XMLDoc.CurrentXMLDoc.GraphDoc.SetExternalDrawObjectsDelegate("TORRANOR.Module.ADE", AddressOf ExternalDraw, 99)
        End If
    End Sub

    Private Sub ExternalDraw(sender As Object, e As ExternalDrawObjectsEventArgs)
        Select Case e.OverlayDrawMode
            Case OverlayDrawModeCode.Finished
            Case OverlayDrawModeCode.ModifyObject
            Case OverlayDrawModeCode.[New]
            Case OverlayDrawModeCode.NewWait
            Case OverlayDrawModeCode.PreModifyMove
        End Select

    End Sub

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            'unregister from change notifications
            ChangeNotifications.StopChangeNotifications()
            RemoveHandler ChangeNotifications.DataChanged, AddressOf OnNodeDataChanged
            m_DataChangedRetriggerTimer.Dispose()
        End If
        ' Set after cleanup so later calls do nothing.
        disposedValue = True
    End Sub

#End Region

    ''' <summary>
    ''' Shared, so handlers are held by the type and receive changes from any instance.
    ''' </summary>
    Public Shared Event DataChanged(sender As Object, e As SqlNotificationEventArgs)

End Class
