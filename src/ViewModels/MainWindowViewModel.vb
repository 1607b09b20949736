' Backs the main AqtPlayer window: it opens a project database, loads its variants, modification
' catalogue and saved simulations, lets the user edit them, saves them back, and launches the
' calculation and external viewers. A project is opened through IniciaProyecto and
' ContinuaCargandoBda, then IniciaBdaDatosPlayer, which reads the PlayDatos rows into Variantes,
' Modificaciones and each variant's SimulacionList. GuardaBdaDatosPlayer rebuilds those rows from
' the in-memory objects and must run before Calcular hands a simulation Id to the Procesador.
' _miEstado gates the steps, and Trabajando blocks recalculation and closing while a background
' job runs. A ".bak" copy of the project lets closing without saving restore it.
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports System.Windows.Input
Imports AqtPlayer.Models
Imports AqtPlayer.Tools
Imports AqtPlayer.Utilities
Imports AqtPlayer.Views
Imports AQTData

Namespace ViewModels
    Public Class MainWindowViewModel
        Inherits Properties
        ''' <summary>
        ''' Interaction.Command returns the command-line text after the executable name. As a field
        ''' initializer it is already set when the constructor passes it to IniciaProyecto.
        ''' </summary>
        Private ReadOnly _commands As String = Command()
        'Herramientas
        Private _mcBda As EditorBDA
        Private _mcAqtData As EditorAqtData
        ''' <summary>
        ''' Created lazily by the first Calcular and bound to the current _mcAqtData; IniciaProyecto
        ''' clears it when switching projects so a new one is built for the new data.
        ''' </summary>
        Private _procesador As Procesador
        'Propiedades
        Private _msArchProy As String
        Private _miEscenario As Integer
        Private _msDataEdition As String
        ''' <summary>
        ''' Load progress: 0 means nothing is open, 1 means the database was opened and its version
        ''' checked, 2 means the player data is loaded. Image generation requires a value above 0.
        ''' </summary>
        Private _miEstado As Integer
        Private _miVersion As Integer
        Private _variante As Variante
        Private _modificacion As Modificacion
        Private _simulaModificacion As Modificacion
        Private _simulacion As Models.Simulacion
        ''' <summary>
        ''' Working-scenario folders that GeneraSvg had to create. CloseWindow deletes them when the
        ''' user discards changes.
        ''' </summary>
        Private _directoriosEscenarios As New List(Of String)() From {}

#Region "Propiedades Públicas"

        ''' <summary>
        ''' True while topology generation or a calculation runs. Calcular ignores new requests and
        ''' CloseWindow refuses to close while it is set.
        ''' </summary>
        Public Property Trabajando As Boolean
        Public Property ProgressInfo As String

#Region "Aplicación"

        ''' <summary>
        ''' Set when the command line carried DataEdition values; the window then runs one
        ''' calculation unattended and shrinks.
        ''' </summary>
        Public Property LineaComandos As Boolean
        ''' <summary>
        ''' Defaults for the normal window; command-line mode changes them to 300 by 100.
        ''' </summary>
        Public Property MyWidth As Double = 1024
        Public Property MyHeight As Double = 720

        Public Property SvgFile As String


        ''' <summary>
        ''' Yields "Aquatool IMPREX" in command-line mode, "AqtPlayer" with no variant, and
        ''' otherwise, for a variant titled "Base", "AqtPlayer - Base".
        ''' </summary>
        Public ReadOnly Property TituloVentana As String
            Get
                Return If(LineaComandos, "Aquatool IMPREX", If(SelectedVariante Is Nothing, "AqtPlayer", $"AqtPlayer - {SelectedVariante.Titulo}"))
            End Get
        End Property

#End Region

#End Region

        ''' <summary>
        ''' Loads from the command line only; passing True makes IniciaProyecto return instead of
        ''' showing a file dialog when no commands are given. The registration check runs after that
        ''' load attempt and ends the process when it fails.
        ''' </summary>
        Public Sub New()
            'Iniciar proyecto
            IniciaProyecto(_commands, True)
            Dim reg As AquaTool.Registro.Registro
            reg = New AquaTool.Registro.Registro("AqtPlayer", 13, True, "es")
            If Not reg.RegistroValido Then
                Environment.Exit(0)
            End If
        End Sub

