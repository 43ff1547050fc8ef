' Shows the current value and history of an ADE node for whichever object is being edited. An edit
' command fills a combo box with the nodes assigned to the object. Selecting one of them loads it
' into m_Node, puts a state or value history control in the dock panel and renders the value text.
' Database change notifications query for history newer than m_LastQueryTime, and when rows appear
' they post a reload of the node to the context captured in the constructor. m_Node is shared by
' all these paths and is reset to Nothing whenever a new object is edited.
Imports TORRANOR.Framework.Core
Imports ADECommon

Imports System.Data.SqlClient
Imports System.Threading
Imports System.Windows

Imports System.Windows.Controls
Imports ISH
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Events


Public Class ElementInfo
    Inherits System.Windows.Controls.UserControl

#Region " Variablendeklarationen "

    Dim m_ds As ISHDataSource
    Dim m_Container As Unity.IUnityContainer
    Dim m_PManager As ISH.PlugInLib.PlugInManager
    Dim m_SelectedElement As SingleEntryCommandParameter
    Dim m_Node As Node
    ''' <summary>
    ''' Lower bound for the history query on notifications; it is set at selection time and then
    ''' moved to the newest LogTime seen.
    ''' </summary>
    Dim m_LastQueryTime As DateTime
    ''' <summary>
    ''' Captured on the constructing thread so that notification work can be sent back to it for
    ''' control updates.
    ''' </summary>
    Dim m_SyncContext As SynchronizationContext
#End Region

#Region " Events "

    Public Sub New(ByVal container As Unity.IUnityContainer, ByVal eventaggregator As IEventAggregator, ByVal PManager As PlugInManager, ByVal ds As ISHDataSource)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        m_ds = ds
        m_Container = container
        m_PManager = PManager
        eventaggregator.GetEvent(Of Events.CommandExecutedEvent).Subscribe(AddressOf OnCommandExecuted)
        Me.Width = Double.NaN
        Me.Height = Double.NaN

        m_SyncContext = SynchronizationContext.Current

        AddHandler ModuleADE.DataChanged, AddressOf OnDataChanged
    End Sub

#End Region

