''' <summary>
''' Opening a project, the command-line mode, editing simulations and saving them.
''' </summary>
Public Class ProyectoTests
    <Fact>
    Public Sub AbrirCreaElEscenarioDeTrabajoYDibujaElEsquema()
        Dim bda = NuevaCopia()
        Dim vm = Abrir(bda)
        ' The sample project holds 7 PlayDatos rows in the base scenario.
        Assert.Equal(7, Datos(bda, 1).taPlayDatos.GetData().Rows.Count)
        Dim variante = Assert.Single(vm.Variantes)
        Assert.Equal(1, variante.EscenarioBase)
        Assert.Equal(2, variante.EscenarioTrabajo)
        Assert.Equal(7, Datos(bda, 2).DameListaElementos().Rows.Count)
        Assert.Equal({101, 102, 103}, vm.Modificaciones.Select(Function(m) m.Codigo))
        ' The one simulation of a freshly opened project starts with no modifications.
        Assert.Empty(Assert.Single(variante.SimulacionList).ModificacionesList)
        Assert.True(File.Exists(Path.Combine(variante.RutaEscTrabajo, "AQT_Esquema.svg")))
        ' SvgFile points to the index.html page, not to the SVG itself.
        Assert.Equal(Path.Combine(variante.RutaEscTrabajo, "index.html"), vm.SvgFile)

        Dim sinArchivo = NuevoVM()
        Assert.False(Llama(sinArchivo, "IniciaProyecto", Comandos(bda & ".no", "False"), False))
        Assert.Equal(AqtPlayer.My.Resources.msgNoRuta, sinArchivo.ProgressInfo)
        ' ChangeExtension turns sample.bda into sample.txt.bda: a .bda name whose content is plain
        ' text.
        Dim texto As String = Path.ChangeExtension(bda, ".txt.bda")
        File.WriteAllText(texto, "no es una base de datos")
        Dim otro = NuevoVM()
        Assert.False(Llama(otro, "IniciaProyecto", Comandos(texto, "False"), False))
        ' A file that opens but is not a database must leave no variants loaded.
        Assert.Empty(otro.Variantes)
    End Sub

    <Fact>
    Public Sub LineaDeComandosGuardaLosCoeficientes()
        Dim bda = NuevaCopia()
        Dim hijo As New Process()
        ' The child runs this test assembly, whose entry point Arranque.Main builds the view model
        ' from the command line. The whole Comandos string is quoted, so it arrives as one
        ' argument.
        hijo.StartInfo = New ProcessStartInfo("mono", $"""{GetType(Proyecto).Assembly.Location}"" ""{Comandos(bda, "0.8 1.2 1.5 2")}""") With {.UseShellExecute = False}
        hijo.Start()
        Assert.True(hijo.WaitForExit(120000))
        Dim filas = Datos(bda, 1).taPlayDatos.GetData().Where(Function(o) o.Simulacion = 1 And o.Codigo > 100 And o.Codigo < 200)
        ' Only three modification rows exist, so only the first three numbers of DataEdition
        ' become coefficients.
        Assert.Equal({0.8F, 1.2F, 1.5F}, filas.OrderBy(Function(o) o.Codigo).Select(Function(o) o.Coeficiente))
        Assert.True(Directory.Exists(Path.Combine(Path.GetDirectoryName(bda), Datos(bda, 2).DameEscenarioActual().PathEscenario)))
    End Sub

    <Fact>
    Public Sub EditarSimulaciones()
        Dim vm = Abrir(NuevaCopia())
        Dim primera = vm.SelectedSimulacion
        vm.SelectedModificacion = vm.Modificaciones(0)
        vm.SelectedModificacion.Valor = 0.9
        Llama(vm, "AgregarModificacion", New Object() {Nothing})

        Llama(vm, "AddSimulacion", New Object() {Nothing})
        Dim nueva = vm.SelectedSimulacion
        Assert.NotSame(primera, nueva)
        vm.SelectedModificacion = vm.Modificaciones(0)
        vm.SelectedModificacion.Valor = 0.5
        Llama(vm, "AgregarModificacion", New Object() {Nothing})
        vm.SelectedModificacion = vm.Modificaciones(2)
        ' Modification 103 is added without setting Valor; its code alone is checked.
        Llama(vm, "AgregarModificacion", New Object() {Nothing})
        Assert.Equal({101, 103}, nueva.ModificacionesList.Select(Function(m) m.Codigo))
        Llama(vm, "BorrarModificacion", nueva.ModificacionesList(1))
        Assert.Equal(101, Assert.Single(nueva.ModificacionesList).Codigo)

        vm.SelectedSimulacion = primera
        ' Switching simulations swaps SelectedModificacion to that simulation's own entry, so each
        ' keeps its value and the first still holds 0.9.
        Assert.Equal(0.9, vm.SelectedModificacion.Valor)
        vm.SelectedSimulacion = nueva
        Assert.Equal(0.5, vm.SelectedModificacion.Valor)
        Assert.Equal(0.9, primera.ModificacionesList(0).Valor)

        Llama(vm, "BorrarSimulacion", nueva)
        Assert.Same(primera, Assert.Single(vm.SelectedVariante.SimulacionList))
        ' Deleting the selected simulation moves the selection to the one left.
        Assert.Same(primera, vm.SelectedSimulacion)
    End Sub

    <Fact>
    Public Sub GuardarRenumeraYSeRecupera()
        Dim bda = NuevaCopia()
        Dim vm = Abrir(bda)
        vm.SelectedModificacion = vm.Modificaciones(0)
        vm.SelectedModificacion.Valor = 0.8
        Llama(vm, "AgregarModificacion", New Object() {Nothing})
        Llama(vm, "AddSimulacion", New Object() {Nothing})
        vm.SelectedModificacion = vm.Modificaciones(2)
        vm.SelectedModificacion.Valor = 1.25
        Llama(vm, "AgregarModificacion", New Object() {Nothing})
        Assert.True(Llama(vm, "GuardaBdaDatosPlayer"))
        Assert.Equal({1, 2}, vm.SelectedVariante.SimulacionList.Select(Function(s) s.Id))

        Dim filas = Datos(bda, 1).taPlayDatos.GetData()
        ' Every saved simulation gets rows 0, 201, 301 and 302 around its own modification codes.
        Assert.Equal({0, 101, 201, 301, 302}, filas.Where(Function(o) o.Simulacion = 1).Select(Function(o) o.Codigo))
        Assert.Equal({0, 103, 201, 301, 302}, filas.Where(Function(o) o.Simulacion = 2).Select(Function(o) o.Codigo))
        Assert.Equal(1.25F, filas.Single(Function(o) o.Simulacion = 2 And o.Codigo = 103).Coeficiente)

        Dim otra = Abrir(bda)
        Dim simulaciones = otra.SelectedVariante.SimulacionList
        Assert.Equal({"", "Nueva simulación"}, simulaciones.Select(Function(s) s.Titulo))
        ' Coefficients are stored as Single, so 0.8 read back is only equal to five decimals.
        Assert.Equal(0.8, Assert.Single(simulaciones(0).ModificacionesList).Valor, 5)
        Assert.Equal(1.25, Assert.Single(simulaciones(1).ModificacionesList).Valor, 5)
    End Sub
End Class
