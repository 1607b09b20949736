''' <summary>
''' Test helpers: a fresh copy of the sample project, the main view model made behind its licence
''' check, and calls to private members.
''' </summary>
Module Proyecto
    Function Raiz() As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(d.FullName, "stubs"))
            d = d.Parent
        Loop
        Return d.FullName
    End Function

    ''' <summary>
    ''' The sample .bda made from its SQL, with the base scenario's folder beside it.
    ''' </summary>
    Function NuevaCopia() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "aqtplay-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "Base"))
        Dim bda As String = Path.Combine(dir, "sample.bda")
        For Each archivo In {"AQTData/schema.sql", "sample/sample.sql"}
            Sql(bda, File.ReadAllText(Path.Combine(Raiz(), "stubs", archivo)))
        Next
        For Each f In Directory.GetFiles(Path.Combine(Raiz(), "stubs", "sample", "Base"))
            File.Copy(f, Path.Combine(dir, "Base", Path.GetFileName(f)))
        Next
        Return bda
    End Function

    Sub Sql(bda As String, texto As String, ParamArray valores() As Object)
        Using c As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & bda)
            c.Open()
            Using cmd As New Mono.Data.Sqlite.SqliteCommand(texto, c)
                For i As Integer = 0 To valores.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, valores(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Function Comandos(bda As String, dataEdition As String) As String
        Return $"<Comandos><ArchivoProy>{bda}</ArchivoProy><Escenario>1</Escenario><DataEdition>{dataEdition}</DataEdition></Comandos>"
    End Function

    ''' <summary>
    ''' What the field initializers would set; the constructor ends in the licence check.
    ''' </summary>
    Function NuevoVM() As MainWindowViewModel
        Dim vm = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(MainWindowViewModel)), MainWindowViewModel)
        vm.Variantes = New ObjectModel.ObservableCollection(Of Variante)()
        Campo(vm, "_directoriosEscenarios", New List(Of String)())
        Return vm
    End Function

    ''' <summary>
    ''' Opens the project as the command line does without DataEdition, and waits for the scheme
    ''' drawn in the background, since it changes the current folder.
    ''' </summary>
    Function Abrir(bda As String) As MainWindowViewModel
        Dim vm = NuevoVM()
        Assert.True(Llama(vm, "IniciaProyecto", Comandos(bda, "False"), False))
        Dim limite As Date = Date.Now.AddSeconds(60)
        Do Until (vm.SvgFile IsNot Nothing AndAlso vm.SvgFile.EndsWith("index.html") AndAlso Not vm.Trabajando) OrElse Date.Now > limite
            Threading.Thread.Sleep(50)
        Loop
        Return vm
    End Function

    Function Llama(obj As Object, metodo As String, ParamArray args() As Object) As Object
        Return obj.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(obj, args)
    End Function

    Function Campo(obj As Object, nombre As String) As Object
        Return obj.GetType().GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(obj)
    End Function

    Sub Campo(obj As Object, nombre As String, valor As Object)
        obj.GetType().GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(obj, valor)
    End Sub

    Function Datos(bda As String, escenario As Integer) As AQTData.Data
        Dim d As New AQTData.Data With {.praBaseDatos = bda, .praCodEscenario = escenario}
        Return d
    End Function
End Module

''' <summary>
''' The start's part in a child process: the main view model made with this process's command line.
''' </summary>
Module Arranque
    Sub Main()
        Dim vm As New MainWindowViewModel()
    End Sub
End Module