#Region "Propiedades de enlace de datos"

        Public Property Variantes As New ObjectModel.ObservableCollection(Of Variante)()

        ''' <summary>
        ''' Each variant works on its own scenario, so the shared data editor is switched to that
        ''' scenario whenever the selection moves to a variant on a different one. ColumnVisibility
        ''' and TituloVentana depend on this value and are re-raised with it.
        ''' </summary>
        Public Property SelectedVariante As Variante
            Get
                Return _variante
            End Get
            Set(value As Variante)
                _variante = value
                If _mcAqtData IsNot Nothing And _variante Is Nothing = False Then
                    If _mcAqtData.AqtData.praCodEscenario <> _variante.EscenarioTrabajo Then
                        _mcAqtData.CambiaEscenario(_variante.EscenarioTrabajo)
                    End If
                End If

                RaisePropertyChanged("SelectedVariante")
                RaisePropertyChanged("ColumnVisibility")
                RaisePropertyChanged("TituloVentana")
            End Set
        End Property

        ''' <summary>
        ''' Lets the view show the variant-dependent columns only once a variant is selected.
        ''' </summary>
        Public ReadOnly Property ColumnVisibility As Boolean
            Get
                Return Not SelectedVariante Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' Catalogue of available modifications, read from the simulation-0 rows with codes 101 to
        ''' 199. Each entry starts with a Valor of 1.
        ''' </summary>
        Public Property Modificaciones As List(Of Modificacion)

        ''' <summary>
        ''' The catalogue entry shown for editing. When the current simulation already holds a
        ''' modification with the same Codigo, its value is copied onto the catalogue entry, so the
        ''' editor shows the simulation's coefficient instead of the default.
        ''' </summary>
        Public Property SelectedModificacion As Modificacion
            Get
                Return _modificacion
            End Get
            Set(value As Modificacion)
                _modificacion = value
                If _modificacion IsNot Nothing And SelectedSimulacion IsNot Nothing Then
                    Dim tmp As Modificacion
                    tmp = SelectedSimulacion.ModificacionesList.FirstOrDefault(Function(o) o.Codigo = _modificacion.Codigo)
                    If tmp Is Nothing = False Then
                        _modificacion.Valor = tmp.Valor
                    End If
                End If
                RaisePropertyChanged("SelectedModificacion")
            End Set
        End Property

        Public Property SelectedSimulacion As Models.Simulacion
            Get
                Return _simulacion
            End Get
            Set(value As Models.Simulacion)
                _simulacion = value
                ' Choosing a simulation also selects its first modification, which through
                ' SelectedSimulaModificacion selects the matching catalogue entry. An empty
                ' simulation leaves that selection as Nothing.
                If SelectedSimulacion IsNot Nothing Then SelectedSimulaModificacion = SelectedSimulacion.ModificacionesList.FirstOrDefault() Else SelectedSimulaModificacion = Nothing
                RaisePropertyChanged("SelectedSimulacion")
            End Set
        End Property

        ''' <summary>
        ''' Selecting a modification inside the simulation moves SelectedModificacion to the
        ''' catalogue entry with the same Codigo. That setter then copies the simulation's value
        ''' back onto it.
        ''' </summary>
        Public Property SelectedSimulaModificacion As Modificacion
            Get
                Return _simulaModificacion
            End Get
            Set(value As Modificacion)
                _simulaModificacion = value
                If _simulaModificacion IsNot Nothing Then
                    SelectedModificacion = Modificaciones.FirstOrDefault(Function(o) o.Codigo = _simulaModificacion.Codigo)
                End If
                RaisePropertyChanged("SelectedSimulaModificacion")
            End Set
        End Property

        Public Property NombreNuevaSimulacion As String

#Region "Propiedades para Control de Visibilidades de controles"

        Public Property VisibilityModificaciones As Boolean = True
        Public Property VisibilitySimulaciones As Boolean
        Public Property VisibilityVariantes As Boolean
        Public Property VisibilityEditarVariante As Boolean
        Public Property VisibilityEliminarSimulacion As Boolean

#End Region

#End Region

