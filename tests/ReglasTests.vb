''' <summary>
''' Choosing a scenario, reading tagged text, and a variant whose working scenario is gone.
''' </summary>
Public Class ReglasTests
    <Fact>
    Public Sub ElegirEscenario()
        Dim dt As New DataTable()
        dt.Columns.Add("CodEscenario", GetType(Integer))
        dt.Columns.Add("NomEscenario", GetType(String))
        dt.Rows.Add(1, "Base")
        dt.Rows.Add(5, "Otro")
        Dim aceptado As New NewVarianteViewModel(dt, False)
        Dim cerrado As Boolean
        AddHandler aceptado.Cerrar, Sub(o, e) cerrado = True
        aceptado.SelectedEscenario = aceptado.Escenarios(1)
        aceptado.AceptarCommand.Execute(Nothing)
        ' Accepting both validates and raises Cerrar, and CodigoEscenario takes the code of the
        ' chosen row (5), not its index.
        Assert.True(aceptado.Validado And cerrado)
        Assert.Equal(5, aceptado.CodigoEscenario)

        Dim cancelado As New NewVarianteViewModel(dt, False)
        cerrado = False
        AddHandler cancelado.Cerrar, Sub(o, e) cerrado = True
        cancelado.SelectedEscenario = cancelado.Escenarios(1)
        cancelado.CancelarCommand.Execute(Nothing)
        Assert.True(cerrado)
        Assert.False(cancelado.Validado)
        ' Cancelling still closes, but leaves the code at 0 even with a scenario selected.
        Assert.Equal(0, cancelado.CodigoEscenario)
    End Sub

    <Fact>
    Public Sub LectorComandos()
        Dim lector As New LectorComandos()
        Assert.False(lector.Lee(""))
        Assert.True(lector.Lee("<Variantes><Variante><Id>1</Id></Variante><Variante><Id>2</Id></Variante></Variantes>"))
        Assert.Equal(2, lector.DameNumeroNodos("Variante"))
        Assert.Equal("2", lector.DameValor("Id", 1))
        ' An index past the last node and a missing tag both give the string "False", and
        ' DameValorI turns that into 0.
        Assert.Equal("False", lector.DameValor("Id", 2))
        Assert.Equal("False", lector.DameValor("Titulo", 0))
        Assert.Equal(0, lector.DameValorI("Titulo", 0))
        Assert.Equal("<Id>1</Id>", lector.DameValor("Variante", 0))
        lector.Lee("<CODELEMENTOS>" & vbCrLf & "21 " & vbTab & "22" & vbCrLf & "</CODELEMENTOS>")
        ' The content is returned untrimmed, with its line breaks, trailing space and tab.
        Assert.Equal(vbCrLf & "21 " & vbTab & "22" & vbCrLf, lector.DameValor("CODELEMENTOS", 0))
    End Sub

    <Fact>
    Public Sub VarianteSinEscenarioDeTrabajo()
        Dim bda = NuevaCopia()
        Abrir(bda)
        Sql(bda, "DELETE FROM Escenario WHERE CodEscenario = 2")
        Dim editor As New EditorAqtData(bda, 2)
        ' Once the working scenario row is deleted, the editor asked for scenario 2 must end up on
        ' another scenario code.
        Assert.NotEqual(2, editor.AqtData.praCodEscenario)
    End Sub
End Class
