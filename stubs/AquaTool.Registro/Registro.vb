' Stand-in for the AquaTool.Registro licence check: there is no licence server, so it always refuses.
Public Class Registro
    Public Sub New(producto As String, version As Integer, b As Boolean, idioma As String)
    End Sub

    Public ReadOnly Property RegistroValido As Boolean
        Get
            Return False
        End Get
    End Property
End Class
