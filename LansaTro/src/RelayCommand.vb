' Adapts a parameterless Action and an optional Boolean evaluator to the WPF ICommand interface.
' Subscriptions to CanExecuteChanged are handed to CommandManager.RequerySuggested, so WPF decides
' when to query CanExecute again. The empty RaiseEvent block means the class never raises the
' event itself.
Imports System
Imports System.Windows.Input

Public Class RelayCommand
    Implements ICommand


    ''' <summary>
    ''' Handlers live on the static RequerySuggested event, not on this instance.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            AddHandler System.Windows.Input.CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(value As EventHandler)
            RemoveHandler System.Windows.Input.CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)

        End RaiseEvent
    End Event


    Public Sub New(methodToExecute As Action, canExecuteEvaluator As Func(Of Boolean))
        Me._methodToExecute = methodToExecute
        Me._canExecuteEvaluator = canExecuteEvaluator
    End Sub

    ''' <summary>
    ''' Check if the command can be executed.
    ''' </summary>
    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        ' With no evaluator the command is always enabled.
        If Me._canExecuteEvaluator Is Nothing Then
            Return True
        Else
            Dim result As Boolean = Me._canExecuteEvaluator.Invoke()
            Return result
        End If
    End Function

    ''' <summary>
    ''' The command parameter is ignored, and CanExecute is not checked here before the action runs.
    ''' </summary>
    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        Me._methodToExecute.Invoke()
    End Sub

    Private ReadOnly _methodToExecute As Action
    Private ReadOnly _canExecuteEvaluator As Func(Of Boolean)

    ''' <summary>A command with no evaluator, always enabled (see CanExecute).</summary>
    Public Sub New(methodToExecute As Action)
        Me.New(methodToExecute, Nothing)
    End Sub
End Class
