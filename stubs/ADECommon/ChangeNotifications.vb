' Stand-in for ADECommon's change notifications and data provider (the maker's ADE data
' library): a working replacement. Changes to the ADE tables take the place of SQL Server's
' query notifications.
Imports System.Data.SqlClient
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument

Namespace ADECommon

    ''' <summary>
    ''' While started for a data source, each change to its ADE tables raises DataChanged on a
    ''' pool thread, as SQL Server's notifications arrive.
    ''' </summary>
    Public NotInheritable Class ChangeNotifications

        Private Shared m_Tables As DataTable() = {}
        Private Shared m_Delivery As Task = Task.CompletedTask

        Public Shared Event DataChanged(sender As Object, e As SqlNotificationEventArgs)

        Public Shared Sub StartChangeNotifications(ds As ISHDataSource)
            StopChangeNotifications()
            m_Tables = ds.Data.Tables.Cast(Of DataTable)().Where(Function(table) table.TableName.StartsWith("ade.")).ToArray()
            For Each table In m_Tables
                AddHandler table.RowChanged, AddressOf OnRowChanged
                AddHandler table.RowDeleted, AddressOf OnRowChanged
            Next
        End Sub

        Public Shared Sub StopChangeNotifications()
            For Each table In m_Tables
                RemoveHandler table.RowChanged, AddressOf OnRowChanged
                RemoveHandler table.RowDeleted, AddressOf OnRowChanged
            Next
            m_Tables = {}
        End Sub

        Private Shared Sub OnRowChanged(sender As Object, e As DataRowChangeEventArgs)
            Dim info As SqlNotificationInfo
            Select Case e.Action
                Case DataRowAction.Add
                    info = SqlNotificationInfo.Insert
                Case DataRowAction.Change
                    info = SqlNotificationInfo.Update
                Case DataRowAction.Delete
                    info = SqlNotificationInfo.Delete
                Case Else
                    Return
            End Select
            Dim args As New SqlNotificationEventArgs(SqlNotificationType.Change, info, SqlNotificationSource.Data)
            ' Delivered on pool threads one after the other, in the order of the changes.
            SyncLock GetType(ChangeNotifications)
                m_Delivery = m_Delivery.ContinueWith(Sub(previous) RaiseEvent DataChanged(sender, args))
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' The host's elements data provider for ADE: it hands the current value of every linked
    ''' data point to the document's elements by HID. It reads the ADE store through
    ''' DataInterface; the plug-in manager and data source are what the host gives each provider.
    ''' </summary>
    Public Class ADEDataProvider

        Public Sub New(plugInManager As PlugInManager, ds As ISHDataSource)
        End Sub

        Public ReadOnly Property Name As String = "ADE"

        Public Sub PublishAll(doc As XMLDoc)
            If doc Is Nothing OrElse DataInterface.DataSource Is Nothing Then Return
            For Each link In DataInterface.Rows("ade.NodeToHID")
                Dim node = DataInterface.GetNodeInfo(CInt(link("SourceId")), CInt(link("NodeId")))
                doc.ElementValues(link("HID").ToString() & "/" & node.Name) = node.Value
            Next
        End Sub
    End Class

End Namespace
