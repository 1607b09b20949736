Namespace Models
    ''' <summary>
    ''' A simulation keeps its own copy of each modification, one per Codigo.
    ''' </summary>
    Public Class Simulacion
        Public Property Id As Integer
        Public Property Titulo As String
        Public Property ModificacionesList As New ObjectModel.ObservableCollection(Of Modificacion)()

        ''' <summary>
        ''' Adds a copy of m; when the simulation already has its code, that entry takes m's Valor.
        ''' </summary>
        Public Sub AnyadirModificacion(m As Modificacion)
            Dim propia As Modificacion = ModificacionesList.FirstOrDefault(Function(o) o.Codigo = m.Codigo)
            If propia Is Nothing Then
                ModificacionesList.Add(New Modificacion(m.Codigo, m.Etiqueta, m.Descripcion, m.CodElementos) With {.Valor = m.Valor})
            Else
                propia.Valor = m.Valor
            End If
        End Sub

        Public Sub BorrarModificacion(m As Modificacion)
            ModificacionesList.Remove(m)
        End Sub
    End Class
End Namespace
