Namespace Utilities
    ''' <summary>
    ''' A command that runs a method of the view model with the control's CommandParameter.
    ''' </summary>
    Public Class RelayCommand(Of T)
        Implements Windows.Input.ICommand

        Private ReadOnly _ejecutar As Action(Of T)
        Private ReadOnly _activo As Func(Of T, Boolean)

        ''' <summary>
        ''' Both delegates are needed: if activo is Nothing, CanExecute throws
        ''' NullReferenceException as soon as a binding asks whether the command is enabled.
        ''' </summary>
        Public Sub New(ejecutar As Action(Of T), activo As Func(Of T, Boolean))
            _ejecutar = ejecutar
            _activo = activo
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements Windows.Input.ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As Object) As Boolean Implements Windows.Input.ICommand.CanExecute
            ' With T = Object, as NewVarianteViewModel uses it, every parameter passes this cast;
            ' for another T, a CommandParameter of the wrong type throws InvalidCastException here
            ' and again in Execute.
            Return _activo(CType(parameter, T))
        End Function

        Public Sub Execute(parameter As Object) Implements Windows.Input.ICommand.Execute
            _ejecutar(CType(parameter, T))
        End Sub
    End Class
End Namespace
