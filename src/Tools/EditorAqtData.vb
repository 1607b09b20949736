' Wraps one AQTData.Data instance opened on a database file and works on one current scenario at a
' time. The constructor connects, loads the scenario table and selects the starting scenario.
' _miEstado becomes 1 only if all of those steps succeed, and several methods return -1 or
' Nothing, or do nothing, while it is 0. The element list is read into _tAuxEscElem on first use
' by GetElementos or GetColumnasAportaciones and is not refreshed afterwards.
' BorrarRegistrosSimulaciones works on AqtData.dtPlayDatos, which is loaded by GetPlayDatos or
' CreaRegistrosIniciales.
Namespace Tools
Class EditorAqtData


    Private ReadOnly _msArchivo As String
    ''' <summary>
    ''' Code of the current scenario; CambiaEscenario sets it even when no matching scenario row
    ''' exists.
    ''' </summary>
    Private _miEscenario As Integer
    ''' <summary>
    ''' 0 until the constructor completes without error, then 1; it acts as the "database is open"
    ''' flag.
    ''' </summary>
    Private ReadOnly _miEstado As Integer
    ''' <summary>
    ''' Cached element list shared by GetElementos and GetColumnasAportaciones; elements added later
    ''' are not seen by this instance.
    ''' </summary>
    Private _tAuxEscElem As AQTData.AQTDataSet.TAuxEscElemDataTable
    Private _AqtData As AQTData.Data
    ''' <summary>
    ''' SysFileName and praBaseDatos must be set before ConnectString, and dsEscenarios must be
    ''' loaded before CambiaEscenario, because it searches those rows.
    ''' </summary>
    Friend Sub New(ByVal nom As String, ByVal esce As Integer)
        AqtData = New AQTData.Data
        _miEstado = 0
        Try
            AqtData.SysFileName = nom
            AqtData.praBaseDatos = nom
            AqtData.ConnectString()
            AqtData.dsEscenarios = AqtData.dtEscenarios.GetData
            AqtData.praNumEscenarios = AqtData.dsEscenarios.Rows.Count
            Call Me.CambiaEscenario(esce)
            _msArchivo = nom
            _miEstado = 1
        Catch ex As Exception
            ' On any failure the message is shown and the object is still returned, with _miEstado
            ' at 0 and RutaBaseDatos Nothing.
            MsgBox(ex.ToString())
        End Try
    End Sub
    Friend ReadOnly Property Escenario As Integer
        Get
            Return _miEscenario
        End Get
    End Property
    Public Property AqtData As AQTData.Data
        Get
            Return _AqtData
        End Get
        Set(ByVal value As AQTData.Data)
            _AqtData = value
        End Set
    End Property
    Public ReadOnly Property RutaBaseDatos As String
        Get
            Return _msArchivo
        End Get
    End Property

    Friend Sub CambiaEscenario(ByVal newEscenario As Integer)
        '
        '  Actualiza el escenario actual de trabajo
        '
        Dim row As AQTData.AQTDataSet.EscenarioRow
        ' If no row matches, the pra fields keep the previous scenario's values while _miEscenario
        ' still takes newEscenario.
        For Each row In AqtData.dsEscenarios.Rows
            ' The first row with the requested code is used; Exit For ignores any later
            ' duplicates.
            If row.CodEscenario = newEscenario Then
                AqtData.praCodEscenario = newEscenario
                AqtData.praPathEscenario = row.PathEscenario
                AqtData.praTopologia = row.ArchTopo
                AqtData.DatosAportacionesSimGes = row.DatosAportacionesSimGes
                AqtData.praArchAport = row.ArchAport
                AqtData.praNombreEscenario = row.NomEscenario
                Exit For
            End If
        Next row
        Me._miEscenario = newEscenario
    End Sub
    ''' <summary>
    ''' Creates a new scenario from the current one and returns its code, or -1 if the database did
    ''' not open. The current scenario is not switched to the copy.
    ''' </summary>
    Friend Function CopiaEscenarioTrabajo() As Integer
        If _miEstado > 0 Then
            Dim rowEscenario As AQTData.AQTDataSet.EscenarioRow
            rowEscenario = AqtData.DameEscenarioActual()
            Dim rowEscNew As AQTData.AQTDataSet.EscenarioRow
            rowEscNew = AqtData.CrearDesdeEscenario(_msArchivo, rowEscenario)
            Dim iEscenario As Integer = rowEscNew.CodEscenario
            ' Reloads the scenario list so the new row can be selected later through
            ' CambiaEscenario.
            Me.AqtData.dsEscenarios = AqtData.dtEscenarios.GetData
            Return iEscenario
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Rereads PlayDatos from the database each time and also stores it in AqtData.dtPlayDatos,
    ''' replacing the table used by BorrarRegistrosSimulaciones.
    ''' </summary>
    Friend Function GetPlayDatos() As AQTData.AQTDataSet.PlayDatosDataTable
        Me.AqtData.dtPlayDatos = Me.AqtData.taPlayDatos.GetData
        Return Me.AqtData.dtPlayDatos
    End Function
    Friend Function GetFuenteAportaciones() As Integer
        Return AqtData.DatosAportacionesSimGes
    End Function

    Friend Function GetArchivoAportaciones() As String
        Return Me.AqtData.praArchAport
    End Function

    ''' <summary>
    ''' Returns a new table holding the AportacionArchivo row of each element of type 20. ImportRow
    ''' copies each row, so edits to the result do not touch AqtData's tables.
    ''' </summary>
    Friend Function GetColumnasAportaciones() As AQTData.AQTDataSet.AportacionArchivoDataTable
        Dim dt As New AQTData.AQTDataSet.AportacionArchivoDataTable
        If _tAuxEscElem Is Nothing Then
            _tAuxEscElem = AqtData.DameListaElementos()
        End If
        For Each row As AQTData.AQTDataSet.TAuxEscElemRow In _tAuxEscElem.Rows
            If row.CodTipoElem = 20 Then
                Dim rowArchivo As AQTData.AQTDataSet.AportacionArchivoRow = AqtData.DameAportacionArchivoRow(row.CodElemento)
                dt.ImportRow(rowArchivo)


            End If
        Next
        Return dt
    End Function


    ''' <summary>
    ''' Writes source value 2 on the current scenario and then on every type 20 element's Aportacion
    ''' row. Each row is saved on its own, and _miEstado is not checked first.
    ''' </summary>
    Friend Sub SetAportacionesToBaseDatos()
        ' paso 1 ........ definimos la fuente de datos en el escenario actual

        Dim rowEsc As AQTData.AQTDataSet.EscenarioRow
        rowEsc = AqtData.DameEscenarioActual
        rowEsc.DatosAportacionesSimGes = 2
        AqtData.UpdateEscenario(rowEsc)

        Dim dtAux As AQTData.AQTDataSet.TAuxEscElemDataTable
        dtAux = Me.GetElementos(20) 'Aportaciones'
        For Each row As AQTData.AQTDataSet.TAuxEscElemRow In dtAux
            Dim rowAportacion As AQTData.AQTDataSet.AportacionRow
            rowAportacion = AqtData.DameAportacionRow(row.CodElemento)
            rowAportacion.FuenteDatos = 2
            AqtData.UpdateAportacionRow(rowAportacion)
        Next
    End Sub
    ''' <summary>
    ''' Reads the historic monthly series with data type 202 for one element. It returns Nothing if
    ''' the database did not open.
    ''' </summary>
    Friend Function GetSeriesAportaciones(ByVal codelem As Integer) As AQTData.AQTDataSet.TAuxMensualHistorDataTable
        If _miEstado > 0 Then
            Return AqtData.DameAportacionHisto(codelem, 202)
        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' Replaces all type 202 series. For example, with three type 20 elements, all three series are
    ''' deleted even if the table holds rows for only one, so the other two end up empty. A Nothing
    ''' argument leaves everything as it was.
    ''' </summary>
    Friend Sub EscribeAportaciones(ByVal series As AQTData.AQTDataSet.TAuxMensualHistorDataTable)
        If Not series Is Nothing Then
            Dim dtAux As AQTData.AQTDataSet.TAuxEscElemDataTable
            dtAux = Me.GetElementos(20) 'Aportaciones'
            Dim lim As Integer = dtAux.Rows.Count - 1
            For i As Integer = 0 To lim
                Dim codelem As Integer = dtAux(i).CodElemento
                Me.AqtData.DeleteByCodElemMensualHitorico(codelem, 202)
            Next

            AqtData.UpdatetauxMensualHistorico(series)
        End If
    End Sub
    ''' <summary>
    ''' Replaces one element's monthly series of the given data type: the old rows are deleted
    ''' first, then the rows in demMens are written.
    ''' </summary>
    Friend Sub EscribeDemanda(ByVal codElem As Integer, ByVal demMens As AQTData.AQTDataSet.TAuxMensualMedioDataTable, ByVal tipoDato As Integer)
        Me.AqtData.DeleteByCodElemMensualMedio(codElem, tipoDato)
        AqtData.UpdateTauxMensualMedio(demMens)

    End Sub
    ''' <summary>
    ''' Filters the cached element list by CodTipoElem into a new table. For example, if five cached
    ''' rows include two of type 20, GetElementos(20) returns a table with those two.
    ''' </summary>
    Friend Function GetElementos(ByVal tipo As Integer) As AQTData.AQTDataSet.TAuxEscElemDataTable
        Dim dt As New AQTData.AQTDataSet.TAuxEscElemDataTable
        If _tAuxEscElem Is Nothing Then
            _tAuxEscElem = AqtData.DameListaElementos()
        End If
        For Each row As AQTData.AQTDataSet.TAuxEscElemRow In _tAuxEscElem.Rows
            If row.CodTipoElem = tipo Then
                dt.ImportRow(row)
            End If
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Seeds PlayDatos only when the table is empty, so a second call adds nothing. It returns True
    ''' in every case, including when the database did not open.
    ''' </summary>
    Friend Function CreaRegistrosIniciales() As Boolean
        ' Crea los registros iniciales para realizar los primeros estudios por defecto
        If _miEstado > 0 Then
            Me.AqtData.dtPlayDatos = Me.AqtData.taPlayDatos.GetData
            If Me.AqtData.dtPlayDatos.Rows.Count <= 0 Then
                Dim rowPlayDatos As AQTData.AQTDataSet.PlayDatosRow
                rowPlayDatos = Me.AqtData.dtPlayDatos.NewRow
                rowPlayDatos.Simulacion = 0
                rowPlayDatos.Codigo = 0
                ' Building this string calls CopiaEscenarioTrabajo, which creates a new scenario
                ' as a side effect. Its code goes into EscenarioPlay and the current scenario's
                ' code goes into EscenarioBase.
                rowPlayDatos.Comandos = "<Variante><Id>1</Id><Titulo>Sistema completo</Titulo><EscenarioPlay>" & Me.CopiaEscenarioTrabajo() & "</EscenarioPlay><EscenarioBase>" & Me._miEscenario.ToString & "</EscenarioBase></Variante>"
                rowPlayDatos.Descripcion = "Variaciones generales de demandas y recursos."
                ' Every seeded row has Simulacion 0, so BorrarRegistrosSimulaciones never removes
                ' it.
                Me.AqtData.dtPlayDatos.Rows.Add(rowPlayDatos)

                rowPlayDatos = Me.AqtData.dtPlayDatos.NewRow
                rowPlayDatos.Simulacion = 0
                rowPlayDatos.Codigo = 101
                rowPlayDatos.Comandos = "<Accion>EditAportacionesMedia</Accion>"
                rowPlayDatos.Descripcion = "Promedio de todas las aportaciones"
                Me.AqtData.dtPlayDatos.Rows.Add(rowPlayDatos)

                rowPlayDatos = Me.AqtData.dtPlayDatos.NewRow
                rowPlayDatos.Simulacion = 0
                rowPlayDatos.Codigo = 102
                rowPlayDatos.Comandos = "<Accion>EditAportacionesVarianza</Accion>"
                rowPlayDatos.Descripcion = "Variabilidad de todas las aportaciones"
                Me.AqtData.dtPlayDatos.Rows.Add(rowPlayDatos)

                rowPlayDatos = Me.AqtData.dtPlayDatos.NewRow
                rowPlayDatos.Simulacion = 0
                rowPlayDatos.Codigo = 103
                rowPlayDatos.Comandos = "<Accion>EditDemandas</Accion>"
                rowPlayDatos.Descripcion = "Volumen de todas las demandas"
                Me.AqtData.dtPlayDatos.Rows.Add(rowPlayDatos)

                rowPlayDatos = Me.AqtData.dtPlayDatos.NewRow
                rowPlayDatos.Simulacion = 0
                rowPlayDatos.Codigo = 201
                rowPlayDatos.Comandos = "<Modelo>Simges</Modelo>"
                rowPlayDatos.Descripcion = "SIMGES"
                Me.AqtData.dtPlayDatos.Rows.Add(rowPlayDatos)

                rowPlayDatos = Me.AqtData.dtPlayDatos.NewRow
                rowPlayDatos.Simulacion = 0
                rowPlayDatos.Codigo = 301
                rowPlayDatos.Comandos = "<Accion>SumaDeficit</Accion>"
                rowPlayDatos.Descripcion = "Déficit obtenido en todas las demandas"
                Me.AqtData.dtPlayDatos.Rows.Add(rowPlayDatos)

                rowPlayDatos = Me.AqtData.dtPlayDatos.NewRow
                rowPlayDatos.Simulacion = 0
                rowPlayDatos.Codigo = 302
                rowPlayDatos.Comandos = "<Accion>SumaVolEmbalsado</Accion>"
                rowPlayDatos.Descripcion = "Volumen reservas obtenido en todos los embalses"
                Me.AqtData.dtPlayDatos.Rows.Add(rowPlayDatos)

                ' All seven new rows are written in a single call.
                Me.AqtData.UpdatePlayDatos(Me.AqtData.dtPlayDatos)
            End If
        End If
        Return True
    End Function

    Friend Sub BorrarRegistrosSimulaciones()
        '
        ' Borra los registros correspondiente a resultados de simulaciones
        '
        Dim playRows = AqtData.dtPlayDatos.Where(Function(o) o.Simulacion > 0).ToList
        For Each playrow In playRows
            ' Deletes in the database by the pair (Simulacion, Codigo). The rows in dtPlayDatos
            ' stay until the table is loaded again.
            Call AqtData.taPlayDatos.BorrarSimulacionCodigo(playrow.Simulacion, playrow.Codigo)
        Next
    End Sub
End Class
End Namespace
