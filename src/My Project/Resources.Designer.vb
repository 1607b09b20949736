Namespace My.Resources
    ''' <summary>
    ''' The program's texts, read from Resources.resx in the current UI culture.
    ''' </summary>
    <HideModuleName()>
    Friend Module Resources
        Private _resourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If _resourceManager Is Nothing Then _resourceManager = New Global.System.Resources.ResourceManager("AqtPlayer.Resources", GetType(Resources).Assembly)
                Return _resourceManager
            End Get
        End Property

        Friend Property Culture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property html As String
            Get
                Return ResourceManager.GetString("html", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgNoRuta As String
            Get
                Return ResourceManager.GetString("msgNoRuta", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgEscenarioTrabajoBorrado As String
            Get
                Return ResourceManager.GetString("msgEscenarioTrabajoBorrado", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgGenerandoDatosAporta As String
            Get
                Return ResourceManager.GetString("msgGenerandoDatosAporta", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgAccionDesconocida As String
            Get
                Return ResourceManager.GetString("msgAccionDesconocida", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgActualizandoAporta As String
            Get
                Return ResourceManager.GetString("msgActualizandoAporta", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgActualizandoTipoAporta As String
            Get
                Return ResourceManager.GetString("msgActualizandoTipoAporta", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgCalculando As String
            Get
                Return ResourceManager.GetString("msgCalculando", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgEditandoAportaciones As String
            Get
                Return ResourceManager.GetString("msgEditandoAportaciones", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgEditandoDemandas As String
            Get
                Return ResourceManager.GetString("msgEditandoDemandas", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgEscribiendoSimges As String
            Get
                Return ResourceManager.GetString("msgEscribiendoSimges", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgFinProceso As String
            Get
                Return ResourceManager.GetString("msgFinProceso", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgInicioEdicionDatos As String
            Get
                Return ResourceManager.GetString("msgInicioEdicionDatos", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgInicioProceso As String
            Get
                Return ResourceManager.GetString("msgInicioProceso", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgLanzaminetoModulos As String
            Get
                Return ResourceManager.GetString("msgLanzaminetoModulos", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgLeyendoAportaBaseDatos As String
            Get
                Return ResourceManager.GetString("msgLeyendoAportaBaseDatos", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgLeyendoArchAporta As String
            Get
                Return ResourceManager.GetString("msgLeyendoArchAporta", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgLicenciaValida As String
            Get
                Return ResourceManager.GetString("msgLicenciaValida", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgObteniendoElementosAportacion As String
            Get
                Return ResourceManager.GetString("msgObteniendoElementosAportacion", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgRealizandoCambiosAporta As String
            Get
                Return ResourceManager.GetString("msgRealizandoCambiosAporta", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgSeleccionadoCambios As String
            Get
                Return ResourceManager.GetString("msgSeleccionadoCambios", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgTipoAportaciones As String
            Get
                Return ResourceManager.GetString("msgTipoAportaciones", Culture)
            End Get
        End Property

        Friend ReadOnly Property errorCalculandoAccion As String
            Get
                Return ResourceManager.GetString("errorCalculandoAccion", Culture)
            End Get
        End Property

        Friend ReadOnly Property errorCaluclandoSimulacion As String
            Get
                Return ResourceManager.GetString("errorCaluclandoSimulacion", Culture)
            End Get
        End Property

        Friend ReadOnly Property errorCargandoResultados As String
            Get
                Return ResourceManager.GetString("errorCargandoResultados", Culture)
            End Get
        End Property

        Friend ReadOnly Property errorDameComandos As String
            Get
                Return ResourceManager.GetString("errorDameComandos", Culture)
            End Get
        End Property

        Friend ReadOnly Property errorDemanda As String
            Get
                Return ResourceManager.GetString("errorDemanda", Culture)
            End Get
        End Property

        Friend ReadOnly Property errorEscribiendoResultados As String
            Get
                Return ResourceManager.GetString("errorEscribiendoResultados", Culture)
            End Get
        End Property

        Friend ReadOnly Property errorLeyendoArchivo As String
            Get
                Return ResourceManager.GetString("errorLeyendoArchivo", Culture)
            End Get
        End Property

        Friend ReadOnly Property errorLeyendoResultados As String
            Get
                Return ResourceManager.GetString("errorLeyendoResultados", Culture)
            End Get
        End Property

        Friend ReadOnly Property errorNoAquatool As String
            Get
                Return ResourceManager.GetString("errorNoAquatool", Culture)
            End Get
        End Property

        Friend ReadOnly Property errorNoExisteAporta As String
            Get
                Return ResourceManager.GetString("errorNoExisteAporta", Culture)
            End Get
        End Property

        Friend ReadOnly Property errorNoInfoLicencia As String
            Get
                Return ResourceManager.GetString("errorNoInfoLicencia", Culture)
            End Get
        End Property

        Friend ReadOnly Property errorRecuperandoResultados As String
            Get
                Return ResourceManager.GetString("errorRecuperandoResultados", Culture)
            End Get
        End Property

        Friend ReadOnly Property errorSimulandoBase As String
            Get
                Return ResourceManager.GetString("errorSimulandoBase", Culture)
            End Get
        End Property

        Friend ReadOnly Property errorToma As String
            Get
                Return ResourceManager.GetString("errorToma", Culture)
            End Get
        End Property

    End Module
End Namespace
