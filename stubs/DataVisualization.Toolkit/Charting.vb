' Stand-in for the WPF Toolkit's chart (System.Windows.Controls.DataVisualization.Charting): it
' holds the series and the members this module sets, and draws nothing.
Imports System.Collections.ObjectModel
Imports System.Windows.Data

Namespace System.Windows.Controls.DataVisualization.Charting

    Public Class Chart
        Inherits Control

        Public ReadOnly Property Series As New Collection(Of DataPointSeries)
    End Class

    Public Class DataPointSeries
        Inherits Control

        Public Property DependentValueBinding As Binding
        Public Property IndependentValueBinding As Binding
        Public Property ItemsSource As IEnumerable
        Public Property IsSelectionEnabled As Boolean
        Public Property Title As Object

        Public Event SelectionChanged As SelectionChangedEventHandler
    End Class

    Public Class LineSeries
        Inherits DataPointSeries
    End Class

End Namespace
