' Shows the newest logged value of the node behind the selected data row, and opens a history
' dialog for that node. SelectedElementChanged takes the row's HID, clears the old state and runs
' LoadAktuellerWert on a worker thread. That call finds the node and reads its newest value, which
' is then formatted into DisplayText. The history command reuses the same node, HID and row, and
' reloads through SelectedElementChanged when the dialog asks for it.
Imports System.ComponentModel
Imports ADECommon
Imports TORRANOR.Framework.Core
Imports ISH
Imports ISH.XMLStructure

Public Enum ADEBereich
    Kilometer = 11
    Geschwindigkeit = 12
End Enum

Public Class CustomADEFieldViewModel
    Inherits ViewModelBase

    Private m_DisplayText As String
    Private m_HID As String
    Private m_FieldName As String
    Private m_ValueType As LogValueTypes
    Private m_UnitID As Integer
    Private m_ShowFieldNameLabel As Boolean
    ''' <summary>
    ''' The last row given to SelectedElementChanged; used to drop stale results and to reload after
    ''' the history dialog.
    ''' </summary>
    Private m_Row As DataRowViewWrapper
    ''' <summary>
    ''' Cached node for the current HID; cleared on each new selection and set again by
    ''' LoadAktuellerWert on the worker thread.
    ''' </summary>
    Private m_Node As Node


    Public ReadOnly Property HID() As String
        Get
            Return m_HID
        End Get
    End Property

    Public Property FieldName() As String
        Get
            Return m_FieldName
        End Get
        Set
            m_FieldName = Value
            OnPropertyChanged("FieldName")
        End Set
    End Property

    Public Property DisplayText() As String
        Get
            Return m_DisplayText
        End Get
        Set
            m_DisplayText = Value
            OnPropertyChanged("DisplayText")
        End Set
    End Property

    Public Property ValueType() As LogValueTypes
        Get
            Return m_ValueType
        End Get
        Set
            m_ValueType = Value
            OnPropertyChanged("ValueType")
        End Set
    End Property

    Public Property UnitID() As Integer
        Get
            Return m_UnitID
        End Get
        Set
            m_UnitID = Value
            OnPropertyChanged("UnitID")
        End Set
    End Property

    Public Property ShowFieldNameLabel() As Boolean
        Get
            Return m_ShowFieldNameLabel
        End Get
        Set
            m_ShowFieldNameLabel = Value
            OnPropertyChanged("ShowFieldNameLabel")
        End Set
    End Property

    Public Sub New(ByVal container As Unity.IUnityContainer, _
                   ByVal appSpace As ApplicationSpace, _
                   ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, _
                   ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        Me.RegisterCommand("CommandHistory", AddressOf OnCommandHistory)
        ' Lets any command bound to CommandHistory recheck whether it can run once it is
        ' registered.
        RaiseCanExecuteChanged()
    End Sub

    Private Function LoadAktuellerWert(ByVal ds As ISHDataSource) As Object
        Dim value As Object = Nothing
        Try
            ' An empty HID returns Nothing, so DisplayText stays empty.
            If Not HID = String.Empty Then
                ' Looks the node up only when none is cached or the cached node belongs to another
                ' HID.
                If m_Node Is Nothing OrElse m_Node.HID <> HID Then
                    m_Node = DataInterface.GetAssignedNode(DataInterface.GetSourceId(AppSpace.Id), HID, FieldName)
                End If

                If Not m_Node Is Nothing Then
                    value = DataInterface.GetNewestLogValue(m_Node.SourceId, m_Node.NodeId)
                End If
            End If
        Catch ex As Exception
            ' Errors are reported and Nothing is returned, so the caller leaves DisplayText empty.
            LogHandler.ShowError(GetType(CustomADEFieldViewModel), "Fehler beim Laden des aktuellen Werts!", ex)
        End Try
        Return value
    End Function

    Public Async Function SelectedElementChanged(ByVal [row] As DataRowViewWrapper) As Task(Of Boolean)
        ' Resets text, HID and node first, so a Nothing row leaves an empty display with no node.
        DisplayText = String.Empty
        m_HID = String.Empty
        m_Node = Nothing
        m_Row = [row]
        If [row] Is Nothing Then
            Return True
        End If
        m_HID = [row]("HID").ToString()
        ' Loads off the UI thread; m_Node is set as a side effect of this call.
        Dim value = Await Task.Run(Function() LoadAktuellerWert(m_ds))
        ' A newer selection has started its own load meanwhile, so this result is stale.
        If Not [row] Is m_Row Then Return True

        If Not value Is Nothing Then
            Try
                DisplayText = m_Node.FormatNodeValue(value, m_Node.ValueType, False)
            Catch ex As Exception
                ' A formatting failure shows its message in the field instead of a value.
                DisplayText = ex.Message
            End Try
        End If

        Return True
    End Function


    Private Async Sub OnCommandHistory(ByVal param As Object)
        Try

            Dim historyView As New CustomADEHistory
            ' Passes the current node, which is Nothing if no row is selected or the lookup
            ' failed.
            Dim historyVM As New CustomADEHistoryViewModel(m_Container, AppSpace, m_Eventaggregator, m_ds, m_Node, m_HID, ValueType, UnitID, FieldName)
            historyView.DataContext = historyVM
            historyView.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            historyView.Title = Me.FieldName & " Historie"

            ' ShowDialog blocks until the window closes, so DoReload is read only after the user
            ' is done.
            historyView.ShowDialog()

            If historyVM.DoReload Then
                ' Re-runs the load for the same row so that changes made in the history show up.
                Await SelectedElementChanged(m_Row)
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(CustomADEFieldViewModel), "Fehler beim Laden der Historie!", ex)
        End Try
    End Sub

End Class