#Region "Métodos"

        Private Function SolicitarArchivo(extension As String) As String
            Dim dialog As New OpenFileDialog()
            dialog.Filter = $"Archivos {extension.ToUpper()} (*.{extension})|*.{extension}|Todos los archivos (*.*)|*.*"
            dialog.Title = "Seleccione el archivo para abrir"

            If dialog.ShowDialog() = DialogResult.OK Then
                Return dialog.FileName
            Else
                Return String.Empty
            End If
        End Function

        Private Function SolicitarArchivoGuardar(extension As String) As String
            Dim dialog As New SaveFileDialog()
            dialog.Filter = $"Archivos {extension.ToUpper()} (*.{extension})|*.{extension}|Todos los archivos (*.*)|*.*"
            dialog.Title = "Seleccione el archivo para guardar"

            If dialog.ShowDialog() = DialogResult.OK Then
                Return dialog.FileName
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Returns whether the window may close, and IniciaProyecto also calls it before switching
        ''' projects. A running job or command-line mode refuses, and no open project allows closing
        ''' at once. Otherwise the user chooses to save, to discard, or to cancel.
        ''' </summary>
        Public Function CloseWindow() As Boolean
            If Trabajando Then
                MessageBox.Show("Espere a que finalice el cálculo antes de cerrar el programa.", "Aquatool Player", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If
            If _msArchProy Is Nothing Then
                Return True
            Else
                If LineaComandos Then
                    Return False
                Else
                    ' The WinForms DialogResult is compared with WPF MessageBoxResult members;
                    ' their Yes, No and Cancel numeric values coincide.
                    Dim selection As System.Windows.MessageBoxResult = MessageBox.Show("¿Quiere guardar los cambios?", "Aquatool Player", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                    Select Case selection
                        Case System.Windows.MessageBoxResult.Yes
                            GuardaBdaDatosPlayer()
                        Case System.Windows.MessageBoxResult.No
                            ' Discarding restores the ".bak" copy taken when the project was
                            ' opened or last saved. Calcular saves into the project file, so
                            ' without this restore those writes would remain.
                            If System.IO.File.Exists(_msArchProy + ".bak") Then
                                System.IO.File.Copy(_msArchProy + ".bak", _msArchProy, True)
                            End If
                            ' Borramos las carpetas de los escenarios de trabajo generados por AqtPlayer
                            For Each df As String In _directoriosEscenarios
                                Try
                                    System.IO.Directory.Delete(df, True)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                            Next
                        Case System.Windows.MessageBoxResult.Cancel
                            Return False
                    End Select
                    ' After a save or a discard the backup is no longer needed, so it is removed
                    ' before allowing the close.
                    If System.IO.File.Exists(_msArchProy + ".bak") Then System.IO.File.Delete(_msArchProy + ".bak")
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Has the EventHandler shape so it can subscribe to the Procesador's MostrarMensaje event.
        ''' The sender object carries the text shown in ProgressInfo.
        ''' </summary>
        Private Sub MostrarMensaje(obj As Object, e As EventArgs)
            ProgressInfo = obj.ToString()
            RaisePropertyChanged("ProgressInfo")
        End Sub


#Region "Grupo Iniciar"

        ''' <summary>
        ''' Returns True when a project ends up loaded. Commands given on the command line supply
        ''' the project, scenario and DataEdition values directly. Without commands the constructor
        ''' call stops there, while the open command asks for a .bda file and, if a different
        ''' project is already open, closes it first through CloseWindow.
        ''' </summary>
        Private Function IniciaProyecto(commands As String, Optional inicio As Boolean = False) As Boolean
            'Leemos proyecto
            Dim comandos = New LectorComandos()
            Dim complemento As Boolean = False
            If comandos.Lee(commands) Then
                _msArchProy = comandos.DameValor("ArchivoProy", 0)
                _miEscenario = comandos.DameValorI("Escenario", 0)
                _msDataEdition = comandos.DameValor("DataEdition", 0)
                ' The reader's value "False" is handled as no value, so any other DataEdition text
                ' switches on the unattended calculation.
                If _msDataEdition <> "False" Then
                    complemento = True
                End If
            Else
                If inicio Then
                    Return False
                Else
                    ' Pedimos un archivo .bda
                    Dim sel As String = SolicitarArchivo("bda")
                    If sel.Equals(String.Empty) Then Return False
                    ' Re-opening the current file is refused. Opening another file goes through
                    ' CloseWindow, so the old project is saved or restored before the state below
                    ' is reset.
                    If _msArchProy IsNot Nothing Then
                        If _msArchProy.Equals(sel) Then
                            MostrarMensaje("Intenta abrir el mismo proyecto.", New EventArgs)
                            Return False
                        Else
                            ' Hay que guardar el estado de la simulación
                            If CloseWindow() Then
                                ' Iniciamos estructuras
                                _directoriosEscenarios = New List(Of String)() From {}
                                ' These fields are cleared before the new project loads so nothing
                                ' from the previous project survives the switch.
                                _procesador = Nothing
                                _miEscenario = 0
                                Variantes = New ObjectModel.ObservableCollection(Of Variante)()
                                RaisePropertyChanged("Variantes")
                                Modificaciones = New List(Of Modificacion)()
                            Else
                                Return False
                            End If
                        End If
                    End If
                    _msArchProy = sel
                End If
            End If

            ' Loading happens only after _msArchProy holds the path, whether it came from the
            ' commands or from the dialog.
            If Not ContinuaCargandoBda() Then Return False

            ' Command-line mode skips the topology image and goes straight to the calculation,
            ' which ends the process when it finishes.
            If complemento Then
                'Debemos realizar el procesamiento de comandos e iniciar el proceso de cálculo de la simulación
                LineaComandos = True
                MyWidth = 300
                MyHeight = 100
                RaisePropertyChanged("LineaComandos")
                RaisePropertyChanged("TituloVentana")
                RaisePropertyChanged("Width")
                RaisePropertyChanged("Height")
                ProcesaComandosSimulacion()
            Else
                '--> Cargamos la imagen
                CargaImagenProyecto()
            End If
            ' --> Eliminamos el mensaje
            MostrarMensaje("Proyecto abierto correctamente", New EventArgs)
            Return True

        End Function

        ''' <summary>
        ''' Checks that the project exists, refreshes the ".bak" copy that CloseWindow restores on
        ''' discard, and opens the database editor. A version check below 1 stops the load with
        ''' _miEstado unchanged.
        ''' </summary>
        Private Function ContinuaCargandoBda() As Boolean
            'Abrimos el proyecto
            If Not File.Exists(_msArchProy) Then
                MostrarMensaje(My.Resources.msgNoRuta, New EventArgs)
                Return False
            End If
            ' Hacemos copia de seguridad del archivo.
            File.Copy(_msArchProy, _msArchProy + ".bak", True)

            ' Creamos la herramienta de edición de bda con los parámetros iniciales.
            _mcBda = New EditorBDA(_msArchProy, _miEscenario)
            If _mcBda.CompruebaVersion() < 1 Then Return False
            _miEstado = 1
            Return IniciaBdaDatosPlayer()
        End Function

        ''' <summary>
        ''' Fills _miEscenario from the Escenario table. Several rows open a selection dialog, and
        ''' cancelling it returns False; one row is taken directly from its first column. An empty
        ''' table leaves the scenario untouched and still returns True.
        ''' </summary>
        Private Function PideEscenario() As Boolean
            _mcBda.AbrirBDA()
            Dim dtEscenarios As DataTable = _mcBda.dtConsultaBD("select * from Escenario", False)
            _mcBda.CerrarBDA()
            If dtEscenarios.Rows.Count > 0 Then
                If dtEscenarios.Rows.Count > 1 Then
                    ' Creamos la ventana para elegir escenario
                    Dim vm As New NewVarianteViewModel(dtEscenarios, False)
                    Dim view As New NewVarianteView() With {
                        .CambiaDatacotext = vm
                    }
                    view.ShowDialog()
                    If vm.Validado Then
                        _miEscenario = vm.CodigoEscenario
                    Else
                        Return False
                    End If
                Else
                    _miEscenario = CInt(dtEscenarios.Rows(0)(0))
                End If
                _mcBda.EscenarioProy = _miEscenario
            End If
            Return True
        End Function

        ''' <summary>
        ''' Builds the player data editor on the chosen scenario. A project with no player rows yet
        ''' needs a valid scenario to create its initial records; asking the user when none was
        ''' given. It then loads the catalogue, variants and simulations and selects the first of
        ''' each.
        ''' </summary>
        Private Function IniciaBdaDatosPlayer() As Boolean
            If _miEstado < 1 Then
                Return False
            Else
                _mcAqtData = New EditorAqtData(_msArchProy, _miEscenario)
            End If
            Dim dt As AQTDataSet.PlayDatosDataTable = _mcAqtData.GetPlayDatos()
            If dt.Rows.Count = 0 Then
                If _miEscenario < 1 Then
                    If Not PideEscenario() Then Return False
                End If
                _mcAqtData.CambiaEscenario(_miEscenario)
                If Not _mcAqtData.CreaRegistrosIniciales() Then Return False
            End If

            _miEstado = 2
            'Cargamos propiedades
            If _miEstado > 1 Then
                ' Row layout read here: simulation 0 code 0 holds the variant definitions,
                ' simulation 0 codes 101 to 199 hold the modification catalogue, and rows with
                ' simulation above 0 belong to saved simulations. Comandos fields hold XML
                ' fragments that are wrapped in a root element before parsing.
                dt = _mcAqtData.AqtData.dtPlayDatos
                ' Iniciar variables de proyecto
                Dim reg = (From o As AQTData.AQTDataSet.PlayDatosRow In dt Where o.Simulacion = 0 And o.Codigo > 100 And o.Codigo < 200).ToList()
                ' Recorremos los registros correspondientes a las modificaciones
                Modificaciones = New List(Of Modificacion)
                For Each fila As AQTData.AQTDataSet.PlayDatosRow In reg
                    Dim comandos = New LectorComandos()
                    comandos.Lee("<AqtPlayer>" + fila.Comandos + "</AqtPlayer>")
                    Dim elementos As String = comandos.DameValor("CodElementos", 0)
                    ' A missing CodElementos, read as "False", becomes 0.
                    If elementos.Equals("False") Then elementos = 0
                    Modificaciones.Add(New Modificacion(fila.Codigo, comandos.DameValor("Accion", 0), fila.Descripcion, elementos) With {.Valor = 1})
                Next
                RaisePropertyChanged("Modificaciones")
                Dim comando As String
                comando = (From o As AQTData.AQTDataSet.PlayDatosRow In dt Where o.Simulacion = 0 And o.Codigo = 0).FirstOrDefault.Comandos
                Dim leerComandos = New LectorComandos()
                If leerComandos.Lee("<aqtPlayer>" + comando + "</aqtPlayer>") Then
                    ' One pass per Variante node; the index i selects which node's Id,
                    ' EscenarioPlay, EscenarioBase and Titulo are read.
                    For i As Integer = 0 To leerComandos.DameNumeroNodos("Variante") - 1
                        Dim id As Integer = leerComandos.DameValor("Id", i)
                        Dim escPlay As Integer = leerComandos.DameValor("EscenarioPlay", i)
                        Dim escBase As Integer = leerComandos.DameValor("EscenarioBase", i)
                        Dim titulo As String = leerComandos.DameValor("Titulo", i)
                        Dim nuevaVar As New Variante(id, escPlay, escBase, titulo)
                        Dim aqd As New EditorAqtData(_msArchProy, nuevaVar.EscenarioTrabajo)
                        ' When the editor does not land on the requested working scenario, the
                        ' user is warned and that variant is left out.
                        If aqd.AqtData.praCodEscenario <> nuevaVar.EscenarioTrabajo Then
                            MessageBox.Show(My.Resources.msgEscenarioTrabajoBorrado)
                            Continue For
                        End If
                        ' The working-scenario folder is resolved relative to the project file's
                        ' directory; GeneraSvg writes the topology files there.
                        nuevaVar.RutaEscTrabajo = Path.Combine(Path.GetDirectoryName(_msArchProy), aqd.AqtData.DameEscenarioActual.PathEscenario)
                        ' The same editor is moved to the base scenario only to read its name for
                        ' display.
                        aqd.CambiaEscenario(nuevaVar.EscenarioBase)
                        nuevaVar.NombreEscenarioBase = aqd.AqtData.praNombreEscenario
                        Variantes.Add(nuevaVar)
                    Next
                End If
                ' Recorremos las simulaciones del proyecto
                Dim simulaciones As List(Of Integer) = (From o As AQTData.AQTDataSet.PlayDatosRow In dt Where o.Simulacion > 0 Select o.Simulacion).ToList()
                ' Rows are grouped by simulation number. Code 0 gives the owning variant and the
                ' title, and codes 101 to 199 give the modifications with their stored
                ' coefficients.
                For Each numSim As Integer In simulaciones.Distinct
                    Dim aqtDataSim As List(Of AQTData.AQTDataSet.PlayDatosRow) = (From o As AQTData.AQTDataSet.PlayDatosRow In dt Where o.Simulacion = numSim).ToList()
                    Dim Simulacion As New Models.Simulacion
                    Dim idVariante As Integer
                    For Each fila As AQTData.AQTDataSet.PlayDatosRow In aqtDataSim
                        Dim comandos = New LectorComandos()
                        comandos.Lee("<AqtPlayer>" + fila.Comandos + "</AqtPlayer>")
                        ' A missing variant id becomes 0 and a missing title becomes a default
                        ' text.
                        If fila.Codigo = 0 Then
                            Dim tmp As String = comandos.DameValor("Variante", 0)
                            If tmp.Equals("False") Then tmp = 0
                            idVariante = CInt(tmp)
                            tmp = comandos.DameValor("Titulo", 0)
                            If tmp.Equals("False") Then tmp = "Simualción"
                            Simulacion.Titulo = tmp
                        ElseIf (fila.Codigo > 100) And (fila.Codigo < 200) Then
                            Simulacion.AnyadirModificacion(New Models.Modificacion(fila.Codigo, comandos.DameValor("Accion", 0), fila.Descripcion, comandos.DameValor("CodElementos", 0)) With {.Valor = fila.Coeficiente})
                        End If
                    Next
                    ' A simulation whose variant id matches no loaded variant is not kept.
                    Dim var As Variante = Variantes.FirstOrDefault(Function(o) o.Id = idVariante)
                    If var Is Nothing = False Then var.SimulacionList.Add(Simulacion)
                Next
                ' Modificación
                SelectedVariante = Variantes.FirstOrDefault()
                ' Setting SelectedVariante just above also switches the editor to that variant's
                ' scenario. A project with no usable variant fails the load.
                If SelectedVariante Is Nothing Then
                    Return False
                Else
                    SelectedModificacion = Modificaciones.FirstOrDefault()
                    ' A variant with no saved simulations gets an empty one so there is always
                    ' something to select and edit.
                    If Not SelectedVariante.SimulacionList.Any() Then
                        ' Es la primera vez que se carga el proyecto, creamos la simulación por defecto
                        SelectedVariante.SimulacionList.Add(New Models.Simulacion)
                    End If
                    SelectedSimulacion = SelectedVariante.SimulacionList.FirstOrDefault()
                End If
            Else
                Return False
            End If
            Return True
        End Function

#End Region

#Region "Grupo Guardar"

        ''' <summary>
        ''' Rewrites the PlayDatos rows from memory and writes them to disk. Existing simulation
        ''' rows are cleared first, the simulation-0 code-0 row gets the variant list, then each
        ''' simulation gets a header row, one row per modification and a copy of the shared point
        ''' definitions.
        ''' </summary>
        Private Function GuardaBdaDatosPlayer() As Boolean
            If _mcAqtData Is Nothing Then
                Return False
            End If
            'Borramos los registros de los dts
            _mcAqtData.BorrarRegistrosSimulaciones()
            'Recorremos las tablas de datos
            Dim dt As AQTData.AQTDataSet.PlayDatosDataTable = _mcAqtData.GetPlayDatos()
            Dim fila As AQTData.AQTDataSet.PlayDatosRow

            ' Escribimos las variantes y sus escenarios bases y de trabajo
            fila = (From o As AQTData.AQTDataSet.PlayDatosRow In dt Where o.Simulacion = 0 And o.Codigo = 0).FirstOrDefault
            ' Each variant becomes a Variante element with Id, Titulo, EscenarioPlay and
            ' EscenarioBase, the same tags IniciaBdaDatosPlayer reads back.
            fila.Comandos = Variantes.Aggregate(String.Empty, Function(current, va) current + "<Variante><Id>" + CStr(va.Id) + "</Id><Titulo>" + va.Titulo + "</Titulo><EscenarioPlay>" + CStr(va.EscenarioTrabajo) + "</EscenarioPlay><EscenarioBase>" + CStr(va.EscenarioBase) + "</EscenarioBase></Variante>")
            ' Escribimos las simulaciones
            ' Existen tantas simulaciones como variantes para poder darle titulos diferentes a cada variante
            Dim numSimulacion As Integer = 1
            For Each va As Models.Variante In Variantes
                For Each sim As Models.Simulacion In va.SimulacionList
                    ' The header row with code 0 stores the owning variant id and the title for
                    ' this simulation number.
                    fila = CType(dt.NewRow, AQTData.AQTDataSet.PlayDatosRow)
                    fila.Simulacion = numSimulacion
                    fila.Codigo = 0
                    fila.Comandos = "<Variante>" + CStr(va.Id) + "</Variante><Titulo>" + sim.Titulo + "</Titulo>"
                    dt.Rows.Add(fila) ' Agregamos la cabecera de la simulación

                    ' Escribimos las modificaciones
                    For Each modifi As Models.Modificacion In sim.ModificacionesList
                        fila = CType(dt.NewRow, AQTData.AQTDataSet.PlayDatosRow)
                        fila.Simulacion = numSimulacion
                        fila.Codigo = modifi.Codigo
                        fila.Comandos = "<Accion>" + modifi.Etiqueta + "</Accion><CodElementos>" + modifi.CodElementos + "</CodElementos>"
                        fila.Coeficiente = CSng(modifi.Valor)
                        fila.Descripcion = modifi.Descripcion
                        dt.Rows.Add(fila)
                    Next

                    ' Añadimos las definiciones de puntos del sistema
                    Dim enuRow As EnumerableRowCollection(Of AQTData.AQTDataSet.PlayDatosRow) = (From o As AQTData.AQTDataSet.PlayDatosRow In dt Where o.Simulacion = 0 And (o.Codigo > 200 And o.Codigo < 400))
                    ' Metemos las filas en la tabla de datos
                    ' Las definiciones de puntos
                    Dim tmpLista As List(Of AQTData.AQTDataSet.PlayDatosRow) = New List(Of AQTData.AQTDataSet.PlayDatosRow)
                    ' The point-definition rows with codes 201 to 399 in simulation 0 are copied
                    ' into a list first, so the table is not changed while the query over it is
                    ' still being enumerated.
                    For Each rowP As AQTData.AQTDataSet.PlayDatosRow In enuRow
                        fila = CType(dt.NewRow, AQTData.AQTDataSet.PlayDatosRow)
                        fila.Simulacion = numSimulacion
                        fila.Codigo = rowP.Codigo
                        fila.Comandos = rowP.Comandos
                        fila.Descripcion = rowP.Descripcion
                        tmpLista.Add(fila)
                    Next
                    For Each rowT As AQTData.AQTDataSet.PlayDatosRow In tmpLista
                        dt.Rows.Add(rowT)
                    Next

                    ' Como hay varias variantes con varias simulaciones, 
                    ' mantenemos la numeración de simulaciones durante las variantes para que sea coherente
                    sim.Id = numSimulacion
                    ' Numbering runs on across variants: two simulations in the first variant and
                    ' one in the second get Ids 1, 2 and 3. Calcular relies on these Ids matching
                    ' the rows just written.
                    numSimulacion += 1
                Next
            Next
            ' Guardamos los cambios al disco
            _mcAqtData.AqtData.UpdatePlayDatos(dt)
            Return True
        End Function

#End Region

#Region "Grupo Acciones"

        ''' <summary>
        ''' Shows an existing index.html from the working folder at once. Otherwise the topology is
        ''' generated on a long-running background task so the window stays responsive.
        ''' </summary>
        Private Sub CargaImagenProyecto()
            If _miEstado <= 0 OrElse SelectedVariante Is Nothing Then Return
            Dim topoFile As String = Path.Combine(SelectedVariante.RutaEscTrabajo, "index.html")
            If Not File.Exists(topoFile) Then
                ' The worker thread's UI culture is set from the Language setting so localized
                ' resources resolved there follow the user's choice.
                Task.Factory.StartNew(Sub()
                                          Thread.CurrentThread.CurrentUICulture = New CultureInfo(My.Settings.Language)
                                          GeneraSvg()
                                      End Sub, CancellationToken.None, TaskCreationOptions.LongRunning, TaskScheduler.[Default])
            Else
                SvgFile = topoFile
                RaisePropertyChanged("SvgFile")
            End If
        End Sub

        ''' <summary>
        ''' Runs exTopo.exe for the selected variant's working scenario, waits for it, then writes
        ''' the HTML page from the resources next to the generated SVG and points SvgFile at that
        ''' page. Trabajando is raised for the duration.
        ''' </summary>
        Private Sub GeneraSvg()
            If _miEstado <= 0 OrElse SelectedVariante Is Nothing Then Return
            ' Crear el directorio temporal si es necesario
            Trabajando = True
            RaisePropertyChanged("Trabajando")
            ' A folder created here did not exist before, so it is recorded for deletion if the
            ' user later discards changes.
            If Not IO.Directory.Exists(SelectedVariante.RutaEscTrabajo) Then
                IO.Directory.CreateDirectory(SelectedVariante.RutaEscTrabajo)
                ' Insertamos el directorio en el listado para que se borre al cerrar la aplicación
                _directoriosEscenarios.Add(SelectedVariante.RutaEscTrabajo)
            End If

            Dim topoFile As String = Path.Combine(SelectedVariante.RutaEscTrabajo, "AQT_Esquema.svg")
            Dim dirActual As String = IO.Directory.GetCurrentDirectory()
            ' The tool is started without an explicit working directory, so it runs in the
            ' process's current directory. That directory is process-wide, which is why it is
            ' restored on both exit paths.
            IO.Directory.SetCurrentDirectory(SelectedVariante.RutaEscTrabajo)

            Dim exeTopo As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "exTopo.exe")
            If Not File.Exists(exeTopo) Then
                MostrarMensaje("No existe la herramienta para crear la imagen de la topología.", New EventArgs)
                IO.Directory.SetCurrentDirectory(dirActual)
                Trabajando = False
                RaisePropertyChanged("Trabajando")
                Return
            End If
            Dim p = New Process
            p.StartInfo.FileName = exeTopo
            ' The whole XML command is wrapped in quotes so it reaches the tool as a single
            ' argument, for example
            ' "<Comandos><ArchivoProy>path</ArchivoProy><Escenario>3</Escenario><Oculto>True</Oculto></Comandos>".
            p.StartInfo.Arguments = $"""<Comandos><ArchivoProy>{_msArchProy}</ArchivoProy><Escenario>{SelectedVariante.EscenarioTrabajo}</Escenario><Oculto>True</Oculto></Comandos>"""
            p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            p.Start()
            ' Blocks the calling thread until the SVG exists, so SvgFile is only set after
            ' generation finishes.
            p.WaitForExit()
            SvgFile = topoFile
            RaisePropertyChanged("SvgFile")
            ' Escribimos el html
            Dim html As String
            ' SvgFile is finally switched from the SVG to this page, which is what
            ' CargaImagenProyecto later looks for.
            html = My.Resources.html
            topoFile = Path.Combine(SelectedVariante.RutaEscTrabajo, "index.html")
            File.WriteAllText(topoFile, html)
            SvgFile = topoFile
            RaisePropertyChanged("SvgFile")
            IO.Directory.SetCurrentDirectory(dirActual)
            Trabajando = False
            RaisePropertyChanged("Trabajando")
        End Sub

        ''' <summary>
        ''' Runs on the background task started by Calcular.
        ''' </summary>
        Private Sub EjecutaProceso()
            If _procesador IsNot Nothing And SelectedSimulacion IsNot Nothing Then
                Try
                    _procesador.EjecutarProceso(SelectedSimulacion.Id) 'Calculo
                Finally
                    ' Trabajando is cleared even when the calculation throws, so a failed run does
                    ' not block further calculations or closing.
                    Trabajando = False
                    RaisePropertyChanged("Trabajando")
                End Try
            End If
        End Sub

#End Region

#Region "Grupo Calcular y ver resultados"

        ''' <summary>
        ''' Command-line mode: DataEdition holds space-separated coefficients applied in catalogue
        ''' order. With three catalogue modifications and "0.5 1.2", the first two get 0.5 and 1.2
        ''' and the third keeps its existing value, and values beyond the catalogue size are
        ''' ignored.
        ''' </summary>
        Private Function ProcesaComandosSimulacion() As Boolean
            Dim arrayString() As String = _msDataEdition.Split(" "c)
            Dim numMod As Integer = arrayString.Count
            Dim numModLoaded As Integer = Modificaciones.Count
            ' Rellenamos las modificaciones leídas en la simulación
            ' Limpiamos cualquier modificación de la Simualción
            SelectedSimulacion.ModificacionesList.Clear()
            ' The simulation is refilled with every catalogue modification so positions line up
            ' with the values given on the command line.
            For Each m As Models.Modificacion In Modificaciones
                SelectedSimulacion.AnyadirModificacion(m)
            Next
            ' Rellenamos los valores
            Dim indice As Integer
            For Each item As String In arrayString
                If indice >= numModLoaded Then Exit For
                ' Val reads the leading number using a dot as decimal separator and gives 0 when
                ' the text does not start with one.
                SelectedSimulacion.ModificacionesList(indice).Valor = Val(item)
                indice += 1
            Next

            ' Passing True makes the background task end the process once the calculation
            ' finishes.
            Calcular(Nothing, True)
            Return True
        End Function

        ''' <summary>
        ''' Saves first so the selected simulation has an Id and its rows are on disk, then runs the
        ''' Procesador for that Id on a background task. A simulation without modifications is
        ''' rejected with a message.
        ''' </summary>
        Private Sub Calcular(param As Object, Optional oculto As Boolean = False)
            ' Prevents a second calculation from starting while one is still running.
            If Trabajando Then Return
            If _mcAqtData Is Nothing Then
                MostrarMensaje("Debe abrir primero un proyecto.", New EventArgs)
                Return
            Else
                If Not GuardaBdaDatosPlayer() Then
                    Return
                End If
            End If

            If SelectedSimulacion IsNot Nothing AndAlso SelectedSimulacion.ModificacionesList.Any() Then

                ' The processor is built once per project with the current Id and its message
                ' event wired to ProgressInfo; later runs pass the Id to EjecutarProceso instead.
                If _procesador Is Nothing Then
                    _procesador = New Procesador(_mcAqtData, SelectedSimulacion.Id)
                    AddHandler _procesador.MostrarMensaje, New EventHandler(AddressOf MostrarMensaje)
                End If

                ' Set before the task starts so an immediate second request is already rejected by
                ' the guard above.
                Trabajando = True
                RaisePropertyChanged("Trabajando")

                Task.Factory.StartNew(Sub()
                                          Thread.CurrentThread.CurrentUICulture = New CultureInfo(My.Settings.Language)
                                          EjecutaProceso()
                                          ' In command-line mode the process exits after the run
                                          ' without asking to save.
                                          If oculto = True Then
                                              Environment.Exit(0)
                                          End If
                                      End Sub, CancellationToken.None, TaskCreationOptions.LongRunning, TaskScheduler.[Default])
            Else
                MostrarMensaje("Debe definir alguna modificación en la Simulación actual.", New EventArgs())
            End If
        End Sub

        ''' <summary>
        ''' Opens the results viewer on the aqtplay.info file in the AQTPlay folder beside the
        ''' project. The viewer is started without waiting for it, and each missing piece gets its
        ''' own message.
        ''' </summary>
        Private Sub Resultados(param As Object)
            If _mcAqtData Is Nothing Then
                MostrarMensaje("Debe abrir primero un proyecto.", New EventArgs)
                Return
            End If

            ' The results index is expected in the AQTPlay folder next to the project file.
            Dim fichero As String = Path.Combine(Path.GetDirectoryName(_msArchProy), "AQTPlay", "aqtplay.info")

            Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "eGraf.exe")
            If Not File.Exists(exe) Then
                MostrarMensaje("No se encuentra el visor de resultados.", New EventArgs)
                Return
            End If
            If Not File.Exists(fichero) Then
                MostrarMensaje("No se han generado resultados todavía.", New EventArgs)
            Else
                Dim proceso As New Process()
                proceso.StartInfo = New ProcessStartInfo() With {
                    .FileName = exe,
                    .Arguments = $"""{fichero}"""
                }
                proceso.Start()
            End If

        End Sub

        ''' <summary>
        ''' Unlike CargaImagenProyecto, this regenerates on the thread executing the command and
        ''' always rebuilds, even when index.html already exists.
        ''' </summary>
        Private Sub RefrescarTopo(param As Object)
            GeneraSvg()
        End Sub

#End Region

#Region "Grupo define..."

        ''' <summary>
        ''' The side panels are mutually exclusive: each of these handlers hides all of them through
        ''' DesactivaVisibilidades and then shows its own.
        ''' </summary>
        Private Sub EditarVariante(param As Object)
            DesactivaVisibilidades()
            VisibilityVariantes = True
            VisibilityEditarVariante = True
            RaisePropertyChanged("VisibilityVariantes")
            RaisePropertyChanged("VisibilityEditarVariante")
        End Sub

        Private Sub SeleccionarSimulacion(param As Object)
            DesactivaVisibilidades()
            VisibilitySimulaciones = True
            RaisePropertyChanged("VisibilitySimulaciones")
        End Sub

        Private Sub EliminarSimulacion(param As Object)
            DesactivaVisibilidades()
            VisibilitySimulaciones = True
            VisibilityEliminarSimulacion = True
            RaisePropertyChanged("VisibilitySimulaciones")
            RaisePropertyChanged("VisibilityEliminarSimulacion")
        End Sub

        ''' <summary>
        ''' Adds the catalogue entry being edited to the current simulation, first creating and
        ''' selecting a simulation when the variant has none selected.
        ''' </summary>
        Private Sub AgregarModificacion(param As Object)
            If SelectedVariante Is Nothing Or SelectedModificacion Is Nothing Then Return
            If SelectedSimulacion Is Nothing Then
                ' Deber venir desde proyecto -> Hay que crer la simulacion principal
                If SelectedVariante.SimulacionList.Any = False Then
                    SelectedVariante.SimulacionList.Add(New Simulacion)
                End If
                SelectedSimulacion = SelectedVariante.SimulacionList.FirstOrDefault
                RaisePropertyChanged("SelectedSimulacion")
            End If
            SelectedSimulacion.AnyadirModificacion(SelectedModificacion)
        End Sub

        ''' <summary>
        ''' The command parameter is the simulation modification to remove; the selection then moves
        ''' to the first one left, or Nothing.
        ''' </summary>
        Private Sub BorrarModificacion(param As Object)
            Dim tmp As Modificacion = TryCast(param, Modificacion)
            If SelectedVariante Is Nothing Or tmp Is Nothing Then Return
            SelectedSimulacion.BorrarModificacion(tmp)
            SelectedSimulaModificacion = SelectedSimulacion.ModificacionesList.FirstOrDefault
        End Sub

        ''' <summary>
        ''' The new simulation goes to the end of the list, so LastOrDefault selects the one just
        ''' added.
        ''' </summary>
        Private Sub AddSimulacion(param As Object)
            If SelectedVariante Is Nothing Then Return
            Dim simu As New Simulacion() With {
                .Titulo = "Nueva simulación"
            }
            SelectedVariante.SimulacionList.Add(simu)
            SelectedSimulacion = SelectedVariante.SimulacionList.LastOrDefault
        End Sub

        ''' <summary>
        ''' The command parameter is the simulation to remove; selection falls back to the first
        ''' remaining simulation of the variant, or Nothing when none is left.
        ''' </summary>
        Private Sub BorrarSimulacion(param As Object)
            Dim tmp As Models.Simulacion = TryCast(param, Models.Simulacion)
            If SelectedVariante Is Nothing Or tmp Is Nothing Then Return
            SelectedVariante.SimulacionList.Remove(tmp)
            SelectedSimulacion = SelectedVariante.SimulacionList.FirstOrDefault
        End Sub

#End Region

        ''' <summary>
        ''' Hides every side panel and raises each change so the view updates them together.
        ''' </summary>
        Private Sub DesactivaVisibilidades()
            VisibilityModificaciones = False
            VisibilitySimulaciones = False
            VisibilityVariantes = False
            VisibilityEditarVariante = False
            VisibilityEliminarSimulacion = False
            RaisePropertyChanged("VisibilityModificaciones")
            RaisePropertyChanged("VisibilitySimulaciones")
            RaisePropertyChanged("VisibilityVariantes")
            RaisePropertyChanged("VisibilityEditarVariante")
            RaisePropertyChanged("VisibilityEliminarSimulacion")
        End Sub

        ''' <summary>
        ''' Returns to the modification panel and refreshes the title, since the variant's title may
        ''' have been edited.
        ''' </summary>
        Private Sub AceptarVariante(param As Object)
            DesactivaVisibilidades()
            VisibilityModificaciones = True
            RaisePropertyChanged("VisibilityModificaciones")
            RaisePropertyChanged("TituloVentana")
        End Sub

