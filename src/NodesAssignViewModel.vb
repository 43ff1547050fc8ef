' Lets the user assign data points of a source to the currently selected element, identified by
' its HID, and remove such assignments. Sources and their nodes are loaded as read-only copies.
' AssignedNodes holds the element's assignments, enriched with source and node details, and is
' reloaded when an edit or view command runs in the host. Assigning is enabled only when both an
' element and a node are selected and the application space allows it. A subscription to
' ADENodesChangedEvent reloads the node list after edits in NodeConfigViewModel while keeping the
' selected node by id.
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports ISH.XMLStructure
Imports ISH.LogHandler
Imports System.Data.SqlClient
Imports Unity
Imports ADECommon

Public Class NodesAssignViewModel
    Inherits ViewModelBase

#Region " Members "

    Private m_Sources As DataView
    Private m_SelectedSource As DataRowView
    Private m_Nodes As DataView
    Private m_SelectedNodeToAssign As DataRowView
    Private m_AssignedNodes As DataView
    Private m_SelectedNode As DataRowView
    Private m_CommandAssignNode As DelegateCommand(Of Object)
    Private m_CommandDeleteAssign As DelegateCommand(Of Object)
    ''' <summary>
    ''' Token from the constructor's subscription to ADENodesChangedEvent; that subscription keeps a
    ''' strong reference to this view model.
    ''' </summary>
    Private m_NodesChangedEventToken As SubscriptionToken

#End Region

#Region " Work Properties "

    Public ReadOnly Property Sources() As DataView
        Get
            Return m_Sources
        End Get
    End Property

    ''' <summary>
    ''' Every assignment reloads the node list for the new source.
    ''' </summary>
    Public Property SelectedSource() As DataRowView
        Get
            Return m_SelectedSource
        End Get
        Set(value As DataRowView)
            m_SelectedSource = value
            OnPropertyChanged("SelectedSource")
            LoadNodes()
        End Set
    End Property

    Public ReadOnly Property Nodes() As DataView
        Get
            Return m_Nodes
        End Get
    End Property

    ''' <summary>
    ''' Refreshes the assign command because OnCanAssignNode reads this field.
    ''' </summary>
    Public Property SelectedNodeToAssign() As DataRowView
        Get
            Return m_SelectedNodeToAssign
        End Get
        Set(value As DataRowView)
            m_SelectedNodeToAssign = value
            OnPropertyChanged("SelectedNodeToAssign")
            m_CommandAssignNode.RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property AssignedNodes() As DataView
        Get
            Return m_AssignedNodes
        End Get
        Set(value As DataView)
            m_AssignedNodes = value
            OnPropertyChanged("AssignedNodes")
        End Set
    End Property

    ''' <summary>
    ''' Unlike NodeConfigViewModel, a value that is neither Nothing nor a DataRowView raises
    ''' InvalidCastException here instead of clearing the selection.
    ''' </summary>
    Public Property SelectedNode As Object
        Get
            Return m_SelectedNode
        End Get
        Set(value As Object)
            m_SelectedNode = CType(value, DataRowView)
            OnPropertyChanged("SelectedNode")
        End Set
    End Property


#End Region

#Region " Commands Properties "

    Public ReadOnly Property CommandAssignNode() As DelegateCommand(Of Object)
        Get
            Return m_CommandAssignNode
        End Get
    End Property

    Public ReadOnly Property CommandDeleteAssign() As DelegateCommand(Of Object)
        Get
            Return m_CommandDeleteAssign
        End Get
    End Property


#End Region

