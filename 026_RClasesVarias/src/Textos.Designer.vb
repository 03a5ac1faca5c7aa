'------------------------------------------------------------------------------
' Strongly typed access to Textos.resx (written with the resource file; keep both in step).
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Textos

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("R.ClasesVarias.Textos", GetType(Textos).Assembly)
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

        Friend ReadOnly Property AmenazaParaTemporalidadInexistente() As String
            Get
                Return ResourceManager.GetString("AmenazaParaTemporalidadInexistente", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Avance_() As String
            Get
                Return ResourceManager.GetString("Avance_", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CampoObligatorio_X_estaVacio() As String
            Get
                Return ResourceManager.GetString("CampoObligatorio_X_estaVacio", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Clase_() As String
            Get
                Return ResourceManager.GetString("Clase_", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CumuloSinTablasEnRamo() As String
            Get
                Return ResourceManager.GetString("CumuloSinTablasEnRamo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CumuloSinValor() As String
            Get
                Return ResourceManager.GetString("CumuloSinValor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ElCampoObligatorioEstaVacio() As String
            Get
                Return ResourceManager.GetString("ElCampoObligatorioEstaVacio", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ElCampoSolicitado_X_NoExiste() As String
            Get
                Return ResourceManager.GetString("ElCampoSolicitado_X_NoExiste", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ElCampoobligatorio_X_EstaVacio() As String
            Get
                Return ResourceManager.GetString("ElCampoobligatorio_X_EstaVacio", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ElDirectorioParaModHidroNoExiste() As String
            Get
                Return ResourceManager.GetString("ElDirectorioParaModHidroNoExiste", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ElParametro_X_NoTieneValor() As String
            Get
                Return ResourceManager.GetString("ElParametro_X_NoTieneValor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ElRamoNoCoincide() As String
            Get
                Return ResourceManager.GetString("ElRamoNoCoincide", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ElRegistroEsNothing() As String
            Get
                Return ResourceManager.GetString("ElRegistroEsNothing", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorArchivoShpCS() As String
            Get
                Return ResourceManager.GetString("ErrorArchivoShpCS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorEnDato_X() As String
            Get
                Return ResourceManager.GetString("ErrorEnDato_X", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorEnFuncion_X() As String
            Get
                Return ResourceManager.GetString("ErrorEnFuncion_X", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorInterno_() As String
            Get
                Return ResourceManager.GetString("ErrorInterno_", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErroresAgregarTemporalidad_() As String
            Get
                Return ResourceManager.GetString("ErroresAgregarTemporalidad_", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErroresCreacionModelo_X_de_Y() As String
            Get
                Return ResourceManager.GetString("ErroresCreacionModelo_X_de_Y", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErroresCreacionParametrosCampos() As String
            Get
                Return ResourceManager.GetString("ErroresCreacionParametrosCampos", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErroresInicializacionPais() As String
            Get
                Return ResourceManager.GetString("ErroresInicializacionPais", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErroresInstanciarClaseVul() As String
            Get
                Return ResourceManager.GetString("ErroresInstanciarClaseVul", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FrecuenciaParaTemporalidadInexistente() As String
            Get
                Return ResourceManager.GetString("FrecuenciaParaTemporalidadInexistente", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FuncVulNoExiste() As String
            Get
                Return ResourceManager.GetString("FuncVulNoExiste", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ImposibleLocalizarInmueble() As String
            Get
                Return ResourceManager.GetString("ImposibleLocalizarInmueble", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IntentoAgregarParametro_X_QueNoExiste() As String
            Get
                Return ResourceManager.GetString("IntentoAgregarParametro_X_QueNoExiste", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LaClaseVul_X_esParaUnPais_02() As String
            Get
                Return ResourceManager.GetString("LaClaseVul_X_esParaUnPais_02", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LaClaseVul_X_esParaUnPais_03() As String
            Get
                Return ResourceManager.GetString("LaClaseVul_X_esParaUnPais_03", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LaFechaInicioVigenciaAnteriorFechaCorte() As String
            Get
                Return ResourceManager.GetString("LaFechaInicioVigenciaAnteriorFechaCorte", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LaFechaInicioVigenciaPosteriorFechaCorte() As String
            Get
                Return ResourceManager.GetString("LaFechaInicioVigenciaPosteriorFechaCorte", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Longitud_() As String
            Get
                Return ResourceManager.GetString("Longitud_", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoEsPosibleLocalizarInmueble() As String
            Get
                Return ResourceManager.GetString("NoEsPosibleLocalizarInmueble", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoEstaAutorizadoPais() As String
            Get
                Return ResourceManager.GetString("NoEstaAutorizadoPais", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoExisteArchivo() As String
            Get
                Return ResourceManager.GetString("NoExisteArchivo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoExisteArchivoAmenaza() As String
            Get
                Return ResourceManager.GetString("NoExisteArchivoAmenaza", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoSeHanDadoCoordenadasErr() As String
            Get
                Return ResourceManager.GetString("NoSeHanDadoCoordenadasErr", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoSeHanDadoCoordenadasErr02() As String
            Get
                Return ResourceManager.GetString("NoSeHanDadoCoordenadasErr02", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NombreParaTemporalidadInexistente() As String
            Get
                Return ResourceManager.GetString("NombreParaTemporalidadInexistente", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Propiedad_() As String
            Get
                Return ResourceManager.GetString("Propiedad_", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SeHaSolicitadoZonaAgrupacionModelo_X() As String
            Get
                Return ResourceManager.GetString("SeHaSolicitadoZonaAgrupacionModelo_X", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SeHaTratadoAgregarClaseVulYaExistente() As String
            Get
                Return ResourceManager.GetString("SeHaTratadoAgregarClaseVulYaExistente", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SeHaTratadoAgregarES() As String
            Get
                Return ResourceManager.GetString("SeHaTratadoAgregarES", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SeHaTratadoAgregarTemporalidad_X_UnaAmenazaNoComp() As String
            Get
                Return ResourceManager.GetString("SeHaTratadoAgregarTemporalidad_X_UnaAmenazaNoComp", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SinRegistrosCondicion_X() As String
            Get
                Return ResourceManager.GetString("SinRegistrosCondicion_X", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SolicitadoPaisClaveNoExiste() As String
            Get
                Return ResourceManager.GetString("SolicitadoPaisClaveNoExiste", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TratadoAgregarAmenazaInexistente() As String
            Get
                Return ResourceManager.GetString("TratadoAgregarAmenazaInexistente", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ValorInvalidoParametro_X_SeUsaraDefault() As String
            Get
                Return ResourceManager.GetString("ValorInvalidoParametro_X_SeUsaraDefault", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ValoresPosibles_() As String
            Get
                Return ResourceManager.GetString("ValoresPosibles_", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