#End Region

#Region "Comandos"

#Region "Activar"

        ''' <summary>
        ''' Shared CanExecute for every command, so all of them stay enabled; the handlers do their
        ''' own checks.
        ''' </summary>
        Private Function BotonActivo(param As Object) As Boolean
            Return True
        End Function
#End Region

        ''' <summary>
        ''' Each command pairs a private RelayCommand built once with a read-only property the view
        ''' binds to.
        ''' </summary>
        Private ReadOnly _OpenProjectCommand As ICommand = New RelayCommand(Of Object)(AddressOf OpenProject, AddressOf BotonActivo)

        Public ReadOnly Property OpenProjectCommand As ICommand
            Get
                Return _OpenProjectCommand
            End Get
        End Property

        Private Sub OpenProject(param As Object)
            ' An empty command string makes IniciaProyecto ask for a file instead of reading
            ' commands.
            IniciaProyecto(String.Empty)
        End Sub

        Private ReadOnly _GuardarProjectCommand As ICommand = New RelayCommand(Of Object)(AddressOf GuardarProject, AddressOf BotonActivo)

        Public ReadOnly Property GuardarProjectCommand() As ICommand
            Get
                Return _GuardarProjectCommand
            End Get
        End Property

        ''' <summary>
        ''' After a successful save the backup is refreshed, so discarding on close later reverts
        ''' only to this point.
        ''' </summary>
        Private Sub GuardarProject(param As Object)
            If GuardaBdaDatosPlayer() Then
                File.Copy(_msArchProy, _msArchProy + ".bak", True)
                MostrarMensaje("Proyecto guardado correctamente", New EventArgs())
            Else
                MostrarMensaje("El proyecto no se ha podido guardar", New EventArgs())
            End If
        End Sub

        ''' <summary>
        ''' Wrapped in a lambda because Calcular has an extra optional parameter; the button always
        ''' passes the default, so it never exits the process.
        ''' </summary>
        Private ReadOnly _CalcularCommand As ICommand = New RelayCommand(Of Object)(Sub(param) Calcular(param), AddressOf BotonActivo)

        Public ReadOnly Property CalcularCommand() As ICommand
            Get
                Return _CalcularCommand
            End Get
        End Property

        Private ReadOnly _ResultadosCommand As ICommand = New RelayCommand(Of Object)(AddressOf Resultados, AddressOf BotonActivo)

        Public ReadOnly Property ResultadosCommand() As ICommand
            Get
                Return _ResultadosCommand
            End Get
        End Property

        Private ReadOnly _RefrescarTopoCommand As ICommand = New RelayCommand(Of Object)(AddressOf RefrescarTopo, AddressOf BotonActivo)

        Public ReadOnly Property RefrescarTopoCommand() As ICommand
            Get
                Return _RefrescarTopoCommand
            End Get
        End Property