#Region " Constructor "

    ''' <summary>
    ''' LoadSources runs before the commands exist. This works only because its path sets
    ''' SelectedSource but never SelectedNodeToAssign, whose setter calls RaiseCanExecuteChanged on
    ''' m_CommandAssignNode and would fail while that field is still Nothing.
    ''' </summary>
    Public Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        LoadSources()

        m_CommandAssignNode = New DelegateCommand(Of Object)(AddressOf OnAssignNode, AddressOf OnCanAssignNode)
        m_CommandDeleteAssign = New DelegateCommand(Of Object)(AddressOf OnDeleteAssign)

        ' True keeps a strong reference to the handler, so it is called even if nothing else holds
        ' this view model.
        m_NodesChangedEventToken = eventaggregator.GetEvent(Of EventsADE.ADENodesChangedEvent).Subscribe(AddressOf OnADENodesChanged, True)
    End Sub

#End Region

#Region " Protected Overrides "

    ''' <summary>
    ''' When either of these host commands runs, the assignments are reloaded for m_SelectedElement.
    ''' LoadAssignedNodes has no error handling of its own, so its exceptions propagate out of this
    ''' override.
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(e As TORRANOR.Framework.Core.Events.CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)

        If e.Command.Name = "TORRANOR_Object_Edit" OrElse e.Command.Name = "TORRANOR_Object_View" Then
            LoadAssignedNodes()
            ' OnCanAssignNode depends on the element too.
            m_CommandAssignNode.RaiseCanExecuteChanged()
        End If
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Remembers the selected node's id, reloads the list, and reselects the row with the same id.
    ''' The reload is always for the source selected here, whichever source changed. If that node
    ''' was deleted, no row matches and SelectedNodeToAssign keeps pointing at a row of the old
    ''' table. Exceptions are swallowed.
    ''' </summary>
    Private Sub OnADENodesChanged(e As EventArgs)
        Try
            Dim iCurrentNodeId As Integer? = Nothing

            If Not m_SelectedNodeToAssign Is Nothing Then iCurrentNodeId = CInt(m_SelectedNodeToAssign("NodeId"))

            LoadNodes()

            If iCurrentNodeId.HasValue Then
                ' The comparison is late-bound, so NodeId is matched by value against the
                ' remembered id.
                Dim oRows = Me.Nodes.Cast(Of Object)().Where(Function(row) row("NodeId") = iCurrentNodeId)

                If oRows.Count > 0 Then SelectedNodeToAssign = CType(oRows.ElementAtOrDefault(0), DataRowView)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub LoadSources()
        Try
            ' Picks the first source when any exist, which loads its nodes through the
            ' SelectedSource setter.
            m_Sources = DataInterface.GetSources.DefaultView
            If Not m_Sources Is Nothing AndAlso m_Sources.Count > 0 Then SelectedSource = m_Sources(0)
        Catch ex As Exception
            ShowError(GetType(NodeAssign), "Fehler beim laden der Datenpunktquellen.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same node columns as the configuration grid minus the HID and drawing columns. No
    ''' row event handlers are attached, so edits to this table are not written back.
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

                For Each oNode In oNodes
                    Dim sVal = If(Not oNode.Value Is Nothing, oNode.Value.ToString, "")
                    oDT.Rows.Add(New Object() {oNode.NodeId, oNode.Name, oNode.DisplayName, oNode.Description, oNode.NodeType, oNode.ValueType, sVal, oNode.ValueTime.ToString("yyyy.MM.dd HH:mm:ss")})
                Next

                oDT.AcceptChanges()

                m_Nodes = oDT.DefaultView
            Else
                m_Nodes = Nothing
            End If

            OnPropertyChanged("Nodes")
        Catch ex As Exception
            ShowError(GetType(NodeConfig), "Fehler beim laden der Datenpunkte.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the assignments for the selected element, which must provide SourceId and NodeId,
    ''' appends display columns and fills each row with one GetSourceInfo and one GetNodeInfo call.
    ''' AcceptChanges leaves the rows Unchanged, so a later Row.Delete marks them Deleted and hides
    ''' them from the default view. Without an element, AssignedNodes becomes Nothing.
    ''' </summary>
    Private Sub LoadAssignedNodes()
        Dim oDataTable As DataTable

        If Not m_SelectedElement Is Nothing Then
            oDataTable = DataInterface.GetAssignedNodes(m_SelectedElement.HID.ToString)

            ' Columns.Add throws if the table already contains one of these names, so the table
            ' from GetAssignedNodes must not carry them.
            oDataTable.Columns.Add("SourceName", GetType(String))
            oDataTable.Columns.Add("Name", GetType(String))
            oDataTable.Columns.Add("DisplayName", GetType(String))
            oDataTable.Columns.Add("Description", GetType(String))
            oDataTable.Columns.Add("NodeType", GetType(Integer))
            oDataTable.Columns.Add("ValueType", GetType(Integer))
            oDataTable.Columns.Add("ValueString", GetType(String))
            oDataTable.Columns.Add("ValueTime", GetType(String))

            For Each oRow In oDataTable.Rows
                Dim sSourceName As String = DataInterface.GetSourceInfo(CType(oRow("SourceId"), Integer)).Item("Name").ToString

                Dim oNodeInfo As Node = DataInterface.GetNodeInfo(CType(oRow("SourceId"), Integer), CType(oRow("NodeId"), Integer))
                Dim sVal = If(Not oNodeInfo.Value Is Nothing, oNodeInfo.Value.ToString, "")

                oRow("SourceName") = sSourceName
                oRow("Name") = oNodeInfo.Name
                oRow("DisplayName") = oNodeInfo.DisplayName
                oRow("Description") = oNodeInfo.Description
                oRow("NodeType") = oNodeInfo.NodeType
                oRow("ValueType") = oNodeInfo.ValueType
                oRow("ValueString") = sVal
                oRow("ValueTime") = oNodeInfo.ValueTime.ToString("yyyy.MM.dd HH:mm:ss")
            Next

            oDataTable.AcceptChanges()

            Me.AssignedNodes = oDataTable.DefaultView
        Else
            Me.AssignedNodes = Nothing
        End If

    End Sub
    Private Function OnCanAssignNode(param As Object) As Boolean
        ' Requires a selected element, a selected node, and permission from the application space
        ' for ADE_NodeAssign with the same parameter.
        Return Not m_SelectedElement Is Nothing AndAlso Not m_SelectedNodeToAssign Is Nothing AndAlso Me.m_AppSpace.CanCommandExecute(Commands.ADE_NodeAssign, param)
    End Function

    Private Sub OnAssignNode(param As Object)
        Try
            Dim bAssign As Boolean = True

            ' The duplicate check runs only when assignments are loaded. It filters the loaded
            ' table with an expression built from the selected source and node, for example
            ' SourceId=3 AND NodeId=17.
            If m_AssignedNodes IsNot Nothing Then
                Dim oAssignedNodes() As DataRow = m_AssignedNodes.Table.Select("SourceId=" & m_SelectedSource("SourceId") & " AND NodeId=" & m_SelectedNodeToAssign("NodeId"))
                If oAssignedNodes IsNot Nothing AndAlso oAssignedNodes.Length > 0 Then
                    MsgBox("Datenpunkt ist bereits zugewiesen.", MsgBoxStyle.ApplicationModal Or MsgBoxStyle.Information, "Datenpunkt zuweisen...")
                    bAssign = False
                End If
            End If

            If bAssign Then
                ' After the assignment is stored, the whole list is reloaded rather than a row
                ' being added locally.
                DataInterface.AssignNodeToHID(m_SelectedSource("SourceId"), m_SelectedNodeToAssign("NodeId"), m_SelectedElement.HID.ToString)

                LoadAssignedNodes()
            End If
        Catch ex As Exception
            ShowError(GetType(NodeAssign), "Fehler beim zuweisen des Datenpunktes.", ex)
        End Try
    End Sub

    Private Sub OnDeleteAssign(param As Object)
        ' Both a selected assignment row and an element are needed; otherwise nothing happens.
        If m_SelectedNode Is Nothing OrElse m_SelectedElement Is Nothing Then Return
        Try
            If MsgBox("Wollen Sie die Zuweisung wirklich löschen?", MsgBoxStyle.ApplicationModal Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Zuweisung löschen...") = MsgBoxResult.Yes Then
                DataInterface.DeleteNodeToAssign(m_SelectedNode("SourceId"), m_SelectedNode("NodeId"), m_SelectedElement.HID.ToString)
                ' The store is updated first; deleting the row locally then removes it from
                ' AssignedNodes without a reload.
                m_SelectedNode.Row.Delete()
            End If
        Catch ex As Exception
            ShowError(GetType(NodeAssign), "Fehler beim löschen der Zuweisung.", ex)
        End Try
    End Sub

#End Region

End Class
