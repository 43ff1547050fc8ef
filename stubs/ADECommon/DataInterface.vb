' Stand-in for ADECommon's DataInterface (the maker's ADE data library): a working replacement.
' The ADE tables live in the data source's DataSet, where SQL Server would keep them.
Imports ISH.XMLStructure

Namespace ADECommon

    Public NotInheritable Class DataInterface

        Private Shared m_ds As ISHDataSource

        ''' <summary>
        ''' The data source that holds the ADE tables, or Nothing before InitDataSource.
        ''' </summary>
        Friend Shared ReadOnly Property DataSource As ISHDataSource
            Get
                Return m_ds
            End Get
        End Property

#Region " Store "

        ''' <summary>
        ''' Makes the ADE tables that the data source lacks and works on that source from now on.
        ''' </summary>
        Public Shared Sub InitDataSource(ds As ISHDataSource)
            m_ds = ds
            AddTable("ade.LogSource", True, "SourceId", GetType(Integer), "Name", GetType(String), "ValueType", GetType(Integer), "Description", GetType(String), "Id", GetType(Guid))
            AddTable("ade.Node", True, "NodeId", GetType(Integer), "SourceId", GetType(Integer), "Name", GetType(String), "DisplayName", GetType(String), "Description", GetType(String),
                     "NodeType", GetType(Integer), "ValueType", GetType(Integer), "UnitId", GetType(Integer), "ParentNodeId", GetType(Integer),
                     "ValueInt", GetType(Integer), "ValueFloat", GetType(Double), "ValueString", GetType(String), "ValueBool", GetType(Boolean), "ValueTime", GetType(Date))
            AddTable("ade.LogValue", True, "Sequence", GetType(Long), "SourceId", GetType(Integer), "NodeId", GetType(Integer), "ValueType", GetType(Integer),
                     "ValueInt", GetType(Integer), "ValueFloat", GetType(Double), "ValueString", GetType(String), "ValueBool", GetType(Boolean), "LogTime", GetType(Date))
            AddTable("ade.NodeToHID", False, "SourceId", GetType(Integer), "NodeId", GetType(Integer), "HID", GetType(String), "FieldName", GetType(String))
            AddTable("ade.State", False, "State", GetType(Integer), "Text", GetType(String), "Color", GetType(Integer))
        End Sub

        ''' <summary>
        ''' Adds a table of name and type pairs. With numbered its first column counts up from 1,
        ''' as an identity column does.
        ''' </summary>
        Private Shared Sub AddTable(name As String, numbered As Boolean, ParamArray columns() As Object)
            If m_ds.Data.Tables.Contains(name) Then Return
            Dim table = m_ds.Data.Tables.Add(name)
            For i = 0 To columns.Length - 1 Step 2
                table.Columns.Add(CStr(columns(i)), CType(columns(i + 1), Type))
            Next
            If numbered Then
                table.Columns(0).AutoIncrement = True
                table.Columns(0).AutoIncrementSeed = 1
            End If
        End Sub

        ''' <summary>
        ''' The rows of an ADE table whose columns hold the given values, in pairs of column
        ''' name and value, such as Rows("ade.Node", "SourceId", 1, "NodeId", 7).
        ''' </summary>
        Friend Shared Function Rows(table As String, ParamArray columnValues() As Object) As List(Of DataRow)
            Return m_ds.Data.Tables(table).Rows.Cast(Of DataRow)().Where(
                Function(row) Enumerable.Range(0, columnValues.Length \ 2).All(Function(i) row(CStr(columnValues(2 * i))).Equals(columnValues(2 * i + 1)))).ToList()
        End Function

        ''' <summary>
        ''' A new table with the rows, and only the columns named, if any are.
        ''' </summary>
        Private Shared Function Copy(table As String, rows As IEnumerable(Of DataRow), ParamArray columns() As String) As DataTable
            Dim result = m_ds.Data.Tables(table).Clone()
            For Each row In rows
                result.ImportRow(row)
            Next
            Return If(columns.Length = 0, result, New DataView(result).ToTable(False, columns))
        End Function

        Private Shared Sub Update(row As DataRow, ParamArray columnValues() As Object)
            row.BeginEdit()
            For i = 0 To columnValues.Length - 1 Step 2
                row(CStr(columnValues(i))) = If(columnValues(i + 1), DBNull.Value)
            Next
            row.EndEdit()
        End Sub

        Private Shared Sub Remove(rows As List(Of DataRow))
            For Each row In rows
                row.Table.Rows.Remove(row)
            Next
        End Sub

        Friend Shared Function ValueColumn(valueType As LogValueTypes) As String
            Select Case valueType
                Case LogValueTypes.IntegerValue, LogValueTypes.ZustandsID
                    Return "ValueInt"
                Case LogValueTypes.FloatValue, LogValueTypes.SollWert
                    Return "ValueFloat"
                Case LogValueTypes.BoolValue
                    Return "ValueBool"
                Case Else
                    Return "ValueString"
            End Select
        End Function

        ''' <summary>
        ''' The value in the column of the type, or Nothing.
        ''' </summary>
        Friend Shared Function ValueOf(row As DataRow, valueType As LogValueTypes) As Object
            Dim value = row(ValueColumn(valueType))
            Return If(IsDBNull(value), Nothing, value)
        End Function

#End Region

#Region " Log sources "

        ''' <summary>
        ''' Keeps one source per id: for an id that has one already, nothing changes.
        ''' </summary>
        Public Shared Sub CreateLogSource(name As String, valueType As LogValueTypes, description As String, id As Guid)
            If Rows("ade.LogSource", "Id", id).Count > 0 Then Return
            m_ds.Data.Tables("ade.LogSource").Rows.Add(Nothing, name, valueType, description, id)
        End Sub

        Public Shared Function GetSources() As DataTable
            Return Copy("ade.LogSource", Rows("ade.LogSource"))
        End Function

        ''' <summary>
        ''' The source of an app space. Throws when the app space has none.
        ''' </summary>
        Public Shared Function GetSourceId(appSpaceId As Guid) As Integer
            Return CInt(Rows("ade.LogSource", "Id", appSpaceId).First()("SourceId"))
        End Function

        Public Shared Function GetSourceInfo(sourceId As Integer) As DataRow
            Return Rows("ade.LogSource", "SourceId", sourceId).FirstOrDefault()
        End Function

#End Region

#Region " Nodes "

        Private Shared Function NodeRow(sourceId As Integer, nodeId As Integer) As DataRow
            Return Rows("ade.Node", "SourceId", sourceId, "NodeId", nodeId).FirstOrDefault()
        End Function

        Public Shared Function CreateNode(sourceId As Integer, name As String, displayName As String, description As String, valueType As LogValueTypes, nodeType As NodeTypes) As Integer
            Return CInt(m_ds.Data.Tables("ade.Node").Rows.Add(Nothing, sourceId, name, displayName, description, nodeType, valueType)("NodeId"))
        End Function

        Public Shared Function CreateNode(appSpaceId As Guid, name As String, displayName As String, description As String, valueType As LogValueTypes, nodeType As NodeTypes) As Integer
            Return CreateNode(GetSourceId(appSpaceId), name, displayName, description, valueType, nodeType)
        End Function

        Public Shared Sub SetNodeInfo(sourceId As Integer, nodeId As Integer, name As String, displayName As String, description As String, nodeType As NodeTypes, valueType As LogValueTypes)
            Update(NodeRow(sourceId, nodeId), "Name", name, "DisplayName", displayName, "Description", description, "NodeType", nodeType, "ValueType", valueType)
        End Sub

        Public Shared Sub SetNodeUnit(appSpaceId As Guid, nodeId As Integer, unitId As Integer)
            Update(NodeRow(GetSourceId(appSpaceId), nodeId), "UnitId", unitId)
        End Sub

        Public Shared Sub DeleteNode(sourceId As Integer, nodeId As Integer)
            Remove(Rows("ade.Node", "SourceId", sourceId, "NodeId", nodeId))
        End Sub

        ''' <summary>
        ''' The data point with its current value, or Nothing when the source has no such one.
        ''' </summary>
        Public Shared Function GetNodeInfo(sourceId As Integer, nodeId As Integer) As Node
            Dim row = NodeRow(sourceId, nodeId)
            Return If(row Is Nothing, Nothing, New Node(row))
        End Function

        Public Shared Function GetNodesInfo(sourceId As Integer) As Node()
            Return Rows("ade.Node", "SourceId", sourceId).Select(Function(row) New Node(row)).ToArray()
        End Function

        Public Shared Function GetNodes(sourceId As Integer) As DataTable
            Return Copy("ade.Node", Rows("ade.Node", "SourceId", sourceId))
        End Function

        ''' <summary>
        ''' The data points whose parent is the node, with their current value as text in
        ''' ValueString.
        ''' </summary>
        Public Shared Function GetSubNodes(sourceId As Integer, nodeId As Integer) As DataTable
            Dim result = Copy("ade.Node", Rows("ade.Node", "SourceId", sourceId, "ParentNodeId", nodeId))
            For Each row As DataRow In result.Rows
                row("ValueString") = If(ValueOf(row, CType(row("ValueType"), LogValueTypes)), DBNull.Value)
            Next
            Return result
        End Function

#End Region

#Region " Values "

        ''' <summary>
        ''' Logs the value in the column of its type with the time given; it becomes the node's
        ''' current value. The module passes Nothing as info, and this replacement keeps none.
        ''' </summary>
        Public Shared Sub SetNodeValue(sourceId As Integer, nodeId As Integer, valueType As LogValueTypes, value As Object, info As Object, time As Date)
            Dim node = NodeRow(sourceId, nodeId)
            Dim column = ValueColumn(valueType)
            Dim log = m_ds.Data.Tables("ade.LogValue").NewRow()
            Update(log, "SourceId", sourceId, "NodeId", nodeId, "ValueType", valueType, column, value, "LogTime", time)
            log.Table.Rows.Add(log)
            Update(node, column, log(column), "ValueTime", time)
        End Sub

        ''' <summary>
        ''' The value logged with the latest time, or Nothing when none is.
        ''' </summary>
        Public Shared Function GetNewestLogValue(sourceId As Integer, nodeId As Integer) As Object
            Dim newest = Rows("ade.LogValue", "SourceId", sourceId, "NodeId", nodeId).OrderBy(Function(row) CDate(row("LogTime"))).ThenBy(Function(row) CLng(row("Sequence"))).LastOrDefault()
            Return If(newest Is Nothing, Nothing, ValueOf(newest, CType(newest("ValueType"), LogValueTypes)))
        End Function

        ''' <summary>
        ''' The values logged with a time after since, in the order they were logged.
        ''' </summary>
        Public Shared Function GetNodeHistory(sourceId As Integer, nodeId As Integer, since As Date) As DataTable
            Return Copy("ade.LogValue", Rows("ade.LogValue", "SourceId", sourceId, "NodeId", nodeId).Where(Function(row) CDate(row("LogTime")) > since),
                        "Sequence", "ValueType", "ValueInt", "ValueFloat", "ValueString", "ValueBool", "LogTime")
        End Function

#End Region

#Region " Links to elements "

        Public Shared Sub AssignNodeToHID(sourceId As Integer, nodeId As Integer, hid As String)
            m_ds.Data.Tables("ade.NodeToHID").Rows.Add(sourceId, nodeId, hid)
        End Sub

        ''' <summary>
        ''' Links the app space's data point of that name to the element's field.
        ''' </summary>
        Public Shared Sub AssignNodeToHID(appSpaceId As Guid, nodeName As String, hid As String, fieldName As String)
            Dim sourceId = GetSourceId(appSpaceId)
            Dim nodeId = Rows("ade.Node", "SourceId", sourceId, "Name", nodeName).First()("NodeId")
            m_ds.Data.Tables("ade.NodeToHID").Rows.Add(sourceId, nodeId, hid, fieldName)
        End Sub

        Public Shared Function GetAssignedNodes(hid As String) As DataTable
            Return Copy("ade.NodeToHID", Rows("ade.NodeToHID", "HID", hid), "SourceId", "NodeId")
        End Function

        Public Shared Function GetAssignedHIDs(sourceId As Integer, nodeId As Integer) As DataTable
            Return Copy("ade.NodeToHID", Rows("ade.NodeToHID", "SourceId", sourceId, "NodeId", nodeId), "HID")
        End Function

        ''' <summary>
        ''' The data point linked to the element's field, knowing that element's HID, or Nothing.
        ''' </summary>
        Public Shared Function GetAssignedNode(sourceId As Integer, hid As String, fieldName As String) As Node
            Dim link = Rows("ade.NodeToHID", "SourceId", sourceId, "HID", hid, "FieldName", fieldName).FirstOrDefault()
            If link Is Nothing Then Return Nothing
            Dim node = GetNodeInfo(sourceId, CInt(link("NodeId")))
            node.HID = hid
            Return node
        End Function

        Public Shared Sub DeleteNodeToAssign(sourceId As Integer, nodeId As Integer, hid As String)
            Remove(Rows("ade.NodeToHID", "SourceId", sourceId, "NodeId", nodeId, "HID", hid))
        End Sub

        Public Shared Sub DeleteNodeToAssigns(sourceId As Integer, nodeId As Integer)
            Remove(Rows("ade.NodeToHID", "SourceId", sourceId, "NodeId", nodeId))
        End Sub

#End Region

#Region " States "

        ''' <summary>
        ''' The state's text, or its code when the state table has no text for it.
        ''' </summary>
        Public Shared Function GetNodeStateText(state As NodeStates) As String
            Dim row = Rows("ade.State", "State", CInt(state)).FirstOrDefault()
            Return If(row Is Nothing, CInt(state).ToString(), row("Text").ToString())
        End Function

        Public Shared Function GetStateProperties(state As NodeStates) As DataTable
            Return Copy("ade.State", Rows("ade.State", "State", CInt(state)))
        End Function

#End Region

    End Class

End Namespace
