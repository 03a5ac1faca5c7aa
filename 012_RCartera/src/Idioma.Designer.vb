'------------------------------------------------------------------------------
' Strongly typed access to Idioma.resx (written with the resource file; keep both in step).
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Idioma

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("R.Cartera.Idioma", GetType(Idioma).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property AdverEnElRegistro() As String
            Get
                Return ResourceManager.GetString("AdverEnElRegistro", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Advertencias_() As String
            Get
                Return ResourceManager.GetString("Advertencias_", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ArchivoNoExiste() As String
            Get
                Return ResourceManager.GetString("ArchivoNoExiste", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CampoNoVacio() As String
            Get
                Return ResourceManager.GetString("CampoNoVacio", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CargandoColectivas() As String
            Get
                Return ResourceManager.GetString("CargandoColectivas", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CargandoCumulosPoliza() As String
            Get
                Return ResourceManager.GetString("CargandoCumulosPoliza", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CargandoIndependientes() As String
            Get
                Return ResourceManager.GetString("CargandoIndependientes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CargandoPolizas() As String
            Get
                Return ResourceManager.GetString("CargandoPolizas", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CargandoPolizasCumulos() As String
            Get
                Return ResourceManager.GetString("CargandoPolizasCumulos", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CargandoRiesgosNoValuables() As String
            Get
                Return ResourceManager.GetString("CargandoRiesgosNoValuables", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CarteraColectiva() As String
            Get
                Return ResourceManager.GetString("CarteraColectiva", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CarteraCumulos() As String
            Get
                Return ResourceManager.GetString("CarteraCumulos", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CarteraIndependiente() As String
            Get
                Return ResourceManager.GetString("CarteraIndependiente", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CarteraRiesgosNoValuables() As String
            Get
                Return ResourceManager.GetString("CarteraRiesgosNoValuables", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CoaseguroNoNulo() As String
            Get
                Return ResourceManager.GetString("CoaseguroNoNulo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnasVacias() As String
            Get
                Return ResourceManager.GetString("ColumnasVacias", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CoordenadasNulas() As String
            Get
                Return ResourceManager.GetString("CoordenadasNulas", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ElRegistroNoEstaDentroModelosAutorizados() As String
            Get
                Return ResourceManager.GetString("ElRegistroNoEstaDentroModelosAutorizados", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorCampo() As String
            Get
                Return ResourceManager.GetString("ErrorCampo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorCampoTbCum() As String
            Get
                Return ResourceManager.GetString("ErrorCampoTbCum", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorCampoTbNoVal() As String
            Get
                Return ResourceManager.GetString("ErrorCampoTbNoVal", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorEnElCumulo() As String
            Get
                Return ResourceManager.GetString("ErrorEnElCumulo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorEnElRegistro() As String
            Get
                Return ResourceManager.GetString("ErrorEnElRegistro", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Errores_() As String
            Get
                Return ResourceManager.GetString("Errores_", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EscribiendoArchivoErrores() As String
            Get
                Return ResourceManager.GetString("EscribiendoArchivoErrores", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EstaPolizaAgrupadaContieneMenos2Capas() As String
            Get
                Return ResourceManager.GetString("EstaPolizaAgrupadaContieneMenos2Capas", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EvaluarVulnerabilidadAmenazaInexistente() As String
            Get
                Return ResourceManager.GetString("EvaluarVulnerabilidadAmenazaInexistente", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LaColumnaXdebeSerTipoY() As String
            Get
                Return ResourceManager.GetString("LaColumnaXdebeSerTipoY", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LaColumnaXdebeSerTipoY1() As String
            Get
                Return ResourceManager.GetString("LaColumnaXdebeSerTipoY1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LaColumnaXdebeSerTipoY2() As String
            Get
                Return ResourceManager.GetString("LaColumnaXdebeSerTipoY2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LaPolizaAgrupadaTieneMenosCapas() As String
            Get
                Return ResourceManager.GetString("LaPolizaAgrupadaTieneMenosCapas", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LaPolizaNoHaEntradoEnVigor() As String
            Get
                Return ResourceManager.GetString("LaPolizaNoHaEntradoEnVigor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LaPolizaYaNoEstaVigente() As String
            Get
                Return ResourceManager.GetString("LaPolizaYaNoEstaVigente", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoCampoReserva() As String
            Get
                Return ResourceManager.GetString("NoCampoReserva", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoEsPosibleGenerarEdificiosCumulo() As String
            Get
                Return ResourceManager.GetString("NoEsPosibleGenerarEdificiosCumulo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoExisteCampo_X_Tabla() As String
            Get
                Return ResourceManager.GetString("NoExisteCampo_X_Tabla", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoExisteCampo_X_TablaCumulos() As String
            Get
                Return ResourceManager.GetString("NoExisteCampo_X_TablaCumulos", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoSeReconoceElTipoDePoliza() As String
            Get
                Return ResourceManager.GetString("NoSeReconoceElTipoDePoliza", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NumPoliza() As String
            Get
                Return ResourceManager.GetString("NumPoliza", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PolizaN() As String
            Get
                Return ResourceManager.GetString("PolizaN", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PolizasColectivas() As String
            Get
                Return ResourceManager.GetString("PolizasColectivas", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PolizasCumulos_() As String
            Get
                Return ResourceManager.GetString("PolizasCumulos_", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PolizasIndependientes_() As String
            Get
                Return ResourceManager.GetString("PolizasIndependientes_", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PolizasRiesgosNoValuables() As String
            Get
                Return ResourceManager.GetString("PolizasRiesgosNoValuables", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RegistrosAdvertencia() As String
            Get
                Return ResourceManager.GetString("RegistrosAdvertencia", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RegistrosColectivosCargados() As String
            Get
                Return ResourceManager.GetString("RegistrosColectivosCargados", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RegistrosConErrores() As String
            Get
                Return ResourceManager.GetString("RegistrosConErrores", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RegistrosIndependientesCargados() As String
            Get
                Return ResourceManager.GetString("RegistrosIndependientesCargados", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RegistrosNdeM() As String
            Get
                Return ResourceManager.GetString("RegistrosNdeM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RegistrosRiesgoNoValuablesCargados() As String
            Get
                Return ResourceManager.GetString("RegistrosRiesgoNoValuablesCargados", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RetencionNoNula() As String
            Get
                Return ResourceManager.GetString("RetencionNoNula", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SeTratoLeerEdificioInexistente() As String
            Get
                Return ResourceManager.GetString("SeTratoLeerEdificioInexistente", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SumaAsegMayorValAseg() As String
            Get
                Return ResourceManager.GetString("SumaAsegMayorValAseg", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TipoParametroInternoNoContemplado() As String
            Get
                Return ResourceManager.GetString("TipoParametroInternoNoContemplado", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TotalAdvertencias() As String
            Get
                Return ResourceManager.GetString("TotalAdvertencias", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TotalErrores() As String
            Get
                Return ResourceManager.GetString("TotalErrores", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TotalRegistros() As String
            Get
                Return ResourceManager.GetString("TotalRegistros", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
