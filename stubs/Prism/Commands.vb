' Stand-in for Prism 4's DelegateCommand (Microsoft.Practices.Prism.Commands): a working
' replacement with the members this module calls.
Imports System.Windows.Input

Namespace Microsoft.Practices.Prism.Commands

    Public Class DelegateCommand(Of T)
        Implements ICommand

        Private ReadOnly m_Execute As Action(Of T)
        Private ReadOnly m_CanExecute As Func(Of T, Boolean)

        ''' <summary>
        ''' A null canExecuteMethod makes this command always executable, whereas Prism 4's
        ''' DelegateCommand throws ArgumentNullException for a null delegate.
        ''' </summary>
        Public Sub New(executeMethod As Action(Of T), Optional canExecuteMethod As Func(Of T, Boolean) = Nothing)
            m_Execute = executeMethod
            m_CanExecute = canExecuteMethod
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return m_CanExecute Is Nothing OrElse m_CanExecute(DirectCast(parameter, T))
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            m_Execute(DirectCast(parameter, T))
        End Sub

        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace
