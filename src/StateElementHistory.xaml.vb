Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Extensions
Imports System.Data.SqlClient
Imports ADECommon
Imports System.Windows.Forms.Integration
Imports System.Windows.Forms

''' <summary>
''' Hosts a Windows Forms DataVisualizer inside WPF. It lists one node's history newest first,
''' colours each row by its state and adds rows at the top whenever ModuleADE.DataChanged fires.
''' </summary>
Public Class StateElementHistory
    Inherits System.Windows.Controls.UserControl

    Private dgHistory As ISH.DataVisualizer
    Private m_SourceId As Integer
    Private m_NodeId As Integer
    ''' <summary>
    ''' The first query goes back 90 days. LoadHistory and OnDataChanged move this forward to the
    ''' newest LogTime each query found.
    ''' </summary>
    Private m_LastQueryTime As Date = Now.Subtract(New TimeSpan(90, 0, 0, 0))

    Public Sub New(ByVal SourceId As Integer, ByVal NodeId As Integer)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        dgHistory = New ISH.DataVisualizer
        ' The handler is attached before LoadHistory assigns the data source, so rows are
        ' coloured from the first display onwards.
        AddHandler dgHistory.CellFormat, AddressOf OnHistoryCellFormat
        host.Child = dgHistory
        m_SourceId = SourceId
        m_NodeId = NodeId

        ' Damit die Größe der Komponente automatisch angepasst wird.
        Me.Width = Double.NaN
        Me.Height = Double.NaN

        ' Now load the current values from each element.
        LoadHistory()

    End Sub

