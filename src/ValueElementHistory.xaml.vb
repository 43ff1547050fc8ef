Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Input
Imports ADECommon
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Extensions
Imports System.Windows

''' <summary>
''' Draws a numeric node's history as a line of time/value points. New points are appended when
''' ModuleADE.DataChanged fires.
''' </summary>
Public Class ValueElementHistory
    Inherits System.Windows.Controls.UserControl

    Private m_Points As New ObservableCollection(Of Object)
    Private m_SourceId As Integer
    Private m_NodeId As Integer
    Private m_Node As ADECommon.Node
    ''' <summary>
    ''' The first query covers the last 90 days. LoadHistory and OnDataChanged then only ask for
    ''' rows after the newest one already added.
    ''' </summary>
    Private m_LastQueryTime As Date = Now.Subtract(New TimeSpan(90, 0, 0, 0))

    Public Sub New(ByVal SourceId As Integer, ByVal NodeId As Integer)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_SourceId = SourceId
        m_NodeId = NodeId

        ' Damit die Größe der Komponente automatisch angepasst wird.
        Me.Width = Double.NaN
        Me.Height = Double.NaN
        ' The node info is read once here. AddPointsToItemsSource needs its ValueType, and a
        ' Nothing node makes every load fail.
        m_Node = ADECommon.DataInterface.GetNodeInfo(m_SourceId, m_NodeId)

        ' Height is automatic, so this keeps the chart from collapsing.
        Me.MinHeight = 350
    End Sub

#Region "Private Methods"

    Private Sub ValueElementHistory_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Define the chart data
        Dim newSeries As New LineSeries()

        ' First clear the collection, otherwise the series will be added more then once
        chHistory.Series.Clear()
        chHistory.Series.Add(newSeries)

        ' set data
        newSeries.DependentValueBinding = New System.Windows.Data.Binding("ValY")
        newSeries.IndependentValueBinding = New System.Windows.Data.Binding("ValX")
        ' An ObservableCollection is used so that points added later show up without
        ' rebinding.
        newSeries.ItemsSource = m_Points
        newSeries.Name = "Datenpunkte"
        newSeries.Title = "Datenpunkte"

        ' Toggle the data point with a mouse-click
        newSeries.IsSelectionEnabled = True
        AddHandler newSeries.SelectionChanged, AddressOf OnSeriesSelectionChanged
        AddHandler newSeries.ToolTipOpening, AddressOf OnSeriesToolTipOpening

        ' Now load the history.
        LoadHistory()

        ' Handle changes to the history entries while the control is shown, so a closed one is
        ' released.
        AddHandler ModuleADE.DataChanged, AddressOf OnDataChanged
    End Sub

    Private Sub ValueElementHistory_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler ModuleADE.DataChanged, AddressOf OnDataChanged
    End Sub

    Private Sub OnSeriesSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

    End Sub

    Private Sub OnSeriesToolTipOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ToolTipEventArgs)

    End Sub

    Private Sub LoadHistory()

        ' Errors are logged, and the chart keeps whatever points it already has. The query time
        ' moves on only after the points are added, so a failed batch is asked for again.
        Try
            ' Load history
            Dim dt As DataTable = ADECommon.DataInterface.GetNodeHistory(m_SourceId, m_NodeId, m_LastQueryTime)
            AddPointsToItemsSource(dt)
            If dt.Rows.Count > 0 Then m_LastQueryTime = dt.Compute("Max(LogTime)", "")

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(ValueElementHistory), "Error while loading ValueElement history.", ex)
        End Try
    End Sub

    Private Sub OnDataChanged(ByVal sender As Object, ByVal e As System.Data.SqlClient.SqlNotificationEventArgs)

        Try
            ' Load history
            Dim history As DataTable = ADECommon.DataInterface.GetNodeHistory(m_SourceId, m_NodeId, m_LastQueryTime)
            AddPointsToItemsSource(history)
            If history.Rows.Count > 0 Then m_LastQueryTime = history.Compute("Max(LogTime)", "")

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(ValueElementHistory), "Error while updating ValueElement history.", ex)
        End Try

    End Sub

    Private Sub AddPointsToItemsSource(ByVal dt As DataTable)

        ' Bei Werten vom Type Text die entsprechende Kommazahl ermitteln und verwenden.
        ' Add data here
        Dim strValueColumn As String = IIf(m_Node.ValueType = ADECommon.LogValueTypes.IntegerValue, "ValueInt", "ValueFloat")
        Select Case m_Node.ValueType
            Case ADECommon.LogValueTypes.IntegerValue
                strValueColumn = "ValueInt"
            Case ADECommon.LogValueTypes.FloatValue
                strValueColumn = "ValueFloat"
            Case ADECommon.LogValueTypes.StringValue
                strValueColumn = "ValueString"
        End Select
        For Each Row As DataRow In dt.Rows
            ' append points
            Dim LogTime As DateTime = CType(Row("LogTime"), Date)
            If m_Node.ValueType = ADECommon.LogValueTypes.StringValue Then
                Dim myText As String = Row(strValueColumn).ToString()
                Dim myValue As Single
                ' Text values are only plotted if they start with a number followed by a
                ' space. For example, "12.5 kg" gives 12.5, parsed in the current culture.
                ' Text without a space or with a non-numeric start is skipped.
                If myText.Contains(" ") Then
                    If Single.TryParse(myText.Substring(0, myText.IndexOf(" ")).Trim(), myValue) Then
                        m_Points.Add(New DataPoint(LogTime, myValue))
                    End If
                End If

            ElseIf Not IsDBNull(Row(strValueColumn)) Then
                ' A row without a value in this column, such as one logged before the node's
                ' value type was changed, gives no point.
                m_Points.Add(New DataPoint(LogTime, CType(Row(strValueColumn), Double)))
            End If
        Next

    End Sub

#End Region


End Class
