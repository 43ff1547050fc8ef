' Prism event published after node edits or deletions, carrying empty arguments.
Imports Microsoft.Practices.Prism.Events

Namespace EventsADE
    Public Class ADENodesChangedEvent
        Inherits CompositePresentationEvent(Of EventArgs)
    End Class
End Namespace
