''' <summary>
''' Calculating a simulation behind CopiaLicencia, viewing its results and redrawing the scheme.
''' </summary>
Public Class CalculoTests
    ''' <summary>
    ''' Sets the coefficients of the selected simulation and saves, as Calcular does.
    ''' </summary>
    Private Shared Sub Define(vm As MainWindowViewModel, ParamArray coeficientes() As Double)
        ' Coefficients are positional: the one at index i goes to vm.Modificaciones(i), so
        ' Define(vm, 1.2, 3, 1.5) sets the first three modifications in the list's order.
        For i As Integer = 0 To coeficientes.Length - 1
            vm.SelectedModificacion = vm.Modificaciones(i)
            vm.SelectedModificacion.Valor = coeficientes(i)
            ' The argument is wrapped in an array because VB passes a bare Nothing to a ParamArray
            ' as the array itself, and Invoke would then get no argument instead of one null one.
            ' The same holds at every other call that passes New Object() {Nothing}.
            Llama(vm, "AgregarModificacion", New Object() {Nothing})
        Next
        Assert.True(Llama(vm, "GuardaBdaDatosPlayer"))
    End Sub

    ''' <summary>
    ''' The steps of EjecutarProceso that follow CopiaLicencia, in its order.
    ''' </summary>
    Private Shared Sub Pasos(procesador As Procesador, iSim As Integer)
        ' Each step must return True, so a failing step stops the test at that step and no later
        ' step runs on half-written data.
        Dim variante = Campo(procesador, "_varianteCargada")
        Assert.True(Llama(variante, "EdicionDatos", iSim))
        Assert.True(Llama(procesador, "LlamaAlPrograma", variante))
        Assert.True(Llama(procesador, "ProcesaResultados", iSim))
    End Sub

    Private Shared Function Info(bda As String) As LectorComandos
        Dim lector As New LectorComandos()
        ' The AQTPlay folder beside the .bda is where this test expects ProcesaResultados to leave
        ' aqtplay.info.
        Assert.True(lector.LeeArchivo(Path.Combine(Path.GetDirectoryName(bda), "AQTPlay", "aqtplay.info")))
        Return lector
    End Function

    <Fact>
    Public Sub CalcularAplicaLosCoeficientesYResumeLosResultados()
        Dim bda = NuevaCopia()
        Dim vm = Abrir(bda)
        Define(vm, 1.2, 3, 1.5)
        Dim procesador As New Procesador(Campo(vm, "_mcAqtData"), vm.SelectedSimulacion.Id)
        Pasos(procesador, 1)

        ' Scenario 1 is the base and scenario 2 the working copy, as ProyectoTests checks. The
        ' asserts below compare edited working values with untouched base ones.
        Dim base = Datos(bda, 1)
        Dim trabajo = Datos(bda, 2)
        For Each elemento In {11, 12}
            Dim serie = base.DameAportacionHisto(elemento, 202)
            Dim media As Single = serie.Average(Function(o) o.Valor)
            Dim editada = trabajo.DameAportacionHisto(elemento, 202)
            Assert.Equal(serie.Count, editada.Count)
            For i As Integer = 0 To serie.Count - 1
                ' Expected value is the base mean plus the deviation of the value scaled by 1.2,
                ' amplified by 3 and floored at zero, to 3 decimals. For example, mean 10 and
                ' value 5 give 10 + (6 − 10) × 3 = −2, which becomes 0.
                Assert.Equal(Math.Max(0, media + (serie(i).Valor * 1.2 - media) * 3), editada(i).Valor, 3)
            Next
            ' The amplification must drive at least one month below zero, so the floor at zero is
            ' really exercised.
            Assert.Contains(editada, Function(o) o.Valor = 0)
        Next
        ' The third coefficient, 1.5, scales demand 21's monthly totals, intake 32's monthly peaks
        ' and intake 31's annual allocation alike.
        Assert.Equal(base.DameDemandaTotalMensual(21).Select(Function(o) o.Valor * 1.5F), trabajo.DameDemandaTotalMensual(21).Select(Function(o) o.Valor))
        Assert.Equal(base.DamePuntaMensualToma(32).Select(Function(o) o.Valor * 1.5F), trabajo.DamePuntaMensualToma(32).Select(Function(o) o.Valor))
        Assert.Equal(base.DameTomaRow(31).gtDotAnual * 1.5F, trabajo.DameTomaRow(31).gtDotAnual)

        Assert.True(File.Exists(Path.Combine(vm.SelectedVariante.RutaEscTrabajo, "tabla.txt")))
        Dim lector = Info(bda)
        Assert.Equal(4, CInt(lector.DameValor("NUMEROSERIES", 0)))
        ' DameValor keeps the leading line break (see ReglasTests), so index 2 is the second line
        ' of the content. The trailing empty item means that line ends with a tab.
        Assert.Equal({"0", "0", "1", "1", ""}, Split(lector.DameValor("CODELEMENTOS", 0), vbCrLf)(2).Split(CChar(vbTab)))

        ' Only the first two tab-separated columns of each SERIES line are kept, so the comparison
        ' ignores result values that the new coefficient changes.
        Dim seriesBase = Function(l As LectorComandos) Split(l.DameValor("SERIES", 0), vbCrLf).Select(Function(f) String.Join(vbTab, f.Split(CChar(vbTab)).Take(2))).ToList()
        Dim antes = seriesBase(lector)
        vm.SelectedSimulacion.ModificacionesList(2).Valor = 0.5
        Assert.True(Llama(vm, "GuardaBdaDatosPlayer"))
        Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
        ' Spanish culture writes decimals with a comma. Rerunning under it checks that writing and
        ' reading numbers does not depend on the thread culture. The Finally restores the culture
        ' even when a step fails.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        Try
            Pasos(procesador, 1)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
        lector = Info(bda)
        Assert.Equal(4, CInt(lector.DameValor("NUMEROSERIES", 0)))
        Assert.Contains("Simulaciones anteriores", lector.DameValor("CONTENIDO", 0))
        ' The first columns must match the first run, so the rerun keeps the same series layout.
        Assert.Equal(antes, seriesBase(lector))
        Assert.Equal(base.DameTomaRow(31).gtDotAnual * 0.5F, trabajo.DameTomaRow(31).gtDotAnual)

        ' A program row without a model ends the list of programs.
        Sql(bda, "UPDATE PlayDatos SET Comandos = '' WHERE Simulacion = 1 AND Codigo = 201")
        ' LlamaAlPrograma must still succeed with the blanked program row.
        Assert.True(Llama(procesador, "LlamaAlPrograma", Campo(procesador, "_varianteCargada")))
    End Sub

    <Fact>
    Public Sub CalcularUnaSimulacionDeOtraVariante()
        Dim bda = NuevaCopia()
        Dim vm = Abrir(bda)
        Dim otra As New Variante(2, 2, 1, "Otra")
        vm.Variantes.Add(otra)
        vm.SelectedVariante = otra
        vm.SelectedSimulacion = Nothing
        Define(vm, 1.5)
        Dim procesador As New Procesador(Campo(vm, "_mcAqtData"), 1)
        ' The processor starts on variant 1 and is switched to variant 2. The assert then shows
        ' that the coefficient was written into scenario 2, based on scenario 1's data.
        procesador.CambioDeVariante(2)
        Assert.True(Llama(Campo(procesador, "_varianteCargada"), "EdicionDatos", 2))
        Assert.Equal(Datos(bda, 1).DameAportacionHisto(11, 202)(0).Valor * 1.5F, Datos(bda, 2).DameAportacionHisto(11, 202)(0).Valor)
    End Sub

    <Fact>
    Public Sub CalcularLeeLasAportacionesDeUnArchivo()
        Dim bda = NuevaCopia()
        Dim vm = Abrir(bda)
        Dim archivo As String = Path.Combine(Path.GetDirectoryName(bda), "aportaciones.txt")
        Dim lineas As New List(Of String) From {"Aportaciones", "", "", "2", "Año Mes A1 A2"}
        For i As Integer = 0 To 35
            ' Row i is month ((i+9) mod 12)+1 of year 1990+(i+9)\12, with values i+1 and 2(i+1). i
            ' = 0 gives 1990 10 1 2 and i = 35 gives 1993 9 36 72, so the file spans October 1990
            ' to September 1993.
            lineas.Add($"{1990 + (i + 9) \ 12} {(i + 9) Mod 12 + 1} {i + 1} {2 * (i + 1)}")
        Next
        File.WriteAllLines(archivo, lineas)
        ' Setting DatosAportacionesSimGes to 3 with ArchAport is what makes EdicionDatos read the
        ' file instead of the stored series.
        Sql(bda, "UPDATE Escenario SET DatosAportacionesSimGes = 3, ArchAport = @p0 WHERE CodEscenario = 1", archivo)
        Define(vm, 1.5)
        Dim procesador As New Procesador(Campo(vm, "_mcAqtData"), vm.SelectedSimulacion.Id)
        Assert.True(Llama(Campo(procesador, "_varianteCargada"), "EdicionDatos", 1))

        Dim trabajo = Datos(bda, 2)
        Dim serie = trabajo.DameAportacionHisto(12, 202)
        Assert.Equal(36, serie.Count)
        Assert.Equal({1990, 10, 3.0F}, {serie(0).Annio, serie(0).Mes, serie(0).Valor})
        ' Element 12 takes the second column, scaled by 1.5: 2 × 1.5 = 3 in the first month and 72
        ' × 1.5 = 108 in the last.
        Assert.Equal({1993, 9, 108.0F}, {serie(35).Annio, serie(35).Mes, serie(35).Valor})
        ' After editing, the working scenario reports source 2 rather than 3, and so does inflow
        ' 11.
        Assert.Equal(2, trabajo.DameEscenarioActual().DatosAportacionesSimGes)
        Assert.Equal(2, trabajo.DameAportacionRow(11).FuenteDatos)
    End Sub

    <Fact>
    Public Sub VerResultados()
        Dim bda = NuevaCopia()
        Dim vm = Abrir(bda)
        Llama(vm, "Resultados", New Object() {Nothing})
        Assert.Equal("No se han generado resultados todavía.", vm.ProgressInfo)
        Define(vm, 1.1)
        Pasos(New Procesador(Campo(vm, "_mcAqtData"), vm.SelectedSimulacion.Id), 1)
        vm.ProgressInfo = Nothing
        Llama(vm, "Resultados", New Object() {Nothing})
        ' Once results exist, Resultados must leave ProgressInfo untouched, so the "no results"
        ' message does not come back.
        Assert.Null(vm.ProgressInfo)
    End Sub

    <Fact>
    Public Sub RefrescarElEsquema()
        Dim bda = NuevaCopia()
        Dim conEspacios As String = Path.Combine(Path.GetDirectoryName(bda), "mi  proyecto.bda")
        File.Move(bda, conEspacios)
        Dim vm = Abrir(conEspacios)
        Dim ruta As String = vm.SelectedVariante.RutaEscTrabajo
        File.Delete(Path.Combine(ruta, "AQT_Esquema.svg"))
        File.Delete(Path.Combine(ruta, "index.html"))
        Llama(vm, "RefrescarTopo", New Object() {Nothing})
        Assert.Contains("AQT_Esquema.svg", File.ReadAllText(Path.Combine(ruta, "index.html")))
        Assert.Contains("mi  proyecto.bda", File.ReadAllText(Path.Combine(ruta, "AQT_Esquema.svg")))
    End Sub

    <Fact>
    Public Sub EjecutarProcesoSinAquatoolSeRechaza()
        Dim vm = Abrir(NuevaCopia())
        Define(vm, 1.1)
        vm.Trabajando = True
        Llama(vm, "Calcular", Nothing, False)
        ' With Trabajando already True, Calcular must not create a processor.
        Assert.Null(Campo(vm, "_procesador"))
        Dim procesador As New Procesador(Campo(vm, "_mcAqtData"), vm.SelectedSimulacion.Id)
        Dim mensajes As New List(Of String)
        ' The message text arrives as the sender, hence o.ToString().
        AddHandler procesador.MostrarMensaje, Sub(o, e) mensajes.Add(o.ToString())
        Assert.False(procesador.EjecutarProceso(1))
        Assert.Equal(AqtPlayer.My.Resources.errorNoAquatool, mensajes.Last())
    End Sub

    <Fact>
    Public Sub UnaAccionDeResumenDesconocidaNoSumaNada()
        Dim bda = NuevaCopia()
        Dim vm = Abrir(bda)
        Sql(bda, "UPDATE PlayDatos SET Comandos = '<Accion>SumaOtra</Accion>' WHERE Simulacion = 0 AND Codigo = 301")
        Dim editor As EditorAqtData = Campo(vm, "_mcAqtData")
        Dim procesador As New Procesador(editor, 0)
        ' _procesos is filled by hand because CalculaResumen1Simulacion is called here without the
        ' rest of EjecutarProceso.
        Campo(procesador, "_procesos", editor.GetPlayDatos())
        Assert.True(Llama(procesador, "CalculaResumen1Simulacion", 0, Path.Combine(Path.GetDirectoryName(bda), "Base")))
        ' Each summary series is read through its public Valores field as a Single array.
        Dim series = CType(Campo(procesador, "_seriesResumenResultados"), IEnumerable).Cast(Of Object)().Select(Function(s) CType(s.GetType().GetField("Valores").GetValue(s), Single())).ToList()
        Assert.Equal(2, series.Count)
        ' The series with the unknown action SumaOtra stays at zero, while the other series is
        ' still summed, as its first value of 60 shows.
        Assert.All(series(0), Sub(v) Assert.Equal(0F, v))
        Assert.Equal(60.0F, series(1)(0))
    End Sub
End Class
