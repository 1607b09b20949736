' Stand-in for the AQTData library's Data class: reads and writes the project database (.bda, SQLite).
' Per-scenario members act on the current scenario praCodEscenario. A connection is opened per call.

Public Class Data
    Public Property SysFileName As String
    Public Property praBaseDatos As String
    Public Property praNumEscenarios As Integer
    Public Property praCodEscenario As Integer
    Public Property praPathEscenario As String
    Public Property praTopologia As String
    Public Property DatosAportacionesSimGes As Integer
    Public Property praArchAport As String
    Public Property praNombreEscenario As String
    Public Property dsEscenarios As AQTDataSet.EscenarioDataTable
    Public Property dtPlayDatos As AQTDataSet.PlayDatosDataTable
    Public ReadOnly Property dtEscenarios As EscenarioTableAdapter
    Public ReadOnly Property taPlayDatos As PlayDatosTableAdapter

    Public Sub New()
        dtEscenarios = New EscenarioTableAdapter(Me)
        taPlayDatos = New PlayDatosTableAdapter(Me)
    End Sub

    Public Function ConnectString() As String
        Return "Data Source=" & praBaseDatos & ";Version=3;"
    End Function

    ''' <summary>Folder of the .bda, ending with a directory separator.</summary>
    Public ReadOnly Property praPathBaseDatos As String
        Get
            Return IO.Path.GetDirectoryName(IO.Path.GetFullPath(praBaseDatos)) & IO.Path.DirectorySeparatorChar
        End Get
    End Property

    Private Function Comando(c As SqliteConnection, sql As String, p() As Object) As SqliteCommand
        Dim cmd As New SqliteCommand(sql, c)
        For i = 0 To p.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, p(i))
        Next
        Return cmd
    End Function

    Private Function Abrir(Optional ruta As String = Nothing) As SqliteConnection
        Dim c As New SqliteConnection(If(ruta Is Nothing, ConnectString(), "Data Source=" & ruta & ";Version=3;"))
        c.Open()
        Return c
    End Function

    Friend Function Cargar(Of T As {DataTable, New})(sql As String, ParamArray p() As Object) As T
        Dim dt As New T
        Using c = Abrir(), da As New SqliteDataAdapter(Comando(c, sql, p))
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Friend Sub Ejecutar(sql As String, ParamArray p() As Object)
        Using c = Abrir()
            Comando(c, sql, p).ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Writes added, modified and deleted rows of dt to its table (matched by primary key).</summary>
    Private Sub Guardar(dt As DataTable)
        Using c = Abrir(), da As New SqliteDataAdapter("SELECT * FROM " & dt.TableName, c), cb As New SqliteCommandBuilder(da)
            cb.ConflictOption = ConflictOption.OverwriteChanges
            da.Update(dt)
        End Using
        dt.AcceptChanges()
    End Sub

    Private Function Primera(Of R As DataRow)(dt As TablaAqt(Of R)) As R
        Return If(dt.Rows.Count > 0, dt(0), Nothing)
    End Function

    Public Function DameEscenarioActual() As AQTDataSet.EscenarioRow
        Return Primera(Cargar(Of AQTDataSet.EscenarioDataTable)("SELECT * FROM Escenario WHERE CodEscenario=@p0", praCodEscenario))
    End Function

    Public Sub UpdateEscenario(row As AQTDataSet.EscenarioRow)
        Guardar(row.Table)
    End Sub

    ''' <summary>Copies scenario row (and its rows in every per-scenario table) under the next free code, and makes its folder beside rutaBda.</summary>
    Public Function CrearDesdeEscenario(rutaBda As String, row As AQTDataSet.EscenarioRow) As AQTDataSet.EscenarioRow
        Dim nuevo As Integer
        Using c = Abrir(rutaBda)
            nuevo = CInt(Comando(c, "SELECT IFNULL(MAX(CodEscenario),0)+1 FROM Escenario", {}).ExecuteScalar())
            Comando(c, "INSERT INTO Escenario VALUES (@p0,@p1,@p2,@p3,@p4,@p5)", {nuevo, row.NomEscenario & " (copia " & nuevo & ")",
                    "Escenario" & nuevo, row.ArchTopo, row.ArchAport, row.DatosAportacionesSimGes}).ExecuteNonQuery()
            For Each t As DataTable In {New AQTDataSet.TAuxEscElemDataTable, New AQTDataSet.AportacionDataTable, New AQTDataSet.AportacionArchivoDataTable,
                                        New AQTDataSet.TAuxMensualHistorDataTable, New AQTDataSet.TAuxMensualMedioDataTable, New AQTDataSet.TomaDemandaDataTable}
                Dim cols = String.Join(",", t.Columns.Cast(Of DataColumn).Select(Function(x) x.ColumnName))
                Comando(c, $"INSERT INTO {t.TableName} ({cols}) SELECT {cols.Replace("CodEscenario", "@p1")} FROM {t.TableName} WHERE CodEscenario=@p0",
                        {row.CodEscenario, nuevo}).ExecuteNonQuery()
            Next
        End Using
        Dim copia = Primera(Cargar(Of AQTDataSet.EscenarioDataTable)("SELECT * FROM Escenario WHERE CodEscenario=@p0", nuevo))
        IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(rutaBda)), copia.PathEscenario))
        Return copia
    End Function

    Public Sub UpdatePlayDatos(dt As AQTDataSet.PlayDatosDataTable)
        Guardar(dt)
    End Sub

    Public Function DameListaElementos() As AQTDataSet.TAuxEscElemDataTable
        Return Cargar(Of AQTDataSet.TAuxEscElemDataTable)("SELECT * FROM TAuxEscElem WHERE CodEscenario=@p0 ORDER BY CodElemento", praCodEscenario)
    End Function

    Public Function DameAportacionArchivoRow(codElem As Integer) As AQTDataSet.AportacionArchivoRow
        Return Primera(Cargar(Of AQTDataSet.AportacionArchivoDataTable)("SELECT * FROM AportacionArchivo WHERE CodEscenario=@p0 AND CodDato=@p1", praCodEscenario, codElem))
    End Function

    Public Function DameAportacionRow(codElem As Integer) As AQTDataSet.AportacionRow
        Return Primera(Cargar(Of AQTDataSet.AportacionDataTable)("SELECT * FROM Aportacion WHERE CodEscenario=@p0 AND CodElemento=@p1", praCodEscenario, codElem))
    End Function

    Public Sub UpdateAportacionRow(row As AQTDataSet.AportacionRow)
        Guardar(row.Table)
    End Sub

    Public Function DameAportacionHisto(codElem As Integer, tipoDato As Integer) As AQTDataSet.TAuxMensualHistorDataTable
        Return Cargar(Of AQTDataSet.TAuxMensualHistorDataTable)("SELECT * FROM TAuxMensualHistor WHERE CodEscenario=@p0 AND CodElemento=@p1 AND TipoDato=@p2 ORDER BY Annio, Mes", praCodEscenario, codElem, tipoDato)
    End Function

    Public Sub DeleteByCodElemMensualHitorico(codElem As Integer, tipoDato As Integer)
        Ejecutar("DELETE FROM TAuxMensualHistor WHERE CodEscenario=@p0 AND CodElemento=@p1 AND TipoDato=@p2", praCodEscenario, codElem, tipoDato)
    End Sub

    Public Sub UpdatetauxMensualHistorico(dt As AQTDataSet.TAuxMensualHistorDataTable)
        Guardar(dt)
    End Sub

    Private Function DameMedio(codElem As Integer, tipoDato As Integer) As AQTDataSet.TAuxMensualMedioDataTable
        Return Cargar(Of AQTDataSet.TAuxMensualMedioDataTable)("SELECT * FROM TAuxMensualMedio WHERE CodEscenario=@p0 AND CodElemento=@p1 AND TipoDato=@p2 ORDER BY Mes", praCodEscenario, codElem, tipoDato)
    End Function

    Public Function DameDemandaTotalMensual(codElem As Integer) As AQTDataSet.TAuxMensualMedioDataTable
        Return DameMedio(codElem, 214)
    End Function

    Public Function DamePuntaMensualToma(codElem As Integer) As AQTDataSet.TAuxMensualMedioDataTable
        Return DameMedio(codElem, 210)
    End Function

    Public Sub DeleteByCodElemMensualMedio(codElem As Integer, tipoDato As Integer)
        Ejecutar("DELETE FROM TAuxMensualMedio WHERE CodEscenario=@p0 AND CodElemento=@p1 AND TipoDato=@p2", praCodEscenario, codElem, tipoDato)
    End Sub

    Public Sub UpdateTauxMensualMedio(dt As AQTDataSet.TAuxMensualMedioDataTable)
        Guardar(dt)
    End Sub

    Public Function DameTomaRow(codElem As Integer) As AQTDataSet.TomaDemandaRow
        Return Primera(Cargar(Of AQTDataSet.TomaDemandaDataTable)("SELECT * FROM TomaDemanda WHERE CodEscenario=@p0 AND CodElemento=@p1", praCodEscenario, codElem))
    End Function

    Public Sub UpdateTomaRow(row As AQTDataSet.TomaDemandaRow)
        Guardar(row.Table)
    End Sub