#Region "Grupo de comandos Define..."

        Private ReadOnly _EditarVarianteCommand As ICommand = New RelayCommand(Of Object)(AddressOf EditarVariante, AddressOf BotonActivo)

        Public ReadOnly Property EditarVarianteCommand() As ICommand
            Get
                Return _EditarVarianteCommand
            End Get
        End Property

        Private ReadOnly _SeleccionarSimulacionCommand As ICommand = New RelayCommand(Of Object)(AddressOf SeleccionarSimulacion, AddressOf BotonActivo)

        Public ReadOnly Property SeleccionarSimulacionCommand() As ICommand
            Get
                Return _SeleccionarSimulacionCommand
            End Get
        End Property

        Private ReadOnly _EliminarSimulacionCommand As ICommand = New RelayCommand(Of Object)(AddressOf EliminarSimulacion, AddressOf BotonActivo)

        Public ReadOnly Property EliminarSimulacionCommand() As ICommand
            Get
                Return _EliminarSimulacionCommand
            End Get
        End Property

        Private ReadOnly _AgregarModificacionCommand As ICommand = New RelayCommand(Of Object)(AddressOf AgregarModificacion, AddressOf BotonActivo)

        Public ReadOnly Property AgregarModificacionCommand() As ICommand
            Get
                Return _AgregarModificacionCommand
            End Get
        End Property

        Private ReadOnly _BorrarModificacionCommand As ICommand = New RelayCommand(Of Object)(AddressOf BorrarModificacion, AddressOf BotonActivo)

        Public ReadOnly Property BorrarModificacionCommand() As ICommand
            Get
                Return _BorrarModificacionCommand
            End Get
        End Property

        Private ReadOnly _AddSimulacionCommand As ICommand = New RelayCommand(Of Object)(AddressOf AddSimulacion, AddressOf BotonActivo)

        Public ReadOnly Property AddSimulacionCommand() As ICommand
            Get
                Return _AddSimulacionCommand
            End Get
        End Property

        Private ReadOnly _BorrarSimulacionCommand As ICommand = New RelayCommand(Of Object)(AddressOf BorrarSimulacion, AddressOf BotonActivo)

        Public ReadOnly Property BorrarSimulacionCommand() As ICommand
            Get
                Return _BorrarSimulacionCommand
            End Get
        End Property


        Private ReadOnly _AceptarVarianteCommand As ICommand = New RelayCommand(Of Object)(AddressOf AceptarVariante, AddressOf BotonActivo)

        Public ReadOnly Property AceptarVarianteCommand() As ICommand
            Get
                Return _AceptarVarianteCommand
            End Get
        End Property

#End Region

#End Region

    End Class
End Namespace
