Namespace Models
    ''' <summary>
    ''' A variant works on its own copy (EscenarioTrabajo) of a base scenario of the project.
    ''' </summary>
    Public Class Variante
        Public Sub New(id As Integer, escenarioPlay As Integer, escenarioBase As Integer, titulo As String)
            Me.Id = id
            EscenarioTrabajo = escenarioPlay
            Me.EscenarioBase = escenarioBase
            Me.Titulo = titulo
        End Sub

        Public Property Id As Integer
        Public Property Titulo As String
        Public Property EscenarioTrabajo As Integer
        Public Property EscenarioBase As Integer
        Public Property RutaEscTrabajo As String
        Public Property NombreEscenarioBase As String
        Public Property SimulacionList As New ObjectModel.ObservableCollection(Of Simulacion)()
    End Class
End Namespace
