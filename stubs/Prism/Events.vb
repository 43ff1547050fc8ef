' Stand-in for Prism 4's event aggregation (Microsoft.Practices.Prism.Events): a working
' replacement with the members this module calls.
Namespace Microsoft.Practices.Prism.Events

    Public Interface IEventAggregator
        Function GetEvent(Of TEventType As New)() As TEventType
    End Interface

    ''' <summary>
    ''' Keeps one instance of each event type. The host creates one and hands it to the modules.
    ''' </summary>
    Public Class EventAggregator
        Implements IEventAggregator

        Private ReadOnly m_Events As New Dictionary(Of Type, Object)

        Public Function GetEvent(Of TEventType As New)() As TEventType Implements IEventAggregator.GetEvent
            SyncLock m_Events
                If Not m_Events.ContainsKey(GetType(TEventType)) Then m_Events.Add(GetType(TEventType), New TEventType())
                Return DirectCast(m_Events(GetType(TEventType)), TEventType)
            End SyncLock
        End Function
    End Class

    Public Class SubscriptionToken
    End Class

    ''' <summary>
    ''' Calls its subscribers on the publisher's thread, in the order they subscribed. The
    ''' stand-in keeps every subscriber alive, whatever keepSubscriberReferenceAlive says.
    ''' </summary>
    Public Class CompositePresentationEvent(Of TPayload)

        Private ReadOnly m_Subscribers As New List(Of Action(Of TPayload))

        Public Function Subscribe(action As Action(Of TPayload), Optional keepSubscriberReferenceAlive As Boolean = False) As SubscriptionToken
            SyncLock m_Subscribers
                m_Subscribers.Add(action)
            End SyncLock
            Return New SubscriptionToken()
        End Function

        Public Sub Publish(payload As TPayload)
            Dim subscribers As Action(Of TPayload)()
            SyncLock m_Subscribers
                subscribers = m_Subscribers.ToArray()
            End SyncLock
            For Each subscriber In subscribers
                subscriber(payload)
            Next
        End Sub
    End Class

End Namespace
