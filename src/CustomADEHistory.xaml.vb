''' <summary>
''' A window whose only code closes it when bClose is clicked.
''' </summary>
Public Class CustomADEHistory

  Private Sub bClose_Click(sender As Object, e As Windows.RoutedEventArgs)
    Me.Close()
  End Sub
End Class
