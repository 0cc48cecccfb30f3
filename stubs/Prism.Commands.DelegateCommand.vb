' Stand-in for Prism.Core's DelegateCommand(Of T), which no package registry here serves: a command
' that runs its action with the binding's parameter and can always execute.
Imports System.Windows.Input

Namespace Prism.Commands

    Public Class DelegateCommand(Of T)
        Implements ICommand

        Private ReadOnly _ExecuteMethod As Action(Of T)

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub New(executeMethod As Action(Of T))
            _ExecuteMethod = executeMethod
        End Sub

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            _ExecuteMethod(CType(parameter, T))
        End Sub

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

    End Class

End Namespace
