' Stand-in for the host's WPF grid and its columns (ISH.Wpf.Controls), plainly on WPF's own.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace ISH.Wpf.Controls

    Public Class DataGrid
        Inherits System.Windows.Controls.DataGrid
    End Class

    Public Class DataGridTextColumn
        Inherits System.Windows.Controls.DataGridTextColumn
    End Class

    Public Class ExtendedTextBoxColumn
        Inherits System.Windows.Controls.DataGridTextColumn
    End Class

    ''' <summary>
    ''' A combo box column whose ItemsSource binding is read against the grid's DataContext, since
    ''' a column has no DataContext of its own.
    ''' </summary>
    Public Class FixedComboBoxColumn
        Inherits DataGridComboBoxColumn

        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return BindItemsSource(MyBase.GenerateElement(cell, dataItem))
        End Function

        Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return BindItemsSource(MyBase.GenerateEditingElement(cell, dataItem))
        End Function

        Private Function BindItemsSource(element As FrameworkElement) As FrameworkElement
            Dim itemsBinding = BindingOperations.GetBinding(Me, ItemsSourceProperty)
            If itemsBinding IsNot Nothing Then
                element.SetBinding(ItemsControl.ItemsSourceProperty, New Binding("DataContext." & itemsBinding.Path.Path) With {
                    .RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(System.Windows.Controls.DataGrid), 1)})
            End If
            Return element
        End Function
    End Class

End Namespace
