Namespace Models
    ''' <summary>
    ''' A change to the data: Etiqueta is the action, CodElementos the elements it acts on ("0" for
    ''' all of their type) and Valor its coefficient.
    ''' </summary>
    Public Class Modificacion
        Inherits Utilities.Properties

        Private _valor As Double

        Public Sub New(codigo As Integer, etiqueta As String, descripcion As String, codElementos As String)
            Me.Codigo = codigo
            Me.Etiqueta = etiqueta
            Me.Descripcion = descripcion
            Me.CodElementos = codElementos
        End Sub

        Public Property Codigo As Integer
        Public Property Etiqueta As String
        Public Property Descripcion As String
        Public Property CodElementos As String

        Public Property Valor As Double
            Get
                Return _valor
            End Get
            Set(value As Double)
                _valor = value
                RaisePropertyChanged("Valor")
            End Set
        End Property
    End Class
End Namespace
