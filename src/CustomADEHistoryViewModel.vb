' Shows and extends the logged history of one field's node. Setting Node reloads the history
' table, adds a formatted DisplayValue column and sorts it for binding through HistoryElements.
' The add-value command writes NewValue at PickedDate, creating and assigning the node on first
' use, then publishes a field-changed event and reloads the list. The HID, value type, unit and
' field name serve only node creation and the event, so they must be stored before the command
' runs; the full constructor stores them right after Node.
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Prism.Events
Imports Unity
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core.Events
Imports ADECommon

Public Class CustomADEHistoryViewModel
    Inherits ViewModelBase

    Private m_HistoryElements As DataView
    Private m_NewValue As String
    Private m_Node As ADECommon.Node
    Private m_FieldName As String
    Private m_HID As String
    Private m_UnitID As Integer
    Private m_ValueType As ADECommon.LogValueTypes
    Private m_FieldNameDisplay As String
    ''' <summary>
    ''' Kept as text: LoadHistoryTable fills it from Now, and OnCommandAddValue converts it back to
    ''' Date, so it must hold text that converts to a date.
    ''' </summary>
    Private m_PickedDate As String

    Public Property FieldName As String
        Get
            Return m_FieldName
        End Get
        Set(value As String)
            m_FieldName = value
            ' The display form adds a colon and space, so "Weight" becomes "Weight: "; both
            ' notifications are raised because the display property has no setter of its own.
            m_FieldNameDisplay = value & ": "
            Me.OnPropertyChanged("FieldName")
            Me.OnPropertyChanged("FieldNameDisplay")
        End Set
    End Property
    Public ReadOnly Property FieldNameDisplay As String
        Get
            Return m_FieldNameDisplay
        End Get
    End Property
    Public Property PickedDate As String
        Get
            Return m_PickedDate
        End Get
        Set(value As String)
            m_PickedDate = value
        End Set
    End Property
    Public Property Node As ADECommon.Node
        Get
            Return m_Node
        End Get
        Set(ByVal value As ADECommon.Node)
            m_Node = value
            ' Every assignment reloads, including Nothing, which just clears the list and resets
            ' PickedDate.
            LoadHistoryTable()
        End Set
    End Property
    Public Property HistoryElements() As DataView
        Get
            Return m_HistoryElements
        End Get
        Set(ByVal value As DataView)
            m_HistoryElements = value
            Me.OnPropertyChanged("HistoryElements")
        End Set
    End Property
    Public Property NewValue() As String
        Get
            Return m_NewValue
        End Get
        Set(ByVal value As String)
            m_NewValue = value
            Me.OnPropertyChanged("NewValue")
        End Set
    End Property
    ''' <summary>
    ''' This class sets it to True after each added value and never resets it.
    ''' </summary>
    Dim _DoReload As Boolean
    Public Property DoReload() As Boolean
        Get
            Return _DoReload
        End Get
        Set(ByVal value As Boolean)
            _DoReload = value
        End Set
    End Property

    Public Sub New(ByVal container As Unity.IUnityContainer, ByVal appSpace As ApplicationSpace, ByVal eventaggregator As IEventAggregator, ByVal ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        ' The can-execute handler always returns True, so the empty-value check happens when the
        ' command runs.
        RegisterCommand(Of Object)("CommandAddValue", AddressOf OnCommandAddValue, AddressOf OnCanCommandAddValue)
    End Sub

    Public Sub New(ByVal container As Unity.IUnityContainer, ByVal appSpace As ApplicationSpace, ByVal eventaggregator As IEventAggregator, ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal node As ADECommon.Node, ByVal hid As String, ByVal valueType As ADECommon.LogValueTypes, ByVal unitID As Integer, ByVal fieldName As String)

        Me.New(container, appSpace, eventaggregator, ds)

        ' Set through the property, so the history loads before the HID, value type, unit and
        ' field name are stored; loading needs none of them.
        Me.Node = node
        m_HID = hid
        m_ValueType = valueType
        m_UnitID = unitID
        Me.FieldName = fieldName
    End Sub

    Private Sub LoadHistoryTable()

        Try
            ' Clear history
            Me.HistoryElements = Nothing

            If Me.Node IsNot Nothing Then
                ' First get the historydata
                Dim ResultTable As DataTable
                ' The smallest SQL datetime as start time asks for the whole history rather than a
                ' recent window.
                ResultTable = ADECommon.DataInterface.GetNodeHistory(Me.Node.SourceId, Me.Node.NodeId, CType(System.Data.SqlTypes.SqlDateTime.MinValue, DateTime))

                ' Define addional column for display values
                If ResultTable IsNot Nothing Then
                    ResultTable.Columns.Add("DisplayValue", GetType(String))
                    For Each objRowItems In ResultTable.Rows
                        ' The row's ValueType picks the column to format, e.g. a FloatValue row
                        ' formats ValueFloat; a type outside these four cases leaves DisplayValue
                        ' as DBNull.
                        Select Case CType(objRowItems("ValueType"), ADECommon.LogValueTypes)
                            Case ADECommon.LogValueTypes.StringValue
                                objRowItems("DisplayValue") = Node.FormatNodeValue(objRowItems("ValueString"), CType(objRowItems("ValueType"), ADECommon.LogValueTypes), False)
                            Case ADECommon.LogValueTypes.FloatValue
                                objRowItems("DisplayValue") = Node.FormatNodeValue(objRowItems("ValueFloat"), CType(objRowItems("ValueType"), ADECommon.LogValueTypes), False)
                            Case ADECommon.LogValueTypes.IntegerValue
                                objRowItems("DisplayValue") = Node.FormatNodeValue(objRowItems("ValueInt"), CType(objRowItems("ValueType"), ADECommon.LogValueTypes), False)
                            Case ADECommon.LogValueTypes.BoolValue
                                objRowItems("DisplayValue") = Node.FormatNodeValue(objRowItems("ValueBool"), CType(objRowItems("ValueType"), ADECommon.LogValueTypes), False)
                        End Select
                    Next
                End If  ' End If ResultTable IsNot Nothing


                ' Set history
                Me.HistoryElements = ResultTable.DefaultView
                ' Highest Sequence first.
                Me.HistoryElements.Sort = "Sequence desc"
            End If

            ' Set date field, also for a field without a node yet
            Me.PickedDate = Now
        Catch ex As Exception
            ' A failure before the new view is assigned leaves HistoryElements as Nothing, since
            ' it was cleared first.
            ISH.LogHandler.ShowError(GetType(CustomADEHistoryViewModel), "Fehler beim Laden der Historie", ex)
        End Try
    End Sub

    Private Sub OnCommandAddValue(ByVal param As Object)
        Try
            ' In VB a Nothing string compares equal to String.Empty, so an unset NewValue also
            ' gets the prompt.
            If Not Me.NewValue = String.Empty Then
                ' Set new value
                If Me.Node Is Nothing Then
                    ' Create Node
                    CreateNode()
                End If
                ' The node's own ValueType is used; the PickedDate text is converted here, so text
                ' that is not a date throws and is reported below before anything is published.
                ADECommon.DataInterface.SetNodeValue(Me.Node.SourceId, Me.Node.NodeId, Me.Node.ValueType, Me.NewValue, Nothing, CType(Me.PickedDate, Date))

                ' Info to the workbookarchive
                Dim eventargs As New ADEFieldValueChangedEventArgs(Me.FieldName, Me.m_HID)
                ' Published only after the value was written.
                Me.m_Eventaggregator.GetEvent(Of ADEFieldValueChangedEvent)().Publish(eventargs)
                ' Empty value input field
                Me.NewValue = String.Empty

                ' Reload list
                DoReload = True
                ' The reload also resets PickedDate to the current time and shows a node that
                ' CreateNode stored only in m_Node.
                LoadHistoryTable()
            Else
                MsgBox("Bitte geben Sie einen Wert ein.", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(CustomADEHistoryViewModel), "Fehler beim Hinzufügen des Wertes!", ex)
        End Try
    End Sub
    Private Function OnCanCommandAddValue(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub CreateNode()
        If m_Node Is Nothing Then
            'So ist die KeyID definiert : TORRANOR_COLUMVALUE_ + FieldName + _ + PublicationID
            Dim strNodeKeyID As String = "TORRANOR_COLUMVALUE_" & m_FieldName & "_" & m_HID
            Dim newNodeID As Integer = ADECommon.DataInterface.CreateNode(Me.AppSpace.Id, strNodeKeyID, m_FieldName, "", m_ValueType, ADECommon.NodeTypes.CalendarElement)

            ADECommon.DataInterface.AssignNodeToHID(Me.AppSpace.Id, strNodeKeyID, m_HID, m_FieldName)

            ' The unit goes to the node found again by HID and field name, while m_Node is read
            ' below by newNodeID.
            Dim assignedNode As ADECommon.Node = ADECommon.DataInterface.GetAssignedNode(ADECommon.DataInterface.GetSourceId(Me.AppSpace.Id), m_HID, m_FieldName)

            ' Assign the unit
            ADECommon.DataInterface.SetNodeUnit(Me.AppSpace.Id, assignedNode.NodeId, m_UnitID)

            ' Set through the field, not the Node property, so no reload happens here;
            ' OnCommandAddValue reloads after writing the value.
            m_Node = ADECommon.DataInterface.GetNodeInfo(ADECommon.DataInterface.GetSourceId(Me.AppSpace.Id), newNodeID)
        End If
    End Sub
End Class