#Region " Function by Events"

    Private Sub OnCommandExecuted(ByVal e As Events.CommandExecutedEventArgs)
        Try
            If (e.Command.Name = "TORRANOR_Object_Edit") Then

                Dim selectedElement As SingleEntryCommandParameter = CType(e.Param, SingleEntryCommandParameter)

                ' Clearing the state first means a failed lookup below leaves an empty view and a
                ' disabled button, not the previous object's data.
                dockpanHistorie.Children.Clear()
                m_Node = Nothing

                cmdOpenInWindow.IsEnabled = False

                Dim NodeList As DataTable = DataInterface.GetAssignedNodes(selectedElement.HID.ToString)
                If Not (NodeList Is Nothing) AndAlso NodeList.Rows.Count > 0 Then
                    ' DisplayName is added to the returned table and filled by one GetNodeInfo
                    ' lookup per row, so the combo box can show readable names.
                    NodeList.Columns.Add("DisplayName", GetType(String))
                    For Each row In NodeList.Rows
                        Dim NodeInfo As Node = DataInterface.GetNodeInfo(row("SourceId"), row("NodeId"))

                        row("DisplayName") = NodeInfo.DisplayName
                    Next
                    cmbNode.ItemsSource = NodeList.DefaultView
                    ' Selecting the first row raises SelectionChanged, which loads the node and
                    ' builds the history view.
                    cmbNode.SelectedItem = NodeList.DefaultView.Item(0)
                Else
                    cmbNode.ItemsSource = Nothing
                    ' With m_Node cleared, this shows the no-value placeholder.
                    ShowNodeValue()
                End If
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(ModuleADE), "Fehler beim anzeigen der ADE Elementdaten.", ex)
        End Try
    End Sub

    Private Sub OnDataChanged(ByVal sender As System.Object, ByVal e As System.Data.SqlClient.SqlNotificationEventArgs)
        Try
            If Not m_Node Is Nothing Then
                Dim NodeHistory As DataTable = DataInterface.GetNodeHistory(m_Node.SourceId, m_Node.NodeId, m_LastQueryTime)
                If NodeHistory.Rows.Count > 0 Then
                    ' The next check starts after the newest row found, so a value stored while
                    ' this query ran is still found.
                    m_LastQueryTime = NodeHistory.Compute("Max(LogTime)", "")
                    ' The notification may arrive off the UI thread, so the control updates are
                    ' posted to the captured context.
                    m_SyncContext.Post(AddressOf OnDataChangedSync, Nothing)
                End If
            End If

        Catch ex As Exception
            LogHandler.LogError(GetType(ElementInfo), "Fehler beim laden der ADE Elementdaten.", ex)
        End Try
    End Sub

    Private Sub OnDataChangedSync()
        ' Editing another object since the post has cleared the node.
        If m_Node Is Nothing Then Return
        ' Re-reads the node so that its Value reflects the change before redrawing.
        m_Node = DataInterface.GetNodeInfo(m_Node.SourceId, m_Node.NodeId)
        ShowNodeValue()
    End Sub

    Private Sub ShowNodeValue()
        ' Reset first, so a colour from a previous state does not remain when the new value has
        ' none.
        txtValue.Background = Media.Brushes.White
        If Not m_Node Is Nothing AndAlso Not m_Node.Value Is Nothing Then
            If m_Node.NodeType = NodeTypes.Zustandsdefinition Then
                Select Case m_Node.ValueType
                    Case LogValueTypes.ZustandsID
                        txtValue.Text = DataInterface.GetNodeStateText(m_Node.Value)
                        Dim StateInfo As DataTable = DataInterface.GetStateProperties(m_Node.Value)
                        If Not StateInfo Is Nothing AndAlso StateInfo.Rows.Count > 0 AndAlso Not IsDBNull(StateInfo.Rows(0).Item("Color")) Then

                            ' The Color column holds a packed ARGB integer; only red, green and
                            ' blue are kept and alpha is forced opaque, so &H00FF0000 gives solid
                            ' red.
                            Dim StateColor As System.Drawing.Color = System.Drawing.Color.FromArgb(StateInfo.Rows(0).Item("Color"))
                            Dim MedColor As System.Windows.Media.Color = Media.Color.FromArgb(&HFF, StateColor.R, StateColor.G, StateColor.B)
                            txtValue.Background = New Windows.Media.SolidColorBrush(MedColor)
                        End If
                    Case LogValueTypes.SollWert

                        txtValue.Text = m_Node.Value

                End Select
            Else
                txtValue.Text = m_Node.Value
            End If
            ' Sub-node values are appended, so a value 12 with sub-nodes A and B reads 12 - A - B.
            Dim Values As DataTable = DataInterface.GetSubNodes(m_Node.SourceId, m_Node.NodeId)
            For Each ValRow As DataRow In Values.Rows
                txtValue.Text &= " - " & ValRow.Item("ValueString")
            Next
        Else
        txtValue.Text = "(kein Wert vorhanden)"
        End If
    End Sub

    Private Sub OpenInWindow_Click(sender As Object, e As RoutedEventArgs) Handles cmdOpenInWindow.Click
        Try
            Dim popFrm As New FElementHistory

            ' Relies on m_Node being set, and this code enables the button only after a selection
            ' has loaded a node. Errors here are shown to the user, not just logged.
            If m_Node.NodeType = NodeTypes.Zustandsdefinition Then
                Dim History As New StateElementHistory(m_Node.SourceId, m_Node.NodeId)
                popFrm.dockpanHistory.Children.Add(History)
            Else
                Dim History As New ValueElementHistory(m_Node.SourceId, m_Node.NodeId)
                popFrm.dockpanHistory.Children.Add(History)
            End If

            popFrm.Show()
        Catch ex As Exception
            LogHandler.ShowError(GetType(ElementInfo), "Fehler beim öffnen der ADE Historie.", ex)
        End Try
    End Sub

    Private Sub cmbNode_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbNode.SelectionChanged
        If Not cmbNode.SelectedItem Is Nothing Then
            dockpanHistorie.Children.Clear()

            Dim result As DataRowView = CType(cmbNode.SelectedValue, DataRowView)
            m_Node = DataInterface.GetNodeInfo(result("SourceId"), result("NodeId"))

            If Not m_Node Is Nothing Then
                ' Notifications then report only history logged after this selection.
                m_LastQueryTime = Now
                cmdOpenInWindow.IsEnabled = True

                ' Makes the same type choice as OpenInWindow_Click: state definitions get a state
                ' history, and all other nodes get a value history.
                If m_Node.NodeType = NodeTypes.Zustandsdefinition Then
                    Dim History As New StateElementHistory(m_Node.SourceId, m_Node.NodeId)
                    dockpanHistorie.Children.Add(History)
                Else
                    Dim History As New ValueElementHistory(m_Node.SourceId, m_Node.NodeId)
                    dockpanHistorie.Children.Add(History)
                End If
            End If

            ' Runs even when GetNodeInfo returned Nothing, which then shows the placeholder text.
            ShowNodeValue()
        End If
    End Sub
#End Region

End Class
