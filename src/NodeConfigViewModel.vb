' Lets the user pick a data-point source and maintain its data points in an editable grid, writing
' each grid edit straight to the store through DataInterface. Sources load during construction.
' Selecting one, which happens automatically for the first, rebuilds Nodes from a fresh DataTable.
' That table's TableNewRow, RowChanged and RowDeleted events are wired to handlers that fill
' defaults, create or update nodes, and confirm then delete them. Each node row also shows the
' HIDs it is assigned to, with their full element names and linked drawing names. After every
' successful save or delete, ADENodesChangedEvent is published so other views can reload their
' node lists.
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports ISH.XMLStructure
Imports ISH.LogHandler
Imports System.IO
Imports System.Data.SqlClient
Imports Unity
Imports ADECommon

Public Class NodeConfigViewModel
    Inherits ViewModelBase

#Region " Members "

    ''' <summary>
    ''' LoadNodes replaces this whole view on every source change; it is Nothing while no source is
    ''' selected.
    ''' </summary>
    Private m_Nodes As DataView
    Private m_Sources As DataView
    Private m_SelectedSource As DataRowView
    Private m_SelectedNode As DataRowView
    Private m_RowFilter As String = ""

#End Region

#Region " Properties "

    Public ReadOnly Property Sources() As DataView
        Get
            Return m_Sources
        End Get
    End Property

    Public ReadOnly Property Nodes() As DataView
        Get
            Return m_Nodes
        End Get
    End Property

    ''' <summary>
    ''' Typed Object so the grid can push any selected item; anything that is not a DataRowView is
    ''' stored as Nothing rather than rejected.
    ''' </summary>
    Public Property SelectedNode As Object
        Get
            Return m_SelectedNode
        End Get
        Set(value As Object)
            If TypeOf value Is DataRowView Then
                m_SelectedNode = CType(value, DataRowView)
            Else
                m_SelectedNode = Nothing
            End If
            OnPropertyChanged("SelectedNode")
        End Set
    End Property

    ''' <summary>
    ''' Assigning this, even the same row again, always reloads the node grid for that source and
    ''' replaces the previous table.
    ''' </summary>
    Public Property SelectedSource As DataRowView
        Get
            Return m_SelectedSource
        End Get
        Set(value As DataRowView)
            m_SelectedSource = value
            OnPropertyChanged("SelectedSource")
            LoadNodes()
        End Set
    End Property

    ''' <summary>
    ''' Lookup list for the node-type column: rows with a display Name and the enum's integer Value,
    ''' filled once in FillEnumValues.
    ''' </summary>
    Public Property NodeTypes As DataView

    ''' <summary>
    ''' Same shape as NodeTypes, used for the value-type column.
    ''' </summary>
    Public Property ValueTypes As DataView

    Public Property CommandAddSource As DelegateCommand(Of Object)

#End Region

#Region " Constructor "

    ''' <summary>
    ''' The fields are assigned before anything else because LoadSources, called last, selects the
    ''' first source. That selection runs LoadNodes, which reads m_ds for element lookups.
    ''' </summary>
    Public Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As ISHDataSource)
        m_ds = ds
        m_Container = container
        m_AppSpace = appSpace
        m_Eventaggregator = eventaggregator


        InitializeCommands()
        CheckCommandHistory(m_AppSpace)
        FillEnumValues()
        LoadSources()
    End Sub

#End Region

#Region " Private Methods "

    Private Sub InitializeCommands()
        CommandAddSource = New DelegateCommand(Of Object)(AddressOf OnAddSource)
    End Sub

    ''' <summary>
    ''' Builds two small in-memory lookup tables with Name and Value columns. The enum members are
    ''' stored as integers so they match the integer NodeType and ValueType columns of the node
    ''' table, and AcceptChanges leaves the rows Unchanged.
    ''' </summary>
    Private Sub FillEnumValues()
        Dim oDT As DataTable

        oDT = New DataTable()
        oDT.Columns.Add("Name", GetType(String))
        oDT.Columns.Add("Value", GetType(Integer))

        oDT.Rows.Add(New Object() {"Wertedatenpunk", ADECommon.NodeTypes.Value})
        oDT.Rows.Add(New Object() {"Zustandsdatenpunkt", ADECommon.NodeTypes.State})

        oDT.AcceptChanges()
        Me.NodeTypes = oDT.DefaultView

        oDT = New DataTable()
        oDT.Columns.Add("Name", GetType(String))
        oDT.Columns.Add("Value", GetType(Integer))

        oDT.Rows.Add(New Object() {"Zahl", LogValueTypes.Int})
        oDT.Rows.Add(New Object() {"Gleitkommazahl", LogValueTypes.Float})
        oDT.Rows.Add(New Object() {"Text", LogValueTypes.String})

        oDT.AcceptChanges()
        Me.ValueTypes = oDT.DefaultView
    End Sub

    Private Sub LoadSources()
        Try
            ' Does not raise PropertyChanged for Sources itself; OnAddSource raises it after
            ' reloading. When sources exist, the first is selected, which loads its nodes;
            ' otherwise Nodes keeps its previous value.
            m_Sources = DataInterface.GetSources.DefaultView
            If Not m_Sources Is Nothing AndAlso m_Sources.Count > 0 Then SelectedSource = m_Sources(0)
        Catch ex As Exception
            ShowError(GetType(NodeConfig), "Fehler beim laden der Datenpunktquellen.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the node grid for the selected source. For each node it also fetches the assigned
    ''' HIDs and, per HID, the element and its plans, so the number of store calls grows with nodes
    ''' times assignments. An error is shown to the user and leaves m_Nodes as it was, without a
    ''' change notification.
    ''' </summary>
    Private Sub LoadNodes()
        Dim oDT As DataTable
        Dim oNodes As Node()

        Try
            If Not m_SelectedSource Is Nothing Then
                oNodes = DataInterface.GetNodesInfo(CType(m_SelectedSource.Item("SourceId"), Integer))

                oDT = New DataTable()

                oDT.Columns.Add("NodeId", GetType(Integer))
                oDT.Columns.Add("Name", GetType(String))
                oDT.Columns.Add("DisplayName", GetType(String))
                oDT.Columns.Add("Description", GetType(String))
                oDT.Columns.Add("NodeType", GetType(Integer))
                oDT.Columns.Add("ValueType", GetType(Integer))
                oDT.Columns.Add("ValueString", GetType(String))
                oDT.Columns.Add("ValueTime", GetType(String))
                oDT.Columns.Add("AssignedHIDs", GetType(String))
                oDT.Columns.Add("DrawingRefs", GetType(String))

                Dim sVal As String
                Dim oDataTable_AssignedHIDs As DataTable
                Dim sHIDs As String
                Dim sDwfs As String

                For Each oNode In oNodes
                    ' A node without a value shows as an empty string.
                    sVal = If(Not oNode.Value Is Nothing, oNode.Value.ToString, "")
                    oDataTable_AssignedHIDs = DataInterface.GetAssignedHIDs(oNode.SourceId, oNode.NodeId)
                    sHIDs = ""
                    sDwfs = ""
                    If oDataTable_AssignedHIDs IsNot Nothing AndAlso oDataTable_AssignedHIDs.Rows.Count > 0 Then
                        For Each oRow_AssignedHIDs As DataRow In oDataTable_AssignedHIDs.Rows
                            Dim oElement As TORRANOR.Framework.Core.PIDXEntry = TORRANOR.Framework.Core.DataElements.SelectElement(Me.m_ds, New HID(oRow_AssignedHIDs("HID").ToString), "")
                            Dim sFullName As String
                            ' An HID whose element cannot be resolved in m_ds is skipped entirely:
                            ' it is not listed and its drawings are not collected.
                            If Not oElement Is Nothing Then
                                sFullName = TORRANOR.Framework.Core.DataElements.SelectFullElementName(Me.m_ds, oElement.HID.ToString, "-", 2)
                                ' Each resolved HID adds one line of the form HID (full name),
                                ' with the parts of the full name joined by "-".
                                sHIDs &= oRow_AssignedHIDs("HID").ToString & If(oElement Is Nothing, "", " (" & sFullName & ")") & vbCrLf
                                Dim oDataTable_AssignedPlans As DataTable = TORRANOR.Framework.Core.DataElements.GetAssociatedPlans2HID(Me.m_ds, oRow_AssignedHIDs("HID").ToString)
                                If oDataTable_AssignedPlans IsNot Nothing AndAlso oDataTable_AssignedPlans.Rows.Count > 0 Then
                                    For Each oRow_AssignedPlan As DataRow In oDataTable_AssignedPlans.Rows
                                        ' Only the bare file name is kept, one per line; for
                                        ' example, a DWF_NAME of plans\A1.dwf yields A1. A drawing
                                        ' linked to several assigned HIDs is listed once for each
                                        ' of them.
                                        sDwfs &= Path.GetFileNameWithoutExtension(oRow_AssignedPlan("DWF_NAME").ToString) & vbCrLf
                                    Next
                                End If
                            End If
                        Next
                    End If

                    ' Drops the line break after the last entry so the cell does not end in an
                    ' empty line.
                    sHIDs = sHIDs.TrimEnd().TrimEnd(Chr(10)).TrimEnd(Chr(13))
                    sDwfs = sDwfs.TrimEnd().TrimEnd(Chr(10)).TrimEnd(Chr(13))
                    ' The values must follow the column order added above. ValueTime is stored as
                    ' text in the form yyyy.MM.dd HH:mm:ss, not as a DateTime.
                    oDT.Rows.Add(New Object() {oNode.NodeId, oNode.Name, oNode.DisplayName, oNode.Description, oNode.NodeType, oNode.ValueType, sVal, oNode.ValueTime.ToString("yyyy.MM.dd HH:mm:ss"), sHIDs, sDwfs})
                Next

                ' Rows are accepted and the handlers attached only after filling. As a result,
                ' loading never triggers CreateNode or SetNodeInfo, and every loaded row has an
                ' Original version that the delete handler reads.
                oDT.AcceptChanges()

                m_Nodes = oDT.DefaultView

                AddHandler oDT.TableNewRow, AddressOf OnTableNewRow
                AddHandler oDT.RowDeleted, AddressOf OnTableRowDeleted
                AddHandler oDT.RowChanged, AddressOf OnTableRowChanged
            Else
                m_Nodes = Nothing
            End If

            OnPropertyChanged("Nodes")
        Catch ex As Exception
            ShowError(GetType(NodeConfig), "Fehler beim laden der Datenpunkte.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raised when the grid creates a row, before it is added; this fills the defaults. NodeId
    ''' stays DBNull, which OnTableRowChanged reads as an empty string and treats as a node still to
    ''' be created.
    ''' </summary>
    Private Sub OnTableNewRow(sender As Object, e As DataTableNewRowEventArgs)
        Try
            e.Row("Name") = "Neuer Datenpunkt"
            e.Row("NodeType") = ADECommon.NodeTypes.Value
            e.Row("ValueType") = LogValueTypes.String
            e.Row("ValueTime") = Now.ToString("yyyy.MM.dd HH:mm:ss")
        Catch ex As Exception
            ShowError(GetType(NodeConfigViewModel), "Fehler beim anlegen eines neuen Datenpunktes.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The row is already marked Deleted here, so its Current values are gone and the id is read
    ''' from the Original version. Assignments are removed before the node itself. Answering No
    ''' rolls the row back into the grid and nothing is written.
    ''' </summary>
    Private Sub OnTableRowDeleted(sender As Object, e As DataRowChangeEventArgs)
        Try
            If MsgBox(My.Resources.strDeleteNodeQuestion, MsgBoxStyle.ApplicationModal Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Datenpunkt löschen...") = MsgBoxResult.Yes Then
                Dim iNodeId As Integer = CInt(e.Row("NodeId", DataRowVersion.Original))
                ' The node belongs to the selected source because the table is rebuilt on each
                ' source change.
                DataInterface.DeleteNodeToAssigns(CInt(m_SelectedSource("SourceId")), iNodeId)
                DataInterface.DeleteNode(CInt(m_SelectedSource("SourceId")), iNodeId)
                m_Eventaggregator.GetEvent(Of EventsADE.ADENodesChangedEvent).Publish(EventArgs.Empty)
            Else
                e.Row.RejectChanges()
            End If
        Catch ex As Exception
            ShowError(GetType(NodeConfigViewModel), "Fehler beim löschen eines Datenpunktes.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs for every RowChanged action, so a committed grid edit is written at once. The Commit
    ''' action raised by the AcceptChanges in the create branch re-enters this handler with NodeId
    ''' now set, and that pass takes the update branch.
    ''' </summary>
    Private Sub OnTableRowChanged(sender As Object, e As DataRowChangeEventArgs)
        Try
            If e.Row("NodeId").ToString = String.Empty Then
                ' CreateNode takes the value type before the node type, and SetNodeInfo takes
                ' them in the reverse order. The returned id is stored in the row so later
                ' edits take the update branch, and accepted so a delete finds it in the
                ' Original version.
                e.Row("NodeId") = DataInterface.CreateNode(CInt(m_SelectedSource("SourceId")), e.Row("Name").ToString, e.Row("DisplayName").ToString, e.Row("Description").ToString,
                                                           CType(CInt(e.Row("ValueType")), LogValueTypes), CType(CInt(e.Row("NodeType")), ADECommon.NodeTypes))
                e.Row.AcceptChanges()
            Else
                DataInterface.SetNodeInfo(CInt(m_SelectedSource("SourceId")), CInt(e.Row("NodeId")), e.Row("Name").ToString, e.Row("DisplayName").ToString, e.Row("Description").ToString,
                                          CType(CInt(e.Row("NodeType")), ADECommon.NodeTypes), CType(CInt(e.Row("ValueType")), LogValueTypes))
            End If

            ' Published after both creating and updating, so NodesAssignViewModel reloads its node
            ' list.
            m_Eventaggregator.GetEvent(Of EventsADE.ADENodesChangedEvent).Publish(EventArgs.Empty)
        Catch ex As Exception
            ShowError(GetType(NodeConfigViewModel), "Fehler beim speichern der Datenpunkte.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling the InputBox or leaving it empty returns an empty string, so nothing is created.
    ''' After the reload, the first source in the list is selected again, which need not be the new
    ''' one.
    ''' </summary>
    Private Sub OnAddSource(param As Object)
        Dim sName As String = InputBox("Bitte geben Sie einen Namen ein:", "Datenquelle anlegen...")

        If sName <> String.Empty Then
            DataInterface.CreateLogSource(sName, LogValueTypes.Float, "", Guid.NewGuid)
            LoadSources()
            Me.OnPropertyChanged("Sources")
        End If

    End Sub

#End Region


End Class
