' Stand-in for the host framework's region manager and dialogs (TORRANOR.Framework.Core): a plain
' stand-in on WPF's own types with the members this module calls.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Practices.Prism.Regions
Imports Unity

Namespace TORRANOR.Framework.Core

    Public Class TORRANORRegionManager
        Implements IRegionManager

        Public Sub New(appSpace As ApplicationSpace)
            Me.AppSpace = appSpace
        End Sub

        Public ReadOnly Property AppSpace As ApplicationSpace
        Public ReadOnly Property Regions As ICollection(Of IRegion) = New List(Of IRegion) Implements IRegionManager.Regions

        Public Sub AddControlToRegionStatic(Of TView As {FrameworkElement, New})(e As RegionAddedEventArgs, app As ApplicationSpace)
            AddView(e, New TView())
        End Sub

        ''' <summary>
        ''' The view gets its view model from the app space's container, and only when the app
        ''' space grants the command.
        ''' </summary>
        Public Sub AddControlToRegionStatic(Of TView As {FrameworkElement, New}, TViewModel)(e As RegionAddedEventArgs, app As ApplicationSpace, commandName As String)
            If Not app.CanCommandExecute(commandName, Nothing) Then Return
            AddView(e, New TView() With {.DataContext = app.UnityContainer.Resolve(Of TViewModel)()})
        End Sub

        Private Sub AddView(e As RegionAddedEventArgs, view As FrameworkElement)
            RegionManager.SetRegionManager(view, Me)
            e.Region.Add(view)
        End Sub

        ''' <summary>
        ''' The region manager set on the element or on the nearest of its visual parents.
        ''' </summary>
        Public Shared Function FindRegionManager(element As DependencyObject) As IRegionManager
            While element IsNot Nothing
                If RegionManager.GetRegionManager(element) IsNot Nothing Then Return RegionManager.GetRegionManager(element)
                element = VisualTreeHelper.GetParent(element)
            End While
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' The content of a host dialog. Its view model becomes its DataContext.
    ''' </summary>
    Public Class DialogUIPart
        Inherits UserControl

        Public Event DialogClose As EventHandler

        Public Property ViewModel As Object
            Get
                Return DataContext
            End Get
            Set(value As Object)
                DataContext = value
            End Set
        End Property

        Protected Sub RaiseDialogCloseEvent(sender As Object, e As EventArgs)
            RaiseEvent DialogClose(sender, e)
        End Sub
    End Class

    ''' <summary>
    ''' A host dialog window around a DialogUIPart made by the container; it closes when the part
    ''' asks to.
    ''' </summary>
    Public Class FDialog
        Inherits Window

        Public Property UIPart As DialogUIPart

        Public Shared Function CreateDialog(Of T As DialogUIPart)(title As String, container As IUnityContainer) As FDialog
            Dim dialog As New FDialog() With {.Title = title, .SizeToContent = SizeToContent.WidthAndHeight}
            dialog.UIPart = container.Resolve(Of T)()
            dialog.Content = dialog.UIPart
            AddHandler dialog.UIPart.DialogClose, Sub() dialog.Close()
            Return dialog
        End Function
    End Class

End Namespace
