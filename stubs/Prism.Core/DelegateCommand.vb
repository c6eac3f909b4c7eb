' Stand-in for Prism.Core (not served by NuGet here): only DelegateCommand(Of T), the one member
' the library calls. It is a WPF ICommand that runs the action it was given.
Imports System.Windows.Input

Namespace Prism.Commands

    Public Class DelegateCommand(Of T)
        Implements ICommand

        Private ReadOnly _executeMethod As Action(Of T)

        Public Sub New(executeMethod As Action(Of T))
            If executeMethod Is Nothing Then Throw New ArgumentNullException(NameOf(executeMethod))
            _executeMethod = executeMethod
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            _executeMethod(CType(parameter, T))
        End Sub

    End Class

End Namespace
