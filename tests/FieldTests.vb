Imports System.Collections.Concurrent
Imports System.Threading
Imports ADECommon
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports Unity
Imports Xunit

''' <summary>
''' The field control's view model and its history dialog's, as the host's forms use them.
''' </summary>
Public Class FieldTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own host, data source and
    ''' started module, and Dispose shuts that module down afterwards.
    ''' </summary>
    Private ReadOnly m_Host As New Host(New ISHSqlServerDS("ADE"))
    Private ReadOnly m_Module As ModuleADE = m_Host.StartModule()

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Module.Dispose()
    End Sub

    ''' <summary>
    ''' A row of the host's element list, as a form hands it to its field control.
    ''' </summary>
    Private Shared Function ElementRow(hid As String) As DataRowViewWrapper
        ' DefaultView(0) is the table's only row as a DataRowView, which the wrapper indexes by
        ' column name.
        Dim table As New DataTable()
        table.Columns.Add("HID", GetType(String))
        table.Rows.Add(hid)
        Return New DataRowViewWrapper(table.DefaultView(0))
    End Function

    ''' <summary>
    ''' Every history built here is for element =K1, field Geprüft and unit 7. A Nothing node stands
    ''' for a field with no data point yet.
    ''' </summary>
    Private Function HistoryViewModel(node As Node, valueType As LogValueTypes) As CustomADEHistoryViewModel
        Return New CustomADEHistoryViewModel(m_Host.Container, m_Host.AppSpace, m_Host.EventAggregator, m_Host.DefaultDataSource, node, "=K1", valueType, 7, "Geprüft")
    End Function

    ''' <summary>
    ''' PickedDate takes the date as text through CStr in the current culture. The command is found
    ''' by its registered name.
    ''' </summary>
    Private Shared Sub AddValue(history As CustomADEHistoryViewModel, value As String, time As Date)
        history.NewValue = value
        history.PickedDate = CStr(time)
        history("CommandAddValue").Execute(Nothing)
    End Sub

    ''' <summary>
    ''' Gives Nothing until a value has created the field's data point.
    ''' </summary>
    Private Function FieldNode() As Node
        Return DataInterface.GetAssignedNode(DataInterface.GetSourceId(m_Host.AppSpace.Id), "=K1", "Geprüft")
    End Function

    <Fact>
    Public Async Function TheFieldControl_ShowsTheFormattedNewestValueOfItsField_AndNothingElsewhere() As Task
        ' False dated 2 Jan is added before True dated 1 Jan. Nein is expected, so the control
        ' shows the newest date, not the last entry.
        AddValue(HistoryViewModel(Nothing, LogValueTypes.BoolValue), "False", #1/2/2026#)
        AddValue(HistoryViewModel(FieldNode(), LogValueTypes.BoolValue), "True", #1/1/2026#)
        Dim field = m_Host.Container.Resolve(Of CustomADEFieldViewModel)()
        field.FieldName = "Geprüft"

        Await field.SelectedElementChanged(ElementRow("=K1"))
        Assert.Equal("Nein", field.DisplayText)

        ' =K2 has no value of its own, and a null row also clears the text.
        Await field.SelectedElementChanged(ElementRow("=K2"))
        Assert.Equal("", field.DisplayText)

        Await field.SelectedElementChanged(ElementRow("=K1"))
        Await field.SelectedElementChanged(Nothing)
        Assert.Equal("", field.DisplayText)
    End Function

    <Fact>
    Public Sub AnEarlierElementsLoadFinishingLast_LeavesTheNewerElementsValue()
        AddValue(HistoryViewModel(Nothing, LogValueTypes.BoolValue), "False", #1/2/2026#)
        Dim field = m_Host.Container.Resolve(Of CustomADEFieldViewModel)()
        field.FieldName = "Geprüft"
        ' Holds what the loads hand back to the UI thread, so the test says in which order they run.
        Dim uiThread As New HeldPosts()
        ' With this context current on the test thread, each await in SelectedElementChanged that
        ' does not finish at once posts its continuation here instead of running it.
        SynchronizationContext.SetSynchronizationContext(uiThread)

        ' A load done before its await hands nothing back, so the earlier one is started until one does.
        Do
        Loop While field.SelectedElementChanged(ElementRow("=K1")).IsCompleted
        ' Take blocks until the =K1 load posts, and holds that load unfinished.
        Dim earlierLoaded = uiThread.Posted.Take()
        ' The =K2 load ends first. If it awaited, its posted continuation is taken and run at
        ' once.
        If Not field.SelectedElementChanged(ElementRow("=K2")).IsCompleted Then uiThread.Posted.Take()()
        ' Finishing the =K1 load last must not put its Nein over the empty text of =K2.
        earlierLoaded()

        Assert.Equal("", field.DisplayText)
    End Sub

    Private Class HeldPosts
        Inherits SynchronizationContext

        Public ReadOnly Posted As New BlockingCollection(Of Action)

        ''' <summary>
        ''' Each post is queued with its state. Send is not overridden, so synchronous sends still
        ''' run in place.
        ''' </summary>
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            Posted.Add(Sub() d(state))
        End Sub
    End Class

    <Fact>
    Public Sub AddingAValue_CreatesAndLinksTheFieldsDataPointOnce_LogsIt_AndTellsListeners()
        Dim told As New List(Of ADEFieldValueChangedEventArgs)
        m_Host.EventAggregator.GetEvent(Of ADEFieldValueChangedEvent)().Subscribe(AddressOf told.Add)
        Dim history = HistoryViewModel(Nothing, LogValueTypes.IntegerValue)

        AddValue(history, "12", #1/1/2026#)
        AddValue(history, "13", #12/1/2025#)

        Dim node = FieldNode()
        Assert.Equal("TORRANOR_COLUMVALUE_Geprüft_=K1", node.Name)
        Assert.Equal(LogValueTypes.IntegerValue, node.ValueType)
        ' A single node row carries that name after two adds, and its UnitId is the 7 given to the
        ' history.
        Assert.Equal(7, Assert.Single(DataInterface.GetNodes(node.SourceId).Select("Name='" & node.Name & "'"))("UnitId"))
        ' The history is in date order, oldest first, so 13 (1 Dec 2025) comes before 12 (1 Jan
        ' 2026). The node's value is 13, the value entered last.
        Assert.Equal({"13", "12"}, history.HistoryElements.Cast(Of DataRowView)().Select(Function(row) row("DisplayValue")))
        Assert.Equal(13, node.Value)
        ' Each added value publishes one change event with the field name and HID, then clears the
        ' input and sets DoReload.
        Assert.Equal(2, told.Count)
        Assert.Equal("Geprüft", told(0).FieldName)
        Assert.Equal("=K1", told(0).HID)
        Assert.Equal("", history.NewValue)
        Assert.True(history.DoReload)
    End Sub

    <Theory>
    <InlineData(LogValueTypes.StringValue, "offen", "offen")>
    <InlineData(LogValueTypes.BoolValue, "True", "Ja")>
    Public Sub TheHistory_ShowsEachValueTypeFromItsColumn(valueType As LogValueTypes, value As String, shown As String)
        AddValue(HistoryViewModel(Nothing, valueType), value, #1/1/2026#)

        ' Given the node that the first history created, a new history reads the value back. True
        ' in a bool field shows as Ja.
        Dim history = HistoryViewModel(FieldNode(), valueType)

        Assert.Equal(shown, history.HistoryElements(0)("DisplayValue"))
    End Sub

    <Fact>
    Public Sub TheFirstValueOfANewField_WithNoDateChosen_IsLoggedNow()
        Dim history = HistoryViewModel(Nothing, LogValueTypes.IntegerValue)
        history.NewValue = "12"

        history("CommandAddValue").Execute(Nothing)

        ' With no date chosen, the value is logged at the current time. The range allows one
        ' minute.
        Assert.InRange(FieldNode().ValueTime, Now.AddMinutes(-1), Now)
    End Sub

    <Fact>
    Public Sub AnEmptyValue_StoresNothing()
        Dim history = HistoryViewModel(Nothing, LogValueTypes.IntegerValue)

        AddValue(history, "", #1/1/2026#)

        ' An empty value creates no data point and asks for no reload.
        Assert.Null(FieldNode())
        Assert.False(history.DoReload)
    End Sub

    <Fact>
    Public Sub AnUnreadableDate_LogsNoValue_AndKeepsTheInput()
        Dim history = HistoryViewModel(Nothing, LogValueTypes.IntegerValue)
        history.NewValue = "12"
        history.PickedDate = "kein Datum"

        history("CommandAddValue").Execute(Nothing)

        ' The data point exists here, since FieldNode() is not Nothing, but no value is logged and
        ' the typed text stays.
        Assert.Null(FieldNode().Value)
        Assert.Equal("12", history.NewValue)
        Assert.False(history.DoReload)
    End Sub

End Class
