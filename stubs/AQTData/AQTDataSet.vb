' Stand-in for the AQTData library's typed dataset: typed tables and rows over the .bda tables (schema.sql).

''' <summary>Typed table base; columns given as "Name T,..." with T = I (Integer), F (Single), S (String).</summary>
Public MustInherit Class TablaAqt(Of R As DataRow)
    Inherits TypedTableBase(Of R)
    Private ReadOnly _crea As Func(Of DataRowBuilder, R)
    Protected Sub New(nombre As String, columnas As String, crea As Func(Of DataRowBuilder, R))
        TableName = nombre
        _crea = crea
        For Each c In columnas.Split(","c)
            Dim p = c.Split(" "c)
            ' Tables generated by Visual Studio from a schema set a primary key and length and
            ' null constraints on their columns. This table sets only names and types, so it
            ' accepts duplicate keys and nulls.
            Columns.Add(p(0), If(p(1) = "I", GetType(Integer), If(p(1) = "F", GetType(Single), GetType(String))))
        Next
    End Sub
    Default Public ReadOnly Property Item(i As Integer) As R
        Get
            Return CType(Rows(i), R)
        End Get
    End Property
    Protected Overrides Function GetRowType() As Type
        Return GetType(R)
    End Function
    Protected Overrides Function NewRowFromBuilder(b As DataRowBuilder) As DataRow
        Return _crea(b)
    End Function
End Class

''' <summary>Typed row base: V reads a column (Nothing when null).</summary>
Public MustInherit Class FilaAqt
    Inherits DataRow
    Protected Sub New(b As DataRowBuilder)
        MyBase.New(b)
    End Sub
    ''' <summary>
    ''' A null column reads as Nothing. The Integer and Single getters turn that into 0, and the
    ''' String getters into Nothing. Rows generated by Visual Studio throw StrongTypingException
    ''' when a null column is read through its typed property.
    ''' </summary>
    Protected Function V(c As String) As Object
        Return If(IsNull(c), Nothing, Me(c))
    End Function
End Class

''' <summary>Row of a monthly value table (TAuxMensualHistor, TAuxMensualMedio).</summary>
Public MustInherit Class FilaMensual
    Inherits FilaAqt
    Protected Sub New(b As DataRowBuilder)
        MyBase.New(b)
    End Sub
    Public Property Mes As Integer
        Get
            Return V("Mes")
        End Get
        Set(x As Integer)
            Me("Mes") = x
        End Set
    End Property
    Public Property Valor As Single
        Get
            Return V("Valor")
        End Get
        Set(x As Single)
            Me("Valor") = x
        End Set
    End Property
    Public Property TipoDato As Integer
        Get
            Return V("TipoDato")
        End Get
        Set(x As Integer)
            Me("TipoDato") = x
        End Set
    End Property
    Public Property CodElemento As Integer
        Get
            Return V("CodElemento")
        End Get
        Set(x As Integer)
            Me("CodElemento") = x
        End Set
    End Property
End Class

