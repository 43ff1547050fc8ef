' Stand-in for the host framework's application space, commands, view model base and plant
' element access (TORRANOR.Framework.Core): a plain stand-in with the members this module calls.
Imports System.ComponentModel
Imports System.Windows.Input
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Regions
Imports TORRANOR.Framework.Core.Events
Imports Unity

Namespace TORRANOR.Framework.Core

    Public Class Infrastructure
        Public Shared ReadOnly Property AppSpaces As New Dictionary(Of Guid, ApplicationSpace)
    End Class

    ''' <summary>
    ''' One working area of the host, with its container and its commands. The stand-in grants
    ''' every registered command; the host's rights check is not rebuilt.
    ''' </summary>
    Public Class ApplicationSpace
        Private ReadOnly m_Commands As New Dictionary(Of String, UICommand)

        Public Sub New(name As String, container As IUnityContainer)
            Me.Name = name
            UnityContainer = container
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Id As Guid = Guid.NewGuid()
        Public ReadOnly Property UnityContainer As IUnityContainer

        Public Sub RegisterCommand(command As UICommand)
            m_Commands(command.Name) = command
        End Sub

        Public Function GetCommand(name As String) As UICommand
            Dim command As UICommand = Nothing
            m_Commands.TryGetValue(name, command)
            Return command
        End Function

        Public Function CanCommandExecute(commandId As Guid) As Boolean
            Return m_Commands.Values.Any(Function(command) command.Id = commandId)
        End Function

        Public Function CanCommandExecute(commandName As String, param As Object) As Boolean
            Return m_Commands.ContainsKey(commandName)
        End Function
    End Class

    ''' <summary>
    ''' A command of an app space. Executing it runs the commands that modules registered on it.
    ''' </summary>
    Public Class UICommand
        Implements ICommand

        Public Sub New(name As String, text As String)
            Me.Name = name
            Me.Text = text
        End Sub

        Public ReadOnly Property Id As Guid = Guid.NewGuid()
        Public ReadOnly Property Name As String
        Public ReadOnly Property Text As String
        Public ReadOnly Property RegisteredCommands As New List(Of ICommand)

        Public Sub RegisterCommand(command As ICommand)
            RegisteredCommands.Add(command)
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            For Each registered In RegisteredCommands.ToArray()
                registered.Execute(parameter)
            Next
        End Sub
    End Class

    Public Class AppSpaceBootStrapper
        Public Event RegionAdded As EventHandler(Of RegionAddedEventArgs)
    End Class

    Public Class RegionAddedEventArgs
        Inherits EventArgs

        Public Sub New(region As IRegion)
            Me.Region = region
        End Sub

        Public ReadOnly Property Region As IRegion

        Public ReadOnly Property RegionName As String
            Get
                Return Region.Name
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Base of the view models. The full constructor follows the host's selection: the parameter
    ''' of TORRANOR_Object_Edit and TORRANOR_Object_View is kept in m_SelectedElement. Registered
    ''' commands bind in XAML by their name, as {Binding [CommandName]}.
    ''' </summary>
    Public Class ViewModelBase
        Implements INotifyPropertyChanged

        Protected m_ds As ISHDataSource
        Protected m_Container As IUnityContainer
        Protected m_AppSpace As ApplicationSpace
        Protected m_Eventaggregator As IEventAggregator
        Protected m_SelectedElement As SingleEntryCommandParameter
        Private ReadOnly m_RegisteredCommands As New Dictionary(Of String, ICommand)

        Public Sub New()
        End Sub

        Public Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As ISHDataSource)
            m_Eventaggregator = eventaggregator
            m_AppSpace = appSpace
            m_Container = container
            m_ds = ds
            eventaggregator.GetEvent(Of CommandExecutedEvent)().Subscribe(AddressOf OnCommandExecuted)
        End Sub

        Public ReadOnly Property AppSpace As ApplicationSpace
            Get
                Return m_AppSpace
            End Get
        End Property

        Default Public ReadOnly Property Item(commandName As String) As ICommand
            Get
                Return m_RegisteredCommands(commandName)
            End Get
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Protected Sub RegisterCommand(name As String, execute As Action(Of Object))
            RegisterCommand(Of Object)(name, execute, Nothing)
        End Sub

        Protected Sub RegisterCommand(Of T)(name As String, execute As Action(Of T), canExecute As Func(Of T, Boolean))
            m_RegisteredCommands(name) = New DelegateCommand(Of T)(execute, canExecute)
        End Sub

        Protected Sub RaiseCanExecuteChanged()
            For Each command As Object In m_RegisteredCommands.Values
                command.RaiseCanExecuteChanged()
            Next
        End Sub

        ''' <summary>
        ''' The host replays its command history here; the stand-in keeps none.
        ''' </summary>
        Protected Sub CheckCommandHistory(appSpace As ApplicationSpace)
        End Sub

        Protected Overridable Sub OnCommandExecuted(e As CommandExecutedEventArgs)
            If e.Command.Name = "TORRANOR_Object_Edit" OrElse e.Command.Name = "TORRANOR_Object_View" Then
                m_SelectedElement = CType(e.Param, SingleEntryCommandParameter)
            End If
        End Sub
    End Class

    Public Class PIDXEntry
        Public Sub New(hid As HID, guid As Guid)
            Me.HID = hid
            Me.GUID = guid
        End Sub

        Public ReadOnly Property HID As HID
        Public ReadOnly Property GUID As Guid
    End Class

    Public Class SingleEntryCommandParameter
        Public Sub New(hid As HID, guid As Guid, entry As PIDXEntry)
            Me.HID = hid
            Me.GUID = guid
        End Sub

        Public ReadOnly Property HID As HID
        Public ReadOnly Property GUID As Guid
    End Class

    ''' <summary>
    ''' A row of the host's element lists, as other modules' forms hand it to their controls.
    ''' </summary>
    Public Class DataRowViewWrapper
        Private ReadOnly m_Row As DataRowView

        Public Sub New(row As DataRowView)
            m_Row = row
        End Sub

        Default Public ReadOnly Property Item(columnName As String) As Object
            Get
                Return m_Row(columnName)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The plant elements and drawings of a data source: table Element (HID, GUID, Name,
    ''' ParentHID) and table Plan2HID (HID, DWF_NAME), as the host keeps them.
    ''' </summary>
    Public NotInheritable Class DataElements

        Private Shared Function Rows(ds As ISHDataSource, table As String, filter As String) As DataRow()
            Return If(ds.Data.Tables(table)?.Select(filter), New DataRow() {})
        End Function

        Private Shared Function HIDFilter(hid As String) As String
            Return "HID='" & hid.Replace("'", "''") & "'"
        End Function

        Public Shared Function SelectElement(ds As ISHDataSource, hid As HID, filter As String) As PIDXEntry
            Dim row = Rows(ds, "Element", HIDFilter(hid.ToString()) & If(filter = "", "", " AND " & filter)).FirstOrDefault()
            Return If(row Is Nothing, Nothing, New PIDXEntry(New HID(row("HID").ToString()), CType(row("GUID"), Guid)))
        End Function

        ''' <summary>
        ''' The names of the element and of its parents, at most levels of them, top down.
        ''' </summary>
        Public Shared Function SelectFullElementName(ds As ISHDataSource, hid As String, separator As String, levels As Integer) As String
            Dim names As New List(Of String)
            Dim row = Rows(ds, "Element", HIDFilter(hid)).FirstOrDefault()
            While row IsNot Nothing AndAlso names.Count < levels
                names.Insert(0, row("Name").ToString())
                row = Rows(ds, "Element", HIDFilter(row("ParentHID").ToString())).FirstOrDefault()
            End While
            Return String.Join(separator, names)
        End Function

        Public Shared Function GetAssociatedPlans2HID(ds As ISHDataSource, hid As String) As DataTable
            Dim result As New DataTable()
            result.Columns.Add("DWF_NAME", GetType(String))
            For Each row In Rows(ds, "Plan2HID", HIDFilter(hid))
                result.Rows.Add(row("DWF_NAME"))
            Next
            Return result
        End Function
    End Class

End Namespace
