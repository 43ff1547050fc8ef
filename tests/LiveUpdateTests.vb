Imports System.Data.SqlClient
Imports System.Threading
Imports ADECommon
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports TORRANOR.Framework.Core.Events
Imports Xunit

Public Class LiveUpdateTests

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so every test gets its own host, whose one
    ''' data source is named "ADE", and an empty list of received events.
    ''' </summary>
    Private ReadOnly m_Host As New Host(New ISHSqlServerDS("ADE"))
    ''' <summary>
    ''' Each entry pairs the time a DataChanged arrived with its arguments, so the tests can check
    ''' both the delay and the notification kind.
    ''' </summary>
    Private ReadOnly m_Received As New List(Of Tuple(Of Date, SqlNotificationEventArgs))

    ''' <summary>
    ''' Starts the module and records its own DataChanged events.
    ''' </summary>
    Private Function StartRecording() As ModuleADE
        Dim adeModule = m_Host.StartModule()
        ' The handler is attached to ModuleADE.DataChanged itself, so it checks the sender and
        ' records only events raised by the module this test started.
        AddHandler ModuleADE.DataChanged, Sub(sender, e)
                                              If sender Is adeModule Then SyncLock m_Received : m_Received.Add(Tuple.Create(Now, e)) : End SyncLock
                                          End Sub
        Return adeModule
    End Function

    ''' <summary>
    ''' Logs a value into data point P1 linked to element =K1, as the ADE service does.
    ''' </summary>
    Private Sub LogLinkedValue(value As Integer)
        Dim sourceId = DataInterface.GetSourceId(m_Host.AppSpace.Id)
        ' This creates an integer value node, links it to element =K1 and stores the value with
        ' the current time, so the tests can read it back as "=K1/P1".
        Dim nodeId = DataInterface.CreateNode(sourceId, "P1", "Druck", "", LogValueTypes.IntegerValue, NodeTypes.Value)
        DataInterface.AssignNodeToHID(sourceId, nodeId, "=K1")
        DataInterface.SetNodeValue(sourceId, nodeId, LogValueTypes.IntegerValue, value, Nothing, Now)
    End Sub

    <Fact>
    Public Sub ABurstOfChanges_GivesOneDataChanged2sAfterItsLast_WithItsArguments_AndPublishes()
        Using StartRecording()
            LogLinkedValue(7)
            Dim sourceId = DataInterface.GetSourceId(m_Host.AppSpace.Id)
            ' The pause splits the burst into two changes about a second apart, so the delay has
            ' to be counted from the second change and not the first.
            Thread.Sleep(1000)
            Dim lastChange = Now
            ' Creating and then deleting P2 is the last change in the burst, and the single event
            ' must carry its Delete info.
            DataInterface.DeleteNode(sourceId, DataInterface.CreateNode(sourceId, "P2", "", "", LogValueTypes.IntegerValue, NodeTypes.Value))
            Thread.Sleep(3000)

            Dim received = Assert.Single(m_Received)
            ' For example, with the delete at lastChange, the event must arrive between 1.9 and 3
            ' seconds later.
            Assert.InRange((received.Item1 - lastChange).TotalSeconds, 1.9, 3)
            Assert.Equal(SqlNotificationInfo.Delete, received.Item2.Info)
            Assert.Equal(7, XMLDoc.CurrentXMLDoc.ElementValues("=K1/P1"))
        End Using
    End Sub

    <Fact>
    Public Sub ADocumentChange_PublishesToTheNewDocument_AndRegistersTheOverlay()
        Using StartRecording()
            LogLinkedValue(8)
            ' Swapping in a fresh document drops the earlier value, so the value 8 can only reach
            ' the new document if it is published again after the change event.
            XMLDoc.CurrentXMLDoc = New XMLDoc() With {.GraphDoc = New GraphDocument()}
            m_Host.EventAggregator.GetEvent(Of XmlDocChangedEvent)().Publish(New XmlDocChangedEventArgs())

            Assert.Equal(8, XMLDoc.CurrentXMLDoc.ElementValues("=K1/P1"))
            ' The overlay must be registered on the new document's GraphDoc under the module's
            ' key.
            Assert.True(XMLDoc.CurrentXMLDoc.GraphDoc.ExternalDrawObjectsDelegates.ContainsKey("TORRANOR.Module.ADE"))
        End Using
    End Sub

    <Fact>
    Public Sub Dispose_StopsTheChangeNotifications()
        StartRecording().Dispose()
        ' The log sources made at the start still reach DataChanged once.
        Thread.Sleep(2500)
        ' Waiting and then clearing removes the one event from start-up before the change under
        ' test.
        m_Received.Clear()
        LogLinkedValue(9)
        Thread.Sleep(2500)

        ' After Dispose, the logged value must raise no DataChanged, even after a wait longer than
        ' the 2-second delay.
        Assert.Empty(m_Received)
    End Sub

End Class