''' <summary>
''' A Visual Studio typed DataSet creates its tables, adds them to itself and exposes them as
''' properties. This class adds none, so each nested table stands alone, created with New, and has
''' no relations to the others.
''' </summary>
Public Class AQTDataSet
    Inherits DataSet

    Public Class EscenarioDataTable
        Inherits TablaAqt(Of EscenarioRow)
        Public Sub New()
            MyBase.New("Escenario", "CodEscenario I,NomEscenario S,PathEscenario S,ArchTopo S,ArchAport S,DatosAportacionesSimGes I", Function(b) New EscenarioRow(b))
        End Sub
    End Class
    Public Class EscenarioRow
        Inherits FilaAqt
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
        Public Property CodEscenario As Integer
            Get
                Return V("CodEscenario")
            End Get
            Set(x As Integer)
                Me("CodEscenario") = x
            End Set
        End Property
        Public Property NomEscenario As String
            Get
                Return V("NomEscenario")
            End Get
            Set(x As String)
                Me("NomEscenario") = x
            End Set
        End Property
        Public Property PathEscenario As String
            Get
                Return V("PathEscenario")
            End Get
            Set(x As String)
                Me("PathEscenario") = x
            End Set
        End Property
        Public Property ArchTopo As String
            Get
                Return V("ArchTopo")
            End Get
            Set(x As String)
                Me("ArchTopo") = x
            End Set
        End Property
        Public Property ArchAport As String
            Get
                Return V("ArchAport")
            End Get
            Set(x As String)
                Me("ArchAport") = x
            End Set
        End Property
        Public Property DatosAportacionesSimGes As Integer
            Get
                Return V("DatosAportacionesSimGes")
            End Get
            Set(x As Integer)
                Me("DatosAportacionesSimGes") = x
            End Set
        End Property
    End Class

    Public Class PlayDatosDataTable
        Inherits TablaAqt(Of PlayDatosRow)
        Public Sub New()
            MyBase.New("PlayDatos", "Simulacion I,Codigo I,Comandos S,Descripcion S,Coeficiente F", Function(b) New PlayDatosRow(b))
        End Sub
    End Class
    Public Class PlayDatosRow
        Inherits FilaAqt
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
        Public Property Simulacion As Integer
            Get
                Return V("Simulacion")
            End Get
            Set(x As Integer)
                Me("Simulacion") = x
            End Set
        End Property
        Public Property Codigo As Integer
            Get
                Return V("Codigo")
            End Get
            Set(x As Integer)
                Me("Codigo") = x
            End Set
        End Property
        Public Property Comandos As String
            Get
                Return V("Comandos")
            End Get
            Set(x As String)
                Me("Comandos") = x
            End Set
        End Property
        Public Property Descripcion As String
            Get
                Return V("Descripcion")
            End Get
            Set(x As String)
                Me("Descripcion") = x
            End Set
        End Property
        Public Property Coeficiente As Single
            Get
                Return V("Coeficiente")
            End Get
            Set(x As Single)
                Me("Coeficiente") = x
            End Set
        End Property
    End Class

    Public Class TAuxEscElemDataTable
        Inherits TablaAqt(Of TAuxEscElemRow)
        Public Sub New()
            MyBase.New("TAuxEscElem", "CodEscenario I,CodElemento I,CodTipoElem I,NudoDestino I", Function(b) New TAuxEscElemRow(b))
        End Sub
    End Class
    Public Class TAuxEscElemRow
        Inherits FilaAqt
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
        Public Property CodElemento As Integer
            Get
                Return V("CodElemento")
            End Get
            Set(x As Integer)
                Me("CodElemento") = x
            End Set
        End Property
        Public Property CodTipoElem As Integer
            Get
                Return V("CodTipoElem")
            End Get
            Set(x As Integer)
                Me("CodTipoElem") = x
            End Set
        End Property
        Public Property NudoDestino As Integer
            Get
                Return V("NudoDestino")
            End Get
            Set(x As Integer)
                Me("NudoDestino") = x
            End Set
        End Property
    End Class

    Public Class AportacionDataTable
        Inherits TablaAqt(Of AportacionRow)
        Public Sub New()
            MyBase.New("Aportacion", "CodEscenario I,CodElemento I,FuenteDatos I", Function(b) New AportacionRow(b))
        End Sub
    End Class
    Public Class AportacionRow
        Inherits FilaAqt
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
        Public Property FuenteDatos As Integer
            Get
                Return V("FuenteDatos")
            End Get
            Set(x As Integer)
                Me("FuenteDatos") = x
            End Set
        End Property
    End Class

    Public Class AportacionArchivoDataTable
        Inherits TablaAqt(Of AportacionArchivoRow)
        Public Sub New()
            MyBase.New("AportacionArchivo", "CodEscenario I,CodDato I,Columna I", Function(b) New AportacionArchivoRow(b))
        End Sub
    End Class
    Public Class AportacionArchivoRow
        Inherits FilaAqt
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
        Public Property CodDato As Integer
            Get
                Return V("CodDato")
            End Get
            Set(x As Integer)
                Me("CodDato") = x
            End Set
        End Property
        Public Property Columna As Integer
            Get
                Return V("Columna")
            End Get
            Set(x As Integer)
                Me("Columna") = x
            End Set
        End Property
    End Class

    Public Class TAuxMensualHistorDataTable
        Inherits TablaAqt(Of TAuxMensualHistorRow)
        Public Sub New()
            MyBase.New("TAuxMensualHistor", "Annio I,Mes I,Valor F,TipoDato I,CodElemento I,CodEscenario I", Function(b) New TAuxMensualHistorRow(b))
        End Sub
        Public Function AddTAuxMensualHistorRow(Annio As Integer, Mes As Integer, Valor As Single, TipoDato As Integer, CodElemento As Integer, CodEscenario As Integer) As TAuxMensualHistorRow
            Return Rows.Add(Annio, Mes, Valor, TipoDato, CodElemento, CodEscenario)
        End Function
    End Class
    Public Class TAuxMensualHistorRow
        Inherits FilaMensual
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
        Public Property Annio As Integer
            Get
                Return V("Annio")
            End Get
            Set(x As Integer)
                Me("Annio") = x
            End Set
        End Property
    End Class

    Public Class TAuxMensualMedioDataTable
        Inherits TablaAqt(Of TAuxMensualMedioRow)
        Public Sub New()
            MyBase.New("TAuxMensualMedio", "Mes I,Valor F,TipoDato I,CodElemento I,CodEscenario I", Function(b) New TAuxMensualMedioRow(b))
        End Sub
    End Class
    Public Class TAuxMensualMedioRow
        Inherits FilaMensual
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
        Public Property CodEscenario As Integer
            Get
                Return V("CodEscenario")
            End Get
            Set(x As Integer)
                Me("CodEscenario") = x
            End Set
        End Property
    End Class

    Public Class TomaDemandaDataTable
        Inherits TablaAqt(Of TomaDemandaRow)
        Public Sub New()
            MyBase.New("TomaDemanda", "CodEscenario I,CodElemento I,gtDotAnual F", Function(b) New TomaDemandaRow(b))
        End Sub
    End Class
    Public Class TomaDemandaRow
        Inherits FilaAqt
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
        Public Property gtDotAnual As Single
            Get
                Return V("gtDotAnual")
            End Get
            Set(x As Single)
                Me("gtDotAnual") = x
            End Set
        End Property
    End Class
End Class
