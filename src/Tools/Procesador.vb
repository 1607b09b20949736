Imports AqtPlayer.My.Resources
Namespace Tools
Friend Class Procesador
    ''' <summary>
    ''' One simulation variant. _estado 0 is a placeholder from the parameterless constructor, 1 has
    ''' the edit scenario, 2 also has the base scenario reader. Only a variant built with an editor
    ''' can reach state 2.
    ''' </summary>
    Private Class Variante
        Private ReadOnly _mcPyEdit As EditorAqtData
        Private _mcPyBase As EditorAqtData
        Private _estado As Integer
        Private _mEvents As System.ComponentModel.EventHandlerList = Nothing
        Friend Property Id As Integer
        Friend Property Titulo As String
        Friend Property EscenarioPlay As Integer
        Friend Property EscenarioBase As Integer

        Friend ReadOnly Property Estado As Integer
            Get
                Return _estado
            End Get
        End Property

        Friend ReadOnly Property Editor As EditorAqtData
            Get
                Return _mcPyEdit
            End Get
        End Property

        Public Sub New(ByVal aqtDataEdit As EditorAqtData, ByVal iVar As Integer)
            _mcPyEdit = aqtDataEdit
            Me.Id = iVar
            ' tras esta inicialización la variante está en estado 1: cargada
            _estado = 1
        End Sub

        Public Sub New()
            ' Constructor sin argumentos
            ' inicializado en estado 0: no cargado
            _estado = 0
        End Sub

        ''' <summary>
        ''' Acts only in state 1. In states 0 and 2 it returns False and changes nothing, so calling
        ''' it again on a variant already in state 2 also returns False.
        ''' </summary>
        Friend Function IniciaLectorDatosBase() As Boolean
            ' en estado 1 tengo definido el cpasis, solo queda iniciar el pasisbase
            If _estado = 1 Then
                ' mira si existe el cp escenario base 0
                If EscenarioBase <= 0 Then EscenarioBase = 0 : Return False
                Dim cpBase As String
                cpBase = _mcPyEdit.AqtData.praBaseDatos
                Try
                    ' en AqtData se envía como argumento el escenario inicial de la base de datos
                    ' no el escenario actual
                    _mcPyBase = New EditorAqtData(cpBase, EscenarioBase)
                    _estado = 2
                    Return True
                Catch ex As Exception
                    ' el cp base pudo ser borrado
                    EscenarioBase = 0
                End Try
            End If
            Return False
        End Function

        Friend Function EdicionDatos(ByVal iSim As Integer) As Boolean
            'graba las ediciones en el cp del escenario actual (ultimo cargado)
            'para ello accede a las bases de datos del cp de la variante (cpbase) y del escenario actual (cpactual)
            ' importante: no se deben hacer operaciones con Post sobre la base de datos
            Dim datEd As New LectorComandos
            ' Edits need state 2: both the edit scenario and the base scenario reader must be
            ' loaded.
            If _estado = 0 Then Return False
            If _estado = 1 Then Return False
            If _estado = 2 Then  ' habilitados cpBase y cpEdi
                RaiseEvent MostrarMensaje(msgSeleccionadoCambios, New EventArgs)
                'Primero obtener los códigos de los cambios aportaciones
                ' cargo las ediciones del cp en una lista
                Dim prlEdic As AQTData.AQTDataSet.PlayDatosRow
                Dim elemEdiAportaciones, elemEdiDemandas As New List(Of DatosEdiciones)
                ' busca las ediciones de aportaciones
                Dim accion As String
                For Each prlEdic In _mcPyEdit.AqtData.dtPlayDatos.Rows
                    ' Codigo ranges split a simulation's rows: 101-199 are data edits (this loop),
                    ' 201-299 are programs to run, 301-399 are result summaries. Code 0 holds
                    ' header fields such as Variante and Titulo.
                    If prlEdic.Simulacion = iSim And prlEdic.Codigo > 100 And prlEdic.Codigo < 200 Then
                        datEd.Lee("<Comandos>" & prlEdic.Comandos & "</Comandos>")
                        accion = datEd.DameValor("Accion", 0)
                        Select Case accion
                            Case "EditAportacionesMedia", "EditAportacionesVarianza"
                                Dim datAportasEd As DatosEdiciones
                                datAportasEd.Codigo = prlEdic.Codigo
                                datAportasEd.Coef = prlEdic.Coeficiente
                                If accion.Equals("EditAportacionesVarianza") Then
                                    datAportasEd.MedVar = False
                                Else
                                    datAportasEd.MedVar = True
                                End If
                                Dim strElemsEdit() As String
                                strElemsEdit = Split(datEd.DameValor("CodElementos", 0), " ")
                                ' "False" or a leading 0 means every element of the type. OrElse
                                ' keeps CDbl from seeing "False"; any other non-numeric first
                                ' token throws.
                                If strElemsEdit(0).Equals("False") OrElse CDbl(strElemsEdit(0)) = 0 Then
                                    ' hay que buscar los elementos a los que afecta esta edición
                                    ' Suponga que son todas las aportaciones
                                    Dim dtEsa As AQTData.AQTDataSet.TAuxEscElemDataTable
                                    dtEsa = _mcPyEdit.GetElementos(20) ' las aportaciones superficiales son el tipo 20
                                    ReDim strElemsEdit(dtEsa.Rows.Count - 1)
                                    For k As Integer = 0 To dtEsa.Rows.Count - 1
                                        strElemsEdit(k) = CStr(dtEsa.Item(k).CodElemento)
                                    Next
                                End If
                                datAportasEd.Elems = New List(Of Integer)
                                For j As Integer = 0 To strElemsEdit.Length - 1
                                    datAportasEd.Elems.Add(CInt(strElemsEdit(j)))
                                Next
                                ' Both inflow actions share this list; MedVar tells
                                ' EditaAportaciones which formula to apply.
                                elemEdiAportaciones.Add(datAportasEd)
                            Case "EditDemandas"
                                ' si es una edicion de demandas
                                Dim datDemandsEd As DatosEdiciones
                                datDemandsEd.Codigo = prlEdic.Codigo
                                datDemandsEd.Coef = prlEdic.Coeficiente
                                Dim strElemsEditD() As String
                                strElemsEditD = Split(datEd.DameValor("CodElementos", 0), " ")
                                If strElemsEditD(0).Equals("False") OrElse CDbl(strElemsEditD(0)) = 0 Then
                                    ' si se disponen todas las demandas
                                    ' hay que buscar los elementos a los que afecta esta edición
                                    ' Suponga que son todas las tomas
                                    Dim dtEsa As AQTData.AQTDataSet.TAuxEscElemDataTable
                                    dtEsa = _mcPyEdit.GetElementos(30) ' las demandas son el tipo 30
                                    ReDim strElemsEditD(dtEsa.Rows.Count - 1)
                                    For k As Integer = 0 To dtEsa.Rows.Count - 1
                                        strElemsEditD(k) = CStr(dtEsa.Item(k).CodElemento)
                                    Next
                                End If
                                datDemandsEd.Elems = New List(Of Integer)
                                For j As Integer = 0 To strElemsEditD.Length - 1
                                    datDemandsEd.Elems.Add(CInt(strElemsEditD(j)))
                                Next
                                elemEdiDemandas.Add(datDemandsEd)
                            Case Else
                                ' An unknown action is reported and its row skipped; the remaining
                                ' edits still run.
                                MsgBox(String.Format(msgAccionDesconocida, accion))
                        End Select
                    End If
                Next
                RaiseEvent MostrarMensaje(msgEditandoAportaciones, New EventArgs)
                ' hacer ediciones de aportaciones
                If Not EditaAportaciones(elemEdiAportaciones) Then Return False
                RaiseEvent MostrarMensaje(msgEditandoDemandas, New EventArgs)
                ' hacer ediciones de demandas
                If Not EditaDemandas(elemEdiDemandas) Then Return False

                Return True ' todo va bien
            End If
            Return False
        End Function

        ''' <summary>
        ''' Values are always read from the base scenario and written to the edit scenario.
        ''' Repeating the run therefore applies the coefficients to base data again instead of
        ''' compounding on the previous result. An empty list returns True and writes nothing.
        ''' </summary>
        Private Function EditaAportaciones(ByVal cambios As List(Of DatosEdiciones)) As Boolean
            ' realiza la edicion del conjutno de aportaciones proporcionadas
            ' Las aportaciones editadas se toman de cpbase y se escriben en cp edicion
            Dim casos As New Dictionary(Of Integer, Single)

            If cambios.Count < 1 Then Return True
            ' ordena cambios por codigo
            cambios = cambios.OrderBy(Function(o) o.Codigo).ToList()
            ' Leer todos los datos de los canales de aportaciones necesarios
            Dim ftApo As Integer
            RaiseEvent MostrarMensaje(msgTipoAportaciones, New EventArgs)
            ftApo = _mcPyBase.GetFuenteAportaciones()
            Dim dtCodEle As AQTData.AQTDataSet.TAuxEscElemDataTable
            ' dtCodEle : declara todos los elementos con aportaciones
            RaiseEvent MostrarMensaje(msgObteniendoElementosAportacion, New EventArgs)
            dtCodEle = _mcPyEdit.GetElementos(20)
            Dim nApos As Integer
            nApos = dtCodEle.Rows.Count
            Dim dtEditables As New AQTData.AQTDataSet.TAuxMensualHistorDataTable
            Dim dtArchAporta As AQTData.AQTDataSet.AportacionArchivoDataTable
            Dim anioInicial As Integer
            ' Source 3 reads a text file named by the base scenario, and source 2 reads the base
            ' database. Any other value leaves casos and dtEditables empty.
            If ftApo = 3 Then
                dtArchAporta = _mcPyBase.GetColumnasAportaciones()
                Dim archApo As String
                archApo = _mcPyBase.GetArchivoAportaciones()
                If Not System.IO.File.Exists(archApo) Then
                    RaiseEvent MostrarMensaje(errorNoExisteAporta, New EventArgs)
                    Return False
                End If
                RaiseEvent MostrarMensaje(msgLeyendoArchAporta, New EventArgs)
                Dim srApoAux As System.IO.StreamReader
                Dim nColumnas As Integer
                srApoAux = FileIO.FileSystem.OpenTextFileReader(archApo, System.Text.Encoding.UTF8)
                ' Header layout: three lines are skipped, the fourth is read into nColumnas and sets
                ' how many values each data row holds, and the fifth is skipped.
                srApoAux.ReadLine()
                srApoAux.ReadLine()
                srApoAux.ReadLine()
                nColumnas = srApoAux.ReadLine
                ' Se leen todos los datos en una Collection  de arrays
                Dim coApos As New ObjectModel.Collection(Of Single())
                Dim aporAux() As String
                srApoAux.ReadLine()
                ' Any parse failure, including a short or blank row, ends reading silently and
                ' keeps the rows already in coApos.
                Try
                    ' The first token of the first data row gives anioInicial, used below as the
                    ' starting year. The second token is skipped, and the nColumnas values follow from
                    ' the third token on.
                    aporAux = srApoAux.ReadLine.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                    anioInicial = CInt(aporAux(0))
                    Dim valsPrimerMes(nColumnas - 1) As Single
                    For j As Integer = 0 To nColumnas - 1
                        valsPrimerMes(j) = CSng(aporAux(j + 2))
                    Next
                    coApos.Add(valsPrimerMes)
                    ' Each row is one month; reading stops at end of file.
                    Do
                        aporAux = srApoAux.ReadLine.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                        Dim valsMes(nColumnas - 1) As Single
                        For j As Integer = 0 To nColumnas - 1
                            valsMes(j) = CSng(aporAux(j + 2))
                        Next
                        coApos.Add(valsMes)
                    Loop Until srApoAux.EndOfStream

                Catch ex As Exception

                End Try
                srApoAux.Close()
                ' coApos contiene todos los datos de las aportaciones de cada elemento del dtAportas mayores de 
                Dim sumApo As Single
                Dim iCol As Integer
                Dim codEle As Integer
                Dim anno As Short
                Dim mes As Byte
                For k As Integer = 0 To nApos - 1
                    RaiseEvent MostrarMensaje(String.Format(My.Resources.msgGenerandoDatosAporta, k), New EventArgs)
                    sumApo = 0
                    codEle = dtCodEle.Item(k).CodElemento
                    iCol = DameColumna(codEle, dtArchAporta)
                    ' Columna counts file columns from 1, while the row arrays index from 0.
                    iCol -= 1
                    anno = CShort(anioInicial)
                    ' The series starts in month 10 and rolls to month 1 of the next year after
                    ' month 12. Starting at 1980, rows 0 to 3 are 1980/10, 1980/11, 1980/12 and
                    ' 1981/1. The info file uses the same start month.
                    mes = 10

                    For i As Integer = 0 To coApos.Count - 1
                        ' Each row is keyed to the edit scenario, not the base one.
                        dtEditables.AddTAuxMensualHistorRow(anno, mes, coApos.Item(i)(iCol), 202, codEle, _mcPyEdit.Escenario)
                        sumApo += coApos.Item(i)(iCol)
                        mes += 1
                        If mes = 13 Then mes = 1 : anno += CShort(1)
                    Next
                    ' Average over all months. With no rows read, the Single division gives NaN
                    ' instead of an error. casos.Add throws if an element code appears twice.
                    casos.Add(codEle, sumApo / coApos.Count)
                Next
                RaiseEvent MostrarMensaje(msgActualizandoTipoAporta, New EventArgs)
                _mcPyEdit.SetAportacionesToBaseDatos()
            ElseIf ftApo = 2 Then
                ' hay que leerlos de la base de datos
                ' corresponde al dataset de aportaciones aportaDataSet
                ' mirar documentacion sobre tablas y relaciones en
                ' http://msdn.microsoft.com/en-us/library/ms171796(VS.80).aspx
                Dim datosAportas As AQTData.AQTDataSet.TAuxMensualHistorDataTable
                Dim data As AQTData.AQTDataSet.TAuxMensualHistorRow
                RaiseEvent MostrarMensaje(msgLeyendoAportaBaseDatos, New EventArgs)
                For k As Integer = 0 To nApos - 1
                    Dim suma As Single
                    ' obtener todas las aportaciones del elemento seleccionado
                    datosAportas = _mcPyBase.GetSeriesAportaciones(dtCodEle.Item(k).CodElemento)
                    ' añadirlos a la nueva tabla
                    suma = 0
                    For Each data In datosAportas.Rows
                        ' Base rows are copied under the edit scenario code, and their sum gives
                        ' the mean used by variance edits.
                        dtEditables.AddTAuxMensualHistorRow(data.Annio, data.Mes, data.Valor, data.TipoDato, data.CodElemento, _mcPyEdit.Escenario)
                        suma += data.Valor
                    Next
                    casos.Add(dtCodEle.Item(k).CodElemento, suma / datosAportas.Rows.Count)
                Next
            End If
            ' ahora realizar los cambios 
            RaiseEvent MostrarMensaje(msgRealizandoCambiosAporta, New EventArgs)
            ' Changes run in list order and compound on the same rows: a mean coef 1.2 followed by
            ' 0.5 leaves 0.6 times the base value.
            For Each cam In cambios
                Dim coef As Single
                coef = cam.Coef
                For Each idElem In cam.Elems
                    Dim med As Single
                    ' med is the average of the unedited series, taken before any change. A
                    ' variance edit after a mean edit on the same element still centres on the
                    ' original mean. Every code in Elems must be a key of casos, which holds only
                    ' the elements loaded above.
                    med = casos(idElem)
                    For Each data As AQTData.AQTDataSet.TAuxMensualHistorRow In dtEditables.Rows
                        If data.CodElemento = idElem Then
                            ' Modificar el valor por el adecuado
                            If cam.MedVar Then
                                data.Valor = data.Valor * coef
                            Else
                                ' Variance edit: values are pulled toward or pushed away from the
                                ' element's mean by coef, then clamped at zero. With med 10 and
                                ' coef 0.5, 16 becomes 13. With coef 2, 2 becomes 10 + (2 - 10) *
                                ' 2 = -6 and is stored as 0.
                                data.Valor = med + (data.Valor - med) * coef
                                If data.Valor < 0 Then data.Valor = 0
                            End If
                        End If
                    Next
                Next
            Next
            ' escribir la nueva tabla en el escenario final
            RaiseEvent MostrarMensaje(msgActualizandoAporta, New EventArgs)
            _mcPyEdit.EscribeAportaciones(dtEditables)
            Return True
        End Function

        ''' <summary>
        ''' Two passes. First each demand node's monthly total is scaled and written with code 214.
        ''' Then every type-40 element of the base scenario whose NudoDestino is an edited node gets
        ''' its monthly peak (code 210) and gtDotAnual scaled by the same coef.
        ''' </summary>
        Private Function EditaDemandas(ByVal cambios As List(Of DatosEdiciones)) As Boolean
            ' realiza la edición de demandas dem y tor
            If cambios.Count < 1 Then Return True
            Dim dmds As New Dictionary(Of Integer, AQTData.AQTDataSet.TAuxMensualMedioDataTable)
            Dim dmds_ed As New Dictionary(Of Integer, AQTData.AQTDataSet.TAuxMensualMedioDataTable)
            Dim cambiosTomas As New List(Of DatosEdiciones)
            Dim elemsDem As AQTData.AQTDataSet.TAuxEscElemDataTable
            elemsDem = _mcPyBase.GetElementos(40)

            For Each cam In cambios
                Dim coef As Single
                coef = cam.Coef
                For Each elem In cam.Elems
                    ' obtener la demanda del nudo nudoc
                    ' si todavía no se ha obtenido, pasar a obtenerla
                    Dim demAux As AQTData.AQTDataSet.TAuxMensualMedioDataTable
                    Dim demM As AQTData.AQTDataSet.TAuxMensualMedioDataTable
                    If Not dmds.ContainsKey(elem) Then
                        demAux = _mcPyBase.AqtData.DameDemandaTotalMensual(elem)
                        ' A node with fewer than 12 monthly rows throws. Nothing in EdicionDatos
                        ' or EjecutarProceso catches it, so it reaches the caller of
                        ' EjecutarProceso.
                        If demAux.Rows.Count < 12 Then Throw New Exception(String.Format(errorDemanda, elem))
                        dmds.Add(elem, demAux)
                    End If
                    ' A second edit on the same node multiplies the already scaled values: coef
                    ' 1.2 then 0.5 gives 0.6 of base. Only the first 12 rows are rescaled.
                    If dmds_ed.ContainsKey(elem) Then
                        ' si la demanda ya ha sido editada
                        For k As Integer = 0 To 11
                            dmds_ed.Item(elem).Item(k).Valor = dmds_ed.Item(elem).Item(k).Valor * coef
                        Next
                    Else
                        demM = New AQTData.AQTDataSet.TAuxMensualMedioDataTable
                        For Each data As AQTData.AQTDataSet.TAuxMensualMedioRow In dmds(elem)
                            Dim demRow As AQTData.AQTDataSet.TAuxMensualMedioRow
                            demRow = CType(demM.NewRow, AQTData.AQTDataSet.TAuxMensualMedioRow)
                            demRow.Valor = data.Valor * coef
                            demRow.CodEscenario = _mcPyEdit.Escenario
                            demRow.CodElemento = data.CodElemento
                            demRow.Mes = data.Mes
                            demRow.TipoDato = data.TipoDato
                            demM.Rows.Add(demRow)
                        Next
                        dmds_ed.Add(elem, demM)
                    End If
                    Dim dmaux As New DatosEdiciones
                    dmaux.Codigo = cam.Codigo
                    dmaux.Coef = coef
                    dmaux.Elems = New List(Of Integer)
                    For Each aux In elemsDem
                        If aux.NudoDestino = elem Then dmaux.Elems.Add(aux.CodElemento)
                    Next
                    cambiosTomas.Add(dmaux)
                Next
            Next
            ' ahora todas las demandas editadas se escriben en el cp actual
            For Each aux As KeyValuePair(Of Integer, AQTData.AQTDataSet.TAuxMensualMedioDataTable) In dmds_ed
                _mcPyEdit.EscribeDemanda(aux.Key, aux.Value, 214)
            Next

            Dim puntasTomas As New Dictionary(Of Integer, AQTData.AQTDataSet.TAuxMensualMedioDataTable)
            Dim tcs As New Dictionary(Of Integer, AQTData.AQTDataSet.TomaDemandaRow)
            Dim puntasTomasEd As New Dictionary(Of Integer, AQTData.AQTDataSet.TAuxMensualMedioDataTable)
            Dim tcs_ed As New Dictionary(Of Integer, AQTData.AQTDataSet.TomaDemandaRow)
            For Each cam In cambiosTomas
                Dim coef As Single
                coef = cam.Coef
                For Each elemQ In cam.Elems
                    Dim demAux As AQTData.AQTDataSet.TAuxMensualMedioDataTable
                    Dim demM As AQTData.AQTDataSet.TAuxMensualMedioDataTable
                    If Not puntasTomas.ContainsKey(elemQ) Then
                        demAux = _mcPyBase.AqtData.DamePuntaMensualToma(elemQ)
                        If demAux.Rows.Count < 12 Then Throw New Exception(String.Format(errorToma, elemQ))
                        puntasTomas.Add(elemQ, demAux)
                    End If
                    If puntasTomasEd.ContainsKey(elemQ) Then
                        ' si la demanda ya ha sido editada
                        For k As Integer = 0 To 11
                            puntasTomasEd.Item(elemQ).Item(k).Valor = puntasTomasEd.Item(elemQ).Item(k).Valor * coef
                        Next
                    Else
                        demM = New AQTData.AQTDataSet.TAuxMensualMedioDataTable
                        For Each data As AQTData.AQTDataSet.TAuxMensualMedioRow In puntasTomas(elemQ)
                            Dim demRow As AQTData.AQTDataSet.TAuxMensualMedioRow
                            demRow = CType(demM.NewRow, AQTData.AQTDataSet.TAuxMensualMedioRow)
                            demRow.Valor = data.Valor * coef
                            demRow.CodEscenario = _mcPyEdit.Escenario
                            demRow.CodElemento = data.CodElemento
                            demRow.Mes = data.Mes
                            demRow.TipoDato = data.TipoDato
                            demM.Rows.Add(demRow)
                        Next
                        puntasTomasEd.Add(elemQ, demM)
                    End If
                    If Not tcs.ContainsKey(elemQ) Then
                        Dim toma As AQTData.AQTDataSet.TomaDemandaRow
                        toma = _mcPyBase.AqtData.DameTomaRow(elemQ)
                        If Not IsNothing(toma) Then tcs.Add(elemQ, toma)
                    End If
                    If tcs_ed.ContainsKey(elemQ) Then
                        tcs_ed.Item(elemQ).gtDotAnual = tcs_ed.Item(elemQ).gtDotAnual * coef
                    Else
                        Dim toma As AQTData.AQTDataSet.TomaDemandaRow
                        toma = _mcPyEdit.AqtData.DameTomaRow(elemQ)
                        ' The annual allocation starts from the base row and is stored in the edit
                        ' scenario's row object.
                        toma.gtDotAnual = tcs(elemQ).gtDotAnual * coef
                        tcs_ed.Add(elemQ, toma)
                    End If
                Next
            Next
            ' ahora todos los literales editados se escriven en el cp actual
            For Each aux As KeyValuePair(Of Integer, AQTData.AQTDataSet.TAuxMensualMedioDataTable) In puntasTomasEd
                _mcPyEdit.EscribeDemanda(aux.Key, aux.Value, 210)
                ' Every key of puntasTomasEd was also added to tcs_ed in the loop above.
                _mcPyEdit.AqtData.UpdateTomaRow(tcs_ed.Item(aux.Key))
            Next

            Return True
        End Function

        ''' <summary>
        ''' First matching position, or -1 when icod is absent.
        ''' </summary>
        Private Shared Function Posicion(ByVal elemsAporta As AQTData.AQTDataSet.TAuxEscElemDataTable, ByVal icod As Integer) As Integer
            ' obtiene la posicion relativa del objeto icod en la tabla auxiliar de objetos
            For k As Integer = 0 To elemsAporta.Rows.Count - 1
                If elemsAporta.Item(k).CodElemento = icod Then Return k
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Returns the stored Columna of the first matching row, or -1 when codelem has no row.
        ''' </summary>
        Private Shared Function DameColumna(ByVal codelem As Integer, _
                                            ByVal colsApo As AQTData.AQTDataSet.AportacionArchivoDataTable) As Integer
            ' funcion que obtiene la columna del archivo correspondiente al elemento codelem
            ' el valor devuelto coincide con el campo Columna que se almacena en el dataset
            ' no corresponde con el indice posicion en la nueva tabla, inicializado a 0
            ' mirar tablaAportaciones en el Dataset  aportaciones.xsd
            For Each aux As AQTData.AQTDataSet.AportacionArchivoRow In colsApo.Rows
                If aux.CodDato = codelem Then Return aux.Columna
            Next
            Return -1

        End Function

        ''' <summary>
        ''' Plain concatenation, not Path.Combine: the two parts must already carry the separator
        ''' between them. The base scenario folder is looked up under the variant's database path.
        ''' </summary>
        Friend Function DameDirEscenarioBase() As String
            'dir base datos de la variante + directorio base
            Return _mcPyEdit.AqtData.praPathBaseDatos + _mcPyBase.AqtData.praPathEscenario
        End Function

        Friend Function DameDirEscenarioSimulacion() As String
            'dir base datos de la variante + directorio base
            Return _mcPyEdit.AqtData.praPathBaseDatos + _mcPyEdit.AqtData.praPathEscenario
        End Function

        Private ReadOnly Property Events As System.ComponentModel.EventHandlerList
            Get
                If _mEvents Is Nothing Then _mEvents = New System.ComponentModel.EventHandlerList
                Return _mEvents
            End Get
        End Property

        Public Custom Event MostrarMensaje As EventHandler
            AddHandler(ByVal value As EventHandler)
                Events.AddHandler("MostrarMensajeEvent", value)
            End AddHandler
            RemoveHandler(ByVal value As EventHandler)
                Events.RemoveHandler("MostrarMensajeEvent", value)
            End RemoveHandler
            RaiseEvent(ByVal sender As Object, ByVal e As System.EventArgs)
                Dim manejador As EventHandler = TryCast(Events("MostrarMensajeEvent"), EventHandler)
                If manejador IsNot Nothing Then manejador.Invoke(sender, e)
            End RaiseEvent
        End Event

        Private Structure DatosEdiciones
            Public Codigo As Integer
            Public Coef As Single
            Public MedVar As Boolean
            Public Elems As List(Of Integer)
        End Structure
    End Class
    ''' <summary>
    ''' One entry per Variante node in the header commands, each on the shared editor.
    ''' </summary>
    Private ReadOnly _variantes As New List(Of Variante)

    ' El objeto presentaVariante se almacena para poder acceder a sus contenidos
    Private _varianteCargada As Variante
    Private ReadOnly _editor As EditorAqtData

    ' directorio de trabajo en el que se almacenan o recogen los datos
    ' del grupo de ejecuciones simultáneas que constituyen una simulación
    Private _strDirPlay As String = String.Empty

    'Resultados procesados de la ultima simulacion realizada en el escenario de
    'simulacion
    Private _procesos As AQTData.AQTDataSet.PlayDatosDataTable
    Private _ecoStrContenido As String
    Private _ecoAnio1 As Integer
    Private _ecoNAnis As Integer
    Private _seriesResumenResultados As New List(Of ResumenResultado)
    Private _mEvents As System.ComponentModel.EventHandlerList = Nothing

    Public Sub New(ByVal aqtDataEdit As EditorAqtData, ByVal iSim As Integer)
        ' para un nuevo objeto Procesador solo se indica la primera simulación
        Try
            _editor = aqtDataEdit
            ' cargar los datos de la presentación correspondiente a la primera simulación
            _varianteCargada = New Variante(aqtDataEdit, CInt(DameValorComandos(iSim, 0, "Variante")))
            'obtener la existencia de todas las presentaciones

            Dim idCargada, idLeida As Integer
            idCargada = _varianteCargada.Id
            Dim vars As String
            vars = DameVariantes()
            Dim lectorVars As New LectorComandos
            lectorVars.Lee("<Variantes>" & vars & "</Variantes>")
            For j As Integer = 0 To lectorVars.DameNumeroNodos("Variante") - 1
                'obtener el contenido de cada presentacion
                idLeida = lectorVars.DameValor("Id", j)
                If idCargada = idLeida Then
                    _variantes.Add(_varianteCargada)
                Else
                    'generar nuevas variantes
                    Dim nVar As New Variante(aqtDataEdit, idLeida)
                    nVar.Id = idLeida
                    _variantes.Add(nVar)
                End If
                ' Variant messages are forwarded through LanzaMensaje. Throughout, the message
                ' text travels as the sender argument and EventArgs is always empty.
                AddHandler _variantes.LastOrDefault.MostrarMensaje, AddressOf LanzaMensaje
                _variantes.LastOrDefault.Titulo = lectorVars.DameValor("Titulo", j)
                _variantes.LastOrDefault.EscenarioPlay = lectorVars.DameValor("EscenarioPlay", j)
                _variantes.LastOrDefault.EscenarioBase = lectorVars.DameValor("EscenarioBase", j)
            Next
            'cargada variante actual. Si el cp base se ha borrado 
            'la inicialización falla y anula la variante actual
            'Si la variante actual ya estaba en progreso, pasar el estado a 2
            If Not _varianteCargada.IniciaLectorDatosBase() Then _varianteCargada = Nothing
        Catch ex As Exception
            _varianteCargada = Nothing
        End Try
    End Sub

    Friend Function EjecutarProceso(ByVal iSim As Integer) As Boolean
        ' Esta función ejecuta el proceso con la simulación iSim previamente generada
        ' con el objeto presentación.
        RaiseEvent MostrarMensaje(msgInicioProceso, New EventArgs)
        'comprobaciones previas
        If IsNothing(_varianteCargada) Then Return False
        ' The simulation must belong to the variant loaded now; CambioDeVariante switches it.
        If CInt(DameValorComandos(iSim, 0, "Variante")) <> _varianteCargada.Id Then Return False
        ' copia la licencia de Aquatool
        If Not CopiaLicencia() Then Return False
        RaiseEvent MostrarMensaje(msgLicenciaValida, New EventArgs)
        ' Realiza las ediciones de los datos que afecten al escenario final
        RaiseEvent MostrarMensaje(msgInicioEdicionDatos, New EventArgs)
        ' Edits must be in the edit scenario before LlamaAlPrograma writes the simges input from
        ' it. Results are read only after the programs have finished.
        If Not _varianteCargada.EdicionDatos(iSim) Then Return False
        RaiseEvent MostrarMensaje(msgLanzaminetoModulos, New EventArgs)
        If Not LlamaAlPrograma(_varianteCargada) Then Return False
        If Not ProcesaResultados(iSim) Then Return False
        RaiseEvent MostrarMensaje(msgFinProceso, New EventArgs)
        Return True
    End Function

    Private Sub LanzaMensaje(ByVal obj As Object, ByVal e As EventArgs)
        'transmite el mensaje del objeto al presentador
        RaiseEvent MostrarMensaje(obj, e)
    End Sub

    ''' <summary>
    ''' The variant id of iSim must exist in _variantes; otherwise _varianteCargada becomes Nothing
    ''' and the next line throws. The return value is ignored: a variant already in state 2 returns
    ''' False but keeps its base reader.
    ''' </summary>
    Public Sub CambioDeVariante(ByVal iSim As Integer)
        ' Esta función cambia los parámetros de la presentación actual
        ' almacenados en _varianteCargada 
        Dim idBuscada As Integer
        idBuscada = CInt(DameValorComandos(iSim, 0, "Variante"))
        _varianteCargada = _variantes.FirstOrDefault(Function(o) o.Id = idBuscada)
        ' hay que recargar los datos base
        _varianteCargada.IniciaLectorDatosBase()
    End Sub

    ''' <summary>
    ''' The variant list lives in the commands of simulation 0, code 0.
    ''' </summary>
    Private Function DameVariantes() As String
        Return DameComandos(0, 0)
    End Function

    Private Function DameVariante(ByVal iSim As Integer) As Integer
        Return CInt(DameValorComandos(iSim, 0, "Variante"))
    End Function

    ''' <summary>
    ''' The commands are wrapped in a single root element; only the first occurrence of campo is
    ''' returned.
    ''' </summary>
    Private Function DameValorComandos(ByVal iSim As Integer, ByVal iCod As Integer, ByVal campo As String) As String
        'Funcion que extrae valgen de la simulación iSim de los comandos de generación
        Dim valor, comandos As String
        comandos = DameComandos(iSim, iCod)
        'Lector de comandos
        Dim lectorComandos As New LectorComandos
        lectorComandos.Lee("<Comandos>" & comandos & "</Comandos>")
        valor = lectorComandos.DameValor(campo, 0)
        Return valor
    End Function

    ''' <summary>
    ''' A missing row yields the formatted error text instead of Nothing, and callers parse that
    ''' text as commands.
    ''' </summary>
    Private Function DameComandos(ByVal iSim As Integer, ByVal iCod As Integer) As String
        'Funcion que extrae los comandos  iCod de la simulación iSim
        Dim comandos As String
        Dim rowsel As AQTData.AQTDataSet.PlayDatosRow
        rowsel = _editor.AqtData.dtPlayDatos.FirstOrDefault(Function(o) o.Simulacion = iSim And o.Codigo = iCod)
        ' si lo ha encontrado
        If rowsel IsNot Nothing Then
            comandos = rowsel.Comandos
        Else
            ' si no lo ha encontrado
            comandos = String.Format(errorDameComandos, iSim, iCod)
        End If
        Return comandos
    End Function

    Private Function CopiaLicencia() As Boolean
        Dim strfich As String
        Dim infolic As FileVersionInfo
        Dim strDir As String
        strfich = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Aquatool.exe")
        If Not IO.File.Exists(strfich) Then RaiseEvent MostrarMensaje(errorNoAquatool, New EventArgs) : Return False
        infolic = FileVersionInfo.GetVersionInfo(strfich)
        ' FileIO.SpecialDirectories.AllUsersApplicationData ends in this application's company,
        ' product and version folders. Three GetDirectoryName calls strip them, and the path is
        ' rebuilt with Aquatool.exe's own company, product and file version.
        strDir = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(FileIO.SpecialDirectories.AllUsersApplicationData))), _
                                 infolic.CompanyName, _
                                 infolic.ProductName, _
                                 infolic.FileVersion)
        If Not IO.Directory.Exists(strDir) Then RaiseEvent MostrarMensaje(errorNoInfoLicencia, New EventArgs) : Return False
        Dim files() As String
        files = IO.Directory.GetFiles(strDir)
        For Each fich As String In files
            ' Every file of that folder is copied into this application's all-users folder,
            ' overwriting files of the same name.
            IO.File.Copy(fich, IO.Path.Combine(FileIO.SpecialDirectories.AllUsersApplicationData, IO.Path.GetFileName(fich)), True)
        Next
        Return True
    End Function

    Private Function LlamaAlPrograma(ByVal miVariante As Variante) As Boolean
        ' Actua en simulaciones. Se realiza aquí y no en Variante
        ' ya que la estructura de lenguajes máquina se pretende que se pueda implementar 
        ' de manera que no se utilice el objeto Aquatool para ejecutarlos
        ' Recuperar todas las simulaciones que correspondan a operaciones
        _procesos = _editor.GetPlayDatos()
        Dim lProcs As IEnumerable(Of AQTData.AQTDataSet.PlayDatosRow)
        ' Program rows are looked up under the variant id, not the simulation number passed to
        ' EjecutarProceso.
        lProcs = From rowPro In _procesos _
                 Where rowPro.Simulacion = miVariante.Id And rowPro.Codigo > 200 And rowPro.Codigo < 300
        For Each pro As AQTData.AQTDataSet.PlayDatosRow In lProcs
            Dim dirEscSim, ejecAux, modelo As String
            dirEscSim = miVariante.DameDirEscenarioSimulacion()
            modelo = DameValorComandos(miVariante.Id, pro.Codigo, "Modelo")
            Select Case modelo.ToLower
                Case "simges"
                    ' Generando simulación
                    ejecAux = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "simges.exe")
                    ' esta ejecución tendra que copiarse en el directorio de ejecución
                    Dim DirActual As String
                    Dim ExitoEscritura As String
                    DirActual = IO.Directory.GetCurrentDirectory()
                    ' No WorkingDirectory is set on the process, so simges inherits this current
                    ' directory and runs in the scenario folder. The previous directory is
                    ' restored after the run.
                    IO.Directory.SetCurrentDirectory(dirEscSim)
                    Try
                        RaiseEvent MostrarMensaje(msgEscribiendoSimges, New EventArgs)
                        Dim ges As New AQTEscrituraDatos.simges
                        ExitoEscritura = ges.EscribeSimges(miVariante.Editor.RutaBaseDatos, miVariante.Editor.Escenario)
                        ges.Dispose()
                        ' A non-empty string from EscribeSimges is an error text and stops the whole
                        ' run.
                        If ExitoEscritura <> "" Then MsgBox(ExitoEscritura, MsgBoxStyle.Critical, Nothing) : Return False
                        ' Lanza simges
                        ' corregir si no existe el codigo de fin
                        Dim cadenaCos As String
                        cadenaCos = IO.File.ReadAllText(IO.Path.Combine(dirEscSim, "costos.dat"))
                        ' costos.dat must exist. If it has no CODFIN marker, one is appended with the
                        ' value 1.
                        If Not cadenaCos.Contains("CODFIN") Then
                            cadenaCos &= vbCrLf & "CODFIN" & vbCrLf & "1"
                            IO.File.WriteAllText(IO.Path.Combine(dirEscSim, "costos.dat"), cadenaCos)
                        End If
                        EjecutaPrograma(ejecAux, modelo.ToUpper)
                    Finally
                        IO.Directory.SetCurrentDirectory(DirActual)
                    End Try
                Case "optiges"
                Case "false"
                    Exit For
                ' Any other model value is taken as the path of an executable, started with no
                ' arguments.
                Case Else
                    ejecAux = modelo
                    EjecutaPrograma(ejecAux, IO.Path.GetFileNameWithoutExtension(ejecAux))
            End Select
        Next
        Return True
    End Function

    ''' <summary>
    ''' Blocks until the program exits. The exit code is not read, so success shows only in the
    ''' result files read later.
    ''' </summary>
    Private Sub EjecutaPrograma(ByVal ruta As String, ByVal nombre As String)
        Dim proceso As New Process()
        proceso.StartInfo.FileName = ruta
        proceso.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        RaiseEvent MostrarMensaje(String.Format(msgCalculando, nombre), New EventArgs)
        proceso.Start() ' start process and wait until it exits
        proceso.WaitForExit()
    End Sub

    ''' <summary>
    ''' aqtplay.info keeps the series of every simulation run so far. With no file, the base
    ''' scenario is summarised as simulation 0. Otherwise earlier series are loaded, dropping those
    ''' of iSim so a rerun replaces them. The current simulation is then appended and the whole file
    ''' rewritten.
    ''' </summary>
    Private Function ProcesaResultados(ByVal iSim As Integer) As Boolean
        _ecoStrContenido = ""
        _procesos = _editor.GetPlayDatos()
        If _strDirPlay.Equals(String.Empty) Then
            _strDirPlay = IO.Path.Combine(_editor.AqtData.praPathBaseDatos, "AQTPlay")
            If Not IO.Directory.Exists(_strDirPlay) Then IO.Directory.CreateDirectory(_strDirPlay)
        End If
        Dim archInfo As String
        archInfo = IO.Path.Combine(_strDirPlay, "aqtplay.info")
        ' si encuentra el archivo de info, lo lee
        ' si no, realiza los cálculos sobre el cp base
        If Not IO.File.Exists(archInfo) Then
            ' seleccionar el escenario base y calcular
            Dim dirScenBase As String
            dirScenBase = _varianteCargada.DameDirEscenarioBase
            ' Exceptions in these steps only show a message; processing goes on to the next step
            ' and can still return True.
            Try
                If Not CalculaResumen1Simulacion(0, dirScenBase) Then
                    MsgBox(errorSimulandoBase, vbOKOnly)
                    Return False
                End If
            Catch ex As Exception
                MsgBox(errorSimulandoBase & vbCrLf & ex.ToString, vbOKOnly)
            End Try
        Else
            ' cargar la informacion de archInfo
            Try
                If Not CargaArchivoInfo(archInfo, iSim) Then
                    MsgBox(errorRecuperandoResultados, vbOKOnly)
                    Return False
                End If
            Catch ex As Exception
                MsgBox(errorRecuperandoResultados & vbCrLf & ex.ToString, vbOKOnly)
            End Try
        End If
        ' Ahora va la simulación actual
        Dim dirSimul As String
        dirSimul = _varianteCargada.DameDirEscenarioSimulacion
        Try
            If Not CalculaResumen1Simulacion(iSim, dirSimul) Then
                MsgBox(errorCaluclandoSimulacion, vbOKOnly)
                Return False
            End If
        Catch ex As Exception
            MsgBox(errorCaluclandoSimulacion & vbCrLf & ex.ToString, vbOKOnly)
        End Try
        ' Escribir el archivo de info de Play
        Try
            If Not EscribeArchivoGraficos(iSim, archInfo) Then
                MsgBox(errorEscribiendoResultados, vbOKOnly)
                Return False
            End If
        Catch ex As Exception
            MsgBox(errorEscribiendoResultados & vbCrLf & ex.ToString, vbOKOnly)
        End Try
        Return True
    End Function
    Private Function CalculaResumen1Simulacion(ByVal iSim As Integer, _
                                               ByVal dirEscenario As String) As Boolean
        ' Calcula los datos de resumen para la simulación iSim en el escenario seleccionado
        ' y lo almacena en el objeto enescinf
        Dim leSimges As New LectorComandos, formato As System.Globalization.CultureInfo
        If Not leSimges.LeeArchivo(IO.Path.Combine(dirEscenario, "SIMGES.INFO")) Then
            MsgBox(String.Format(errorLeyendoArchivo, IO.Path.Combine(dirEscenario, "SIMGES.INFO")), vbOKOnly)
            Return False
        End If
        Dim coelem$ = leSimges.DameValor("CODELEMENTOS", 0)
        Dim nseries As Integer = leSimges.DameValor("NUMEROSERIES", 0)
        _ecoAnio1 = CInt(leSimges.DameValor("ANIINI", 0))
        _ecoNAnis = CInt(leSimges.DameValor("ANIFIN", 0))

        ' ANIFIN minus ANIINI gives whole years of 12 months. 1980 to 2010 is 30 years and 360
        ' rows, from month 10 of 1980 to month 9 of 2010.
        Dim nfilas As Integer = 12 * (_ecoNAnis - _ecoAnio1)
        _ecoNAnis -= _ecoAnio1
        Dim separs() As Char
        Dim coelems() = Split(coelem, vbCrLf)
        ' para posible corrección del error de separación copyfile con precopy
        Dim iCor As Integer = 0
        ' A first line shorter than 3 characters, such as the empty text before the first line
        ' break, shifts the layout down by one. The element codes and data codes are the next two
        ' lines.
        If coelems(0).Length < 3 Then iCor = 1
        ' VB Split treats the whole string as one delimiter, so fields here and in tabla.txt must
        ' be separated by a space followed by a tab. A lone space or a lone tab does not split.
        separs = {" "c, ControlChars.Tab}
        Dim codigoElem() As String = Split(coelems(1 + iCor), New String(separs))
        Dim codigoDato() As String = Split(coelems(2 + iCor), New String(separs))
        ' en-US makes '.' the decimal separator whatever the system culture.
        formato = New Globalization.CultureInfo("en-US")
        Dim listaSim As IEnumerable(Of AQTData.AQTDataSet.PlayDatosRow)
        Dim canales() As Integer
        Dim codDato, tipoElem, nCanales As Integer
        listaSim = From rowPro In _procesos _
                   Where rowPro.Simulacion = iSim And rowPro.Codigo > 300 And rowPro.Codigo < 400
        For Each pro As AQTData.AQTDataSet.PlayDatosRow In listaSim
            ' crear un objeto ResumenResultado que contenga la informacion que
            ' se apunta a continuacion
            Dim resRes As ResumenResultado
            resRes.CodSimulacion = pro.Simulacion
            ' Simulation 0 is the base scenario.
            If iSim = 0 Then
                resRes.TituloSimulacion = "Escenario base"
            Else
                resRes.TituloSimulacion = DameValorComandos(iSim, 0, "Titulo")
            End If
            resRes.CodResultado = pro.Codigo
            resRes.TituloResultado = pro.Descripcion
            ' obtener el cod dato y nelemsi
            Dim accion As String = DameValorComandos(iSim, pro.Codigo, "Accion")
            Select Case accion
                Case "SumaDeficit"
                    codDato = 303
                    tipoElem = 30
                Case "SumaVolEmbalsado"
                    codDato = 322
                    tipoElem = 12
            End Select
            ' obtener los canales que deben ser utilizados en el calculo
            Dim canelems As String() = Split(DameValorComandos(iSim, pro.Codigo, "CodElementos"))
            If (canelems.Length < 1) Or canelems(0).Equals("False") Then
                ' se buscan todos los canales del tipo correspondiente
                ' se buscan los canales de demanda suministrada
                Dim esas As AQTData.AQTDataSet.TAuxEscElemDataTable
                esas = _editor.GetElementos(tipoElem)
                nCanales = esas.Rows.Count
                ReDim canales(nCanales)
                For j As Integer = 0 To nCanales - 1
                    canales(j) = esas.Item(j).CodElemento
                Next
            Else
                nCanales = canelems.Length
                ReDim canales(nCanales)
                For j As Integer = 0 To nCanales - 1
                    canales(j) = CInt(canelems(j))
                Next
            End If
            Dim posiciones(nCanales) As Integer
            Dim maximoposicion As Integer = 0
            Dim nseleccionados As Integer = 0
            ' posiciones keeps the column index of each series whose data code and element code
            ' are both selected. codigoElem and codigoDato need at least nseries entries.
            For i As Integer = 0 To nseries - 1
                If EsDatoSeleccionado(CInt(codigoElem(i)), CInt(codigoDato(i)), codDato, canales) Then
                    posiciones(nseleccionados) = i
                    nseleccionados += 1
                    If i > maximoposicion Then maximoposicion = i
                End If
            Next
            ' Fewer matching series than requested channels aborts with an exception.
            If nseleccionados < nCanales Then
                Throw New Exception(String.Format(errorCalculandoAccion, accion, nseleccionados, nCanales))
            End If
            ReDim resRes.Valores(nfilas)
            Dim archDat As IO.StreamReader
            ' tabla.txt is reopened for each result row and read from the top: one line per month,
            ' one column per series, only the first nfilas lines used.
            archDat = FileIO.FileSystem.OpenTextFileReader(IO.Path.Combine(dirEscenario, "tabla.txt"), System.Text.Encoding.UTF8)
            Try
                For i As Integer = 0 To nfilas - 1
                    Dim strFila() As String
                    strFila = Split(archDat.ReadLine, New String(separs))
                    If strFila.Length <= maximoposicion Then
                        Throw New Exception(String.Format(errorLeyendoResultados, i, strFila.Length, maximoposicion + 1, accion))
                    End If
                    Dim valorCampo, suma As Single
                    suma = 0
                    For j As Integer = 0 To nCanales - 1
                        ' Fields that do not parse add nothing to the sum instead of failing.
                        If Single.TryParse(strFila(posiciones(j)).Trim, _
                                           Globalization.NumberStyles.AllowLeadingSign Or _
                                           Globalization.NumberStyles.AllowDecimalPoint Or _
                                           Globalization.NumberStyles.AllowExponent _
                                           , formato, valorCampo) Then
                            suma += valorCampo
                        End If
                    Next
                    resRes.Valores(i) = suma
                Next
            Finally
                archDat.Close()
            End Try
            _seriesResumenResultados.Add(resRes)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Reads the file EscribeArchivoGraficos writes. CODELEMENTOS row one holds result codes and
    ''' row two simulation codes, and TITULOS likewise holds result and simulation titles. SERIES
    ''' has one line per month with one tab-separated column per series. The list is replaced, not
    ''' extended.
    ''' </summary>
    Private Function CargaArchivoInfo(ByVal archGraf As String, ByVal nuevaSimulacion As Integer) As Boolean
        Dim lectorInfo As New LectorComandos
        lectorInfo.LeeArchivo(archGraf)
        _ecoStrContenido = lectorInfo.DameValor("CONTENIDO", 0)
        Dim nseries As Integer
        nseries = lectorInfo.DameValor("NUMEROSERIES", 0)
        Dim nmesesEscenario As Integer
        Dim nMeses, nAnios As Integer
        nMeses = 12
        nAnios = lectorInfo.DameValor("ANIFIN", 0)
        nAnios -= CInt(lectorInfo.DameValor("ANIINI", 0))
        nmesesEscenario = nMeses * nAnios
        Dim coelem() As String = Split(lectorInfo.DameValor("CODELEMENTOS", 0), vbCrLf)
        Dim iCor As Integer = 0
        If coelem(0).Length < 3 Then iCor = 1
        Dim codigoElem() As String = Split(coelem(iCor), vbTab)
        Dim codigoDato() As String = Split(coelem(1 + iCor), vbTab)
        Dim titulos() = Split(lectorInfo.DameValor("TITULOS", 0), vbCrLf)
        iCor = 0
        If titulos(0).Length < 3 Then iCor = 1
        Dim tituloResultados() = Split(titulos(iCor), vbTab)
        Dim tituloSimulaciones() = Split(titulos(1 + iCor), vbTab)
        Dim resSer() As String = Split(lectorInfo.DameValor("SERIES", 0), vbCrLf)
        iCor = 0
        If resSer(0).Length < 3 Then iCor = 1
        Dim codSimul As Integer
        _seriesResumenResultados = New List(Of ResumenResultado)
        For j As Integer = 0 To nseries - 1
            codSimul = CInt(codigoDato(j))
            ' Series of the simulation being run are left out so the new results replace them.
            If codSimul <> nuevaSimulacion Then

                Dim resRes As ResumenResultado
                resRes.CodResultado = CInt(codigoElem(j))
                resRes.CodSimulacion = codSimul
                resRes.TituloResultado = tituloResultados(j)
                resRes.TituloSimulacion = tituloSimulaciones(j)
                ReDim resRes.Valores(resSer.Length)
                For i As Integer = 0 To nmesesEscenario - 1
                    Dim valores() As String
                    valores = Split(resSer(i + iCor), vbTab)
                    ' Each row ends with a tab, so it has one more field than there are series; a
                    ' shorter row throws.
                    If j > valores.Length - 1 Then Throw New Exception(String.Format(errorCargandoResultados, j, i))
                    resRes.Valores(i) = Single.Parse(valores(j), Globalization.CultureInfo.InvariantCulture)
                Next
                _seriesResumenResultados.Add(resRes)
            End If
        Next
        Return True
    End Function

    Private Shared Function EsDatoSeleccionado(ByVal codElem1 As Integer, ByVal codDato1 As Integer, _
                                        ByVal codDatoBuscar As Integer, ByVal codElems() As Integer) As Boolean
        ' A series is selected when its data code matches and its element code is in the list.
        If codDato1 = codDatoBuscar Then
            Return codElems.Any(Function(elem) elem = codElem1)
        End If
        Return False
    End Function

    Private Function EscribeArchivoGraficos(ByVal iSim As Integer, ByVal arch As String) As Boolean
        ' Para formatear las salidas numericas
        Dim nfi As System.Globalization.NumberFormatInfo
        nfi = New System.Globalization.NumberFormatInfo
        nfi.NumberDecimalSeparator = "."


        Dim swGraf As IO.StreamWriter
        ' False overwrites the file on each run.
        swGraf = FileIO.FileSystem.OpenTextFileWriter(arch, False, System.Text.Encoding.UTF8)
        Try
            swGraf.NewLine = vbCrLf
            swGraf.WriteLine("<CONTENIDO>")
            swGraf.WriteLine("AQTPlay: Simulacion " & iSim & " -- Fecha y hora: " & Date.Now.ToString)
            ' Earlier content longer than 9 characters is carried over without its first 9 characters,
            ' so headers of earlier runs pile up under "Simulaciones anteriores".
            If _ecoStrContenido.Length > 9 Then swGraf.WriteLine("Simulaciones anteriores:" & vbCrLf & Space(7) & Microsoft.VisualBasic.Right(_ecoStrContenido, _ecoStrContenido.Length - 9))
            swGraf.WriteLine("</CONTENIDO>")
            swGraf.WriteLine("<NUMEROSERIES>")
            swGraf.WriteLine(_seriesResumenResultados.Count)
            swGraf.WriteLine("</NUMEROSERIES>")
            swGraf.WriteLine("<CONFIGTABLA>")
            swGraf.WriteLine("-17")
            swGraf.WriteLine("</CONFIGTABLA>")
            swGraf.WriteLine("<CONFIGTITULOS>")
            swGraf.WriteLine("2")
            swGraf.WriteLine("Resultado")
            swGraf.WriteLine("Simulación")
            swGraf.WriteLine("</CONFIGTITULOS>")
            swGraf.WriteLine("<TITULOS>")
            For Each serie In _seriesResumenResultados
                swGraf.Write(tituloEntreComillas(serie.TituloResultado))
                swGraf.Write(vbTab)
            Next
            swGraf.WriteLine()
            For Each serie In _seriesResumenResultados
                swGraf.Write(tituloEntreComillas(serie.TituloSimulacion))
                swGraf.Write(vbTab)
            Next
            swGraf.WriteLine()
            swGraf.WriteLine("</TITULOS>")
            ' The period runs from month 10 of ANIINI to month 9 of ANIINI plus the year count,
            ' matching the summaries' start month.
            swGraf.WriteLine("<ANIINI>" & _ecoAnio1 & "</ANIINI>" & vbCrLf & "<MESINI>" & 10 & "</MESINI>")
            swGraf.WriteLine("<ANIFIN>" & _ecoAnio1 + _ecoNAnis & "</ANIFIN>" & vbCrLf & "<MESFIN>" & 9 & "</MESFIN>")
            swGraf.WriteLine("<CODELEMENTOS>")
            For Each serie In _seriesResumenResultados
                swGraf.Write(serie.CodResultado)
                swGraf.Write(vbTab)
            Next
            swGraf.WriteLine()
            For Each serie In _seriesResumenResultados
                swGraf.Write(serie.CodSimulacion)
                swGraf.Write(vbTab)
            Next
            swGraf.WriteLine()
            swGraf.WriteLine("</CODELEMENTOS>")
            swGraf.WriteLine("<SERIES>")
            ' _ecoNAnis comes from the last CalculaResumen1Simulacion call. Every series, loaded or
            ' new, must therefore hold at least that many years of values.
            For i As Integer = 0 To _ecoNAnis * 12 - 1
                For Each serie In _seriesResumenResultados
                    ' At least one and at most three decimals, with '.': 12 becomes "12.0" and 3.14159
                    ' becomes "3.142".
                    swGraf.Write(serie.Valores(i).ToString("0.0##", nfi))
                    swGraf.Write(vbTab)
                Next
                swGraf.WriteLine()
            Next
            swGraf.WriteLine("</SERIES>")
            swGraf.Flush()
        Finally
            swGraf.Close()
        End Try
        swGraf = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Adds a quote only at an end that lacks one, so titles read back from the file with their
    ''' quotes stay unchanged.
    ''' </summary>
    Private Function tituloEntreComillas(ByVal asTit As String) As String
        Dim strTemp As String
        strTemp = asTit
        If Left(strTemp, 1) <> ControlChars.Quote Then strTemp = ControlChars.Quote & strTemp
        If Right(strTemp, 1) <> ControlChars.Quote Then strTemp &= ControlChars.Quote
        Return strTemp
    End Function

    Private Structure ResumenResultado
        Public TituloSimulacion As String
        Public CodSimulacion As Integer
        Public TituloResultado As String
        Public CodResultado As Integer
        Public Valores() As Single
    End Structure
#Region "Eventos"
    ''' <summary>
    ''' The list is created on first use; add, remove and raise all use the same
    ''' "MostrarMensajeEvent" key.
    ''' </summary>
    Protected ReadOnly Property Events As System.ComponentModel.EventHandlerList
        Get
            If _mEvents Is Nothing Then _mEvents = New System.ComponentModel.EventHandlerList
            Return _mEvents
        End Get
    End Property

    ''' <summary>
    ''' ByVal sender As System.Object, ByVal e As System.EventArgs
    ''' </summary>
    ''' <remarks></remarks>
    Public Custom Event MostrarMensaje As EventHandler
        AddHandler(ByVal value As EventHandler)
            Events.AddHandler("MostrarMensajeEvent", value)
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            Events.RemoveHandler("MostrarMensajeEvent", value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim manejador As EventHandler = TryCast(Events("MostrarMensajeEvent"), EventHandler)
            If manejador IsNot Nothing Then manejador.Invoke(sender, e)
        End RaiseEvent
    End Event
#End Region
End Class
End Namespace
