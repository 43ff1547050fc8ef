' Stand-in for the host framework's events (TORRANOR.Framework.Core.Events).
Imports Microsoft.Practices.Prism.Events

Namespace TORRANOR.Framework.Core.Events

    Public Class CommandExecutedEventArgs
        Public Sub New(command As UICommand, param As Object)
            Me.Command = command
            Me.Param = param
        End Sub

        Public ReadOnly Property Command As UICommand
        Public ReadOnly Property Param As Object
    End Class

    Public Class CommandExecutedEvent
        Inherits CompositePresentationEvent(Of CommandExecutedEventArgs)
    End Class

    Public Class XmlDocChangedEventArgs
        Inherits EventArgs
    End Class

    Public Class XmlDocChangedEvent
        Inherits CompositePresentationEvent(Of XmlDocChangedEventArgs)
    End Class

    Public Class ADEFieldValueChangedEventArgs
        Public Sub New(fieldName As String, hid As String)
            Me.FieldName = fieldName
            Me.HID = hid
        End Sub

        Public ReadOnly Property FieldName As String
        Public ReadOnly Property HID As String
    End Class

    Public Class ADEFieldValueChangedEvent
        Inherits CompositePresentationEvent(Of ADEFieldValueChangedEventArgs)
    End Class

End Namespace
