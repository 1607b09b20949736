Namespace ViewModels
    ''' <summary>
    ''' Lists the project's scenarios for the user to choose one. Accepting sets Validado and
    ''' CodigoEscenario (the first column of the chosen row); accepting or cancelling asks the view
    ''' to close.
    ''' </summary>
    Public Class NewVarianteViewModel
        Inherits Utilities.Properties

        Public Sub New(dtEscenarios As DataTable, nuevaVariante As Boolean)
            Escenarios = dtEscenarios.DefaultView
            Titulo = If(nuevaVariante, "Nueva variante", "Seleccione el escenario")
            AceptarCommand = New Utilities.RelayCommand(Of Object)(AddressOf Aceptar, Function(o) True)
            CancelarCommand = New Utilities.RelayCommand(Of Object)(Sub(o) RaiseEvent Cerrar(Me, EventArgs.Empty), Function(o) True)
        End Sub

        Public Event Cerrar As EventHandler

        Public ReadOnly Property Titulo As String
        Public ReadOnly Property Escenarios As DataView
        Public Property SelectedEscenario As DataRowView
        Public ReadOnly Property Validado As Boolean
        Public ReadOnly Property CodigoEscenario As Integer
        Public ReadOnly Property AceptarCommand As Windows.Input.ICommand
        Public ReadOnly Property CancelarCommand As Windows.Input.ICommand

        Private Sub Aceptar(param As Object)
            If SelectedEscenario Is Nothing Then Return
            _CodigoEscenario = CInt(SelectedEscenario.Row(0))
            _Validado = True
            RaiseEvent Cerrar(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