#Region "Private Methods"

    ''' <summary>
    ''' Changes to the history entries are handled only while the control is shown, so a closed
    ''' one is released.
    ''' </summary>
    Private Sub StateElementHistory_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        AddHandler ModuleADE.DataChanged, AddressOf OnDataChanged
    End Sub

    Private Sub StateElementHistory_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler ModuleADE.DataChanged, AddressOf OnDataChanged
    End Sub

    Private Sub LoadHistory()

        Try
            Dim dt As DataTable = ADECommon.DataInterface.GetNodeHistory(m_SourceId, m_NodeId, m_LastQueryTime)
            If dt.Rows.Count > 0 Then m_LastQueryTime = dt.Compute("Max(LogTime)", "")
            ' The table returned by GetNodeHistory must not already have a StateText column.
            ' Otherwise Add throws and the load stops in the catch below.
            dt.Columns.Add("StateText", GetType(String))
            For Each Row As DataRow In dt.Rows
                ' Integer values are state codes and are shown by their state name. A null
                ' ValueInt leaves StateText as DBNull.
                If Row.Item("ValueType") = ADECommon.LogValueTypes.IntegerValue Then
                    If Not IsDBNull(Row.Item("ValueInt")) Then

                        ' Add state text
                        Row.Item("StateText") = ADECommon.DataInterface.GetNodeStateText(CType(Row.Item("ValueInt"), ADECommon.NodeStates))
                    End If
                Else
                    ' Set these to publicly understandable values
                    If Row.Item("ValueType") = ADECommon.LogValueTypes.FloatValue Then
                        ' Appending "" turns DBNull into an empty string. Floats are turned
                        ' into text in the current culture.
                        Row.Item("StateText") = Row.Item("ValueFloat") & ""
                    Else
                        Row.Item("StateText") = Row.Item("ValueString") & ""
                    End If
                End If
            Next

            ' Set data source
            dt.TableName = "Historie"
            dt.Columns("sequence").Caption = "Sequenz"
            dt.Columns("ValueType").Caption = "Wertetyp"
            dt.Columns("ValueInt").Caption = "Ganzzahl Wert"
            dt.Columns("ValueFloat").Caption = "Kommazahl Wert"
            dt.Columns("ValueString").Caption = "Zeichenkette Wert"

            dt.Columns("LogTime").Caption = "Zeit"
            dt.Columns("StateText").Caption = "Status Text"

            ' The rows are copied into a new table sorted by LogTime, newest first.
            ' OnDataChanged relies on DataSource being a DataTable.
            dgHistory.DataSource = New DataView(dt, "", "LogTime DESC", DataViewRowState.CurrentRows).ToTable()

            ' Show only the time and state text columns.
            If dgHistory.CategoryTree.Nodes.Count > 0 Then
                ' This only has an effect if the visualizer has built its category tree by
                ' now. If it has not, every column keeps its default visibility.
                For Each node As System.Windows.Forms.TreeNode In dgHistory.CategoryTree.Nodes(0).Nodes
                    Select Case node.Name.ToLower()
                        Case "logtime", "statetext"
                            node.Checked = True
                        Case Else
                            node.Checked = False
                    End Select
                Next
            End If

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(StateElementHistory), "Error while loading StateElement history.", ex)
        End Try

    End Sub

    Private Sub OnDataChanged(sender As Object, e As System.Data.SqlClient.SqlNotificationEventArgs)

        Try
            ' Only rows logged since the last query are fetched. The marker is then moved
            ' forward to the newest of them, so a row stored while the query ran is not skipped.
            Dim history As DataTable = ADECommon.DataInterface.GetNodeHistory(m_SourceId, m_NodeId, m_LastQueryTime)
            history.Columns.Add("StateText", GetType(String))
            If history.Rows.Count > 0 Then m_LastQueryTime = history.Compute("Max(LogTime)", "")
            ' If the first load failed, DataSource is Nothing and the fetched rows are not
            ' shown.
            If dgHistory.DataSource IsNot Nothing Then
                For Each Row As DataRow In history.Rows
                    If Row.Item("ValueType") = ADECommon.LogValueTypes.IntegerValue Then
                        If Not IsDBNull(Row.Item("ValueInt")) Then
                            ' add state text
                            Row.Item("StateText") = ADECommon.DataInterface.GetNodeStateText(CType(Row.Item("ValueInt"), ADECommon.NodeStates))
                        End If
                    Else
                        ' set these too, to publicly understandable values
                        If Row.Item("ValueType") = ADECommon.LogValueTypes.FloatValue Then
                            Row.Item("StateText") = Row.Item("ValueFloat") & ""
                        Else
                            Row.Item("StateText") = Row.Item("ValueString") & ""
                        End If
                    End If

                    ' transfer these data to the list view
                    Dim item As DataRow = CType(dgHistory.DataSource, DataTable).NewRow()
                    ' ItemArray is copied by position, so this table must have the same column
                    ' order as the displayed one. Both come from GetNodeHistory plus
                    ' StateText. Each row goes to index 0, so the last row of a batch ends up
                    ' on top.
                    item.ItemArray = Row.ItemArray
                    CType(dgHistory.DataSource, DataTable).Rows.InsertAt(item, 0)
                Next
            End If
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(StateElementHistory), "Error while updating StateElement history.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' This runs for every formatted cell and looks up the state properties each time. The
    ''' whole row gets the colour of its ValueInt state.
    ''' </summary>
    Private Sub OnHistoryCellFormat(sender As Object, e As DataGridViewCellFormattingEventArgs)

        Try
            Dim dgHistory As DataGridView = CType(sender, DataGridView)
            Dim dr As DataRow = CType(dgHistory.Rows(e.RowIndex).DataBoundItem, DataRowView).Row
            Dim row As DataGridViewRow = dgHistory.Rows(e.RowIndex)
            ' Float and string rows have no ValueInt and keep the default background.
            If Not IsDBNull(dr("ValueInt")) Then
                Dim states As DataTable = ADECommon.DataInterface.GetStateProperties(CType(dr("ValueInt"), ADECommon.NodeStates))
                If states IsNot Nothing AndAlso states.Rows.Count > 0 Then

                    ' set color to corresponding value if defined
                    Dim stateData As DataRow = states.Rows(0)
                    If Not IsDBNull(stateData("Color")) Then
                        ' set full color (pick just transparent)
                        Dim stateColor As System.Drawing.Color = System.Drawing.Color.FromArgb(CType(stateData("color"), Integer))
                        ' The stored alpha is replaced with 255 so the row is opaque. For
                        ' example, 0x00FF0000 would be fully transparent red and becomes solid
                        ' red.
                        stateColor = System.Drawing.Color.FromArgb(255, stateColor)

                        ' Set color
                        row.DefaultCellStyle.BackColor = stateColor
                    End If
                End If
            End If
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(StateElementHistory), "Errorin cellformat StateElement history.", ex)
        End Try
    End Sub

#End Region


End Class