End Class

''' <summary>Scenario list adapter: GetData returns all scenarios.</summary>
Public Class EscenarioTableAdapter
    Private ReadOnly _d As Data
    Friend Sub New(d As Data)
        _d = d
    End Sub
    ''' <summary>
    ''' Only GetData exists here. A Visual Studio-generated TableAdapter also offers Fill, which
    ''' loads into a table the caller passes in.
    ''' </summary>
    Public Function GetData() As AQTDataSet.EscenarioDataTable
        Return _d.Cargar(Of AQTDataSet.EscenarioDataTable)("SELECT * FROM Escenario ORDER BY CodEscenario")
    End Function
End Class

''' <summary>PlayDatos adapter (project-wide, not per scenario).</summary>
Public Class PlayDatosTableAdapter
    Private ReadOnly _d As Data
    Friend Sub New(d As Data)
        _d = d
    End Sub
    ''' <summary>
    ''' Like the scenario adapter, this has no Fill, so every read builds a fresh table. Changes are
    ''' written back through Data.UpdatePlayDatos.
    ''' </summary>
    Public Function GetData() As AQTDataSet.PlayDatosDataTable
        Return _d.Cargar(Of AQTDataSet.PlayDatosDataTable)("SELECT * FROM PlayDatos ORDER BY Simulacion, Codigo")
    End Function
    Public Sub BorrarSimulacionCodigo(sim As Integer, cod As Integer)
        _d.Ejecutar("DELETE FROM PlayDatos WHERE Simulacion=@p0 AND Codigo=@p1", sim, cod)
    End Sub
End Class
