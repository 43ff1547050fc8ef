Imports System.Collections.Concurrent
Imports System.Threading
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Regions
Imports TORRANOR.Framework.Core
Imports Unity

''' <summary>
''' The host's part, as far as ModuleADE needs it: what the host hands the module through its
''' Unity container, the active project with a default data source and any others, the current
''' document, and a SynchronizationContext for the module's UI thread. It adds no region: the
''' views are WPF.
''' </summary>
Public Class Host
    Public ReadOnly Property Container As IUnityContainer = New UnityContainer()
    Public ReadOnly Property EventAggregator As New EventAggregator()
    Public ReadOnly Property PlugInManager As New PlugInManager()
    Public ReadOnly Property DefaultDataSource As New ISHSqlServerDS("TORRANOR")
    Public ReadOnly Property AppSpace As ApplicationSpace

    Public Sub New(ParamArray dataSources() As ISHDataSource)
        AppSpace = New ApplicationSpace("Anlage", Container)
        Infrastructure.AppSpaces(AppSpace.Id) = AppSpace
        XMLProject.ActiveProject = New XMLProject() With {.DefaultDataSource = DefaultDataSource}
        XMLProject.ActiveProject.DataSources.Add(DefaultDataSource)
        XMLProject.ActiveProject.DataSources.AddRange(dataSources)
        XMLDoc.CurrentXMLDoc = New XMLDoc() With {.GraphDoc = New GraphDocument()}

        Dim regionManager As New TORRANORRegionManager(AppSpace)
        Container.RegisterInstance(AppSpace)
        Container.RegisterInstance(Of IEventAggregator)(EventAggregator)
        Container.RegisterInstance(Of IRegionManager)(regionManager)
        Container.RegisterInstance(regionManager)
        Container.RegisterInstance(Of IRegionViewRegistry)(New RegionViewRegistry())
        Container.RegisterInstance(New AppSpaceBootStrapper())
        Container.RegisterInstance(PlugInManager)
        Container.RegisterInstance(Of ISHDataSource)(DefaultDataSource)

        SynchronizationContext.SetSynchronizationContext(New UIThreadContext())
    End Sub

    ''' <summary>
    ''' The module's UI thread: what is posted to it runs there one after the other, in order.
    ''' </summary>
    Private Class UIThreadContext
        Inherits SynchronizationContext

        Private ReadOnly m_Posted As New BlockingCollection(Of Action)

        Public Sub New()
            Dim uiThread As New Thread(Sub()
                                           For Each posted In m_Posted.GetConsumingEnumerable()
                                               posted()
                                           Next
                                       End Sub) With {.IsBackground = True}
            uiThread.Start()
        End Sub

        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            m_Posted.Add(Sub() d(state))
        End Sub
    End Class

    ''' <summary>
    ''' Resolves the module from the container and initialises it, as the host's module loader does.
    ''' </summary>
    Public Function StartModule() As ModuleADE
        Dim adeModule = Container.Resolve(Of ModuleADE)()
        adeModule.Initialize()
        Return adeModule
    End Function
End Class
