' Dialog part whose cancel button closes the dialog by raising the base class's close event, with
' the button passed as sender.
Imports System.Windows
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core

Partial Public Class NodeConfig
    Inherits TORRANOR.Framework.Core.DialogUIPart

#Region "Ereignisbehandlungsroutinen"

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        RaiseDialogCloseEvent(sender, EventArgs.Empty)
    End Sub

#End Region

End Class
