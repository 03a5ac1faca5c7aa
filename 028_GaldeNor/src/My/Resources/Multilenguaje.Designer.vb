Option Strict On
Option Explicit On


Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class Multilenguaje

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("GaldeNor.Multilenguaje", GetType(Multilenguaje).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property A() As String
            Get
                Return ResourceManager.GetString("A", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property A_D_V_E_R_T_E_N_C_I_A_S() As String
            Get
                Return ResourceManager.GetString("A_D_V_E_R_T_E_N_C_I_A_S", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Abrir() As String
            Get
                Return ResourceManager.GetString("Abrir", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AbrirProyectoResultados() As String
            Get
                Return ResourceManager.GetString("AbrirProyectoResultados", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActuNecesarioCerrarPrograma() As String
            Get
                Return ResourceManager.GetString("ActuNecesarioCerrarPrograma", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Advertencia() As String
            Get
                Return ResourceManager.GetString("Advertencia", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Advertencias() As String
            Get
                Return ResourceManager.GetString("Advertencias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Agrupadas() As String
            Get
                Return ResourceManager.GetString("Agrupadas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Al_Millar() As String
            Get
                Return ResourceManager.GetString("Al_Millar", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AlCambiarLaFechaCorteSeBorraranLosResultados() As String
            Get
                Return ResourceManager.GetString("AlCambiarLaFechaCorteSeBorraranLosResultados", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AlMillar() As String
            Get
                Return ResourceManager.GetString("AlMillar", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Altitud() As String
            Get
                Return ResourceManager.GetString("Altitud", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AnalisisRealizadoConElSistema() As String
            Get
                Return ResourceManager.GetString("AnalisisRealizadoConElSistema", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivoDeErrores() As String
            Get
                Return ResourceManager.GetString("ArchivoDeErrores", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivoFuentesGrounUp() As String
            Get
                Return ResourceManager.GetString("ArchivoFuentesGrounUp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivoFuentesRetenido() As String
            Get
                Return ResourceManager.GetString("ArchivoFuentesRetenido", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivoFuentesTotal() As String
            Get
                Return ResourceManager.GetString("ArchivoFuentesTotal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivoNoleido() As String
            Get
                Return ResourceManager.GetString("ArchivoNoleido", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivoPricingRetenido() As String
            Get
                Return ResourceManager.GetString("ArchivoPricingRetenido", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivoPricingTotal() As String
            Get
                Return ResourceManager.GetString("ArchivoPricingTotal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivoRep() As String
            Get
                Return ResourceManager.GetString("ArchivoRep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivoReporteador() As String
            Get
                Return ResourceManager.GetString("ArchivoReporteador", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivosACCDB() As String
            Get
                Return ResourceManager.GetString("ArchivosACCDB", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivosCOL() As String
            Get
                Return ResourceManager.GetString("ArchivosCOL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivoSeleccionadoIncorrecto() As String
            Get
                Return ResourceManager.GetString("ArchivoSeleccionadoIncorrecto", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivosESH() As String
            Get
                Return ResourceManager.GetString("ArchivosESH", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivosESI() As String
            Get
                Return ResourceManager.GetString("ArchivosESI", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivosEST() As String
            Get
                Return ResourceManager.GetString("ArchivosEST", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivosFuentes() As String
            Get
                Return ResourceManager.GetString("ArchivosFuentes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivosIND() As String
            Get
                Return ResourceManager.GetString("ArchivosIND", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivosMDB() As String
            Get
                Return ResourceManager.GetString("ArchivosMDB", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivosRecientesDeCarterasXCumulos() As String
            Get
                Return ResourceManager.GetString("ArchivosRecientesDeCarterasXCumulos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivosSalida() As String
            Get
                Return ResourceManager.GetString("ArchivosSalida", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivosTodos() As String
            Get
                Return ResourceManager.GetString("ArchivosTodos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArchivoTemporal() As String
            Get
                Return ResourceManager.GetString("ArchivoTemporal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AvanceArchivoActual() As String
            Get
                Return ResourceManager.GetString("AvanceArchivoActual", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AvisosWELTEZO() As String
            Get
                Return ResourceManager.GetString("AvisosWELTEZO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AZOTEA() As String
            Get
                Return ResourceManager.GetString("AZOTEA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BaseDeDatos() As String
            Get
                Return ResourceManager.GetString("BaseDeDatos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Calcular() As String
            Get
                Return ResourceManager.GetString("Calcular", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Campo() As String
            Get
                Return ResourceManager.GetString("Campo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CampoDebeSerVacio() As String
            Get
                Return ResourceManager.GetString("CampoDebeSerVacio", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CampoEstaVacio() As String
            Get
                Return ResourceManager.GetString("CampoEstaVacio", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CampoNoExiste() As String
            Get
                Return ResourceManager.GetString("CampoNoExiste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CamposImprimirArchivoResultados() As String
            Get
                Return ResourceManager.GetString("CamposImprimirArchivoResultados", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Capa() As String
            Get
                Return ResourceManager.GetString("Capa", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Capas() As String
            Get
                Return ResourceManager.GetString("Capas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CapasXL() As String
            Get
                Return ResourceManager.GetString("CapasXL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Caracteres() As String
            Get
                Return ResourceManager.GetString("Caracteres", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CargandoArchivosDeTopografia() As String
            Get
                Return ResourceManager.GetString("CargandoArchivosDeTopografia", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CargandoCarteraDe() As String
            Get
                Return ResourceManager.GetString("CargandoCarteraDe", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CargandoVariablesGlobales() As String
            Get
                Return ResourceManager.GetString("CargandoVariablesGlobales", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CarteraCorrectaSinErrores() As String
            Get
                Return ResourceManager.GetString("CarteraCorrectaSinErrores", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CarteraNoPuedeSerEvaluada() As String
            Get
                Return ResourceManager.GetString("CarteraNoPuedeSerEvaluada", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Carteras() As String
            Get
                Return ResourceManager.GetString("Carteras", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CarterasDeCumulos() As String
            Get
                Return ResourceManager.GetString("CarterasDeCumulos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CarteraSeGuardoCorrectamente() As String
            Get
                Return ResourceManager.GetString("CarteraSeGuardoCorrectamente", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CarteraTieneErrores() As String
            Get
                Return ResourceManager.GetString("CarteraTieneErrores", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Clave() As String
            Get
                Return ResourceManager.GetString("Clave", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CLAVE_ESTADO() As String
            Get
                Return ResourceManager.GetString("CLAVE_ESTADO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClaveError() As String
            Get
                Return ResourceManager.GetString("ClaveError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property COASEGURO() As String
            Get
                Return ResourceManager.GetString("COASEGURO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CODIGO_POSTAL() As String
            Get
                Return ResourceManager.GetString("CODIGO_POSTAL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Colectiva() As String
            Get
                Return ResourceManager.GetString("Colectiva", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Comercial() As String
            Get
                Return ResourceManager.GetString("Comercial", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ComuniqueseA() As String
            Get
                Return ResourceManager.GetString("ComuniqueseA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConFechaDeEvaluacion() As String
            Get
                Return ResourceManager.GetString("ConFechaDeEvaluacion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CONSEC_COASEGURO() As String
            Get
                Return ResourceManager.GetString("CONSEC_COASEGURO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CONSEC_DEDUCIBLE() As String
            Get
                Return ResourceManager.GetString("CONSEC_DEDUCIBLE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CONSEC_LIMITE_MAXIMO() As String
            Get
                Return ResourceManager.GetString("CONSEC_LIMITE_MAXIMO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CONSEC_PERIODO_COBERTURA() As String
            Get
                Return ResourceManager.GetString("CONSEC_PERIODO_COBERTURA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CONSEC_VALOR_ASEGURABLE() As String
            Get
                Return ResourceManager.GetString("CONSEC_VALOR_ASEGURABLE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Consecuenciales() As String
            Get
                Return ResourceManager.GetString("Consecuenciales", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CONT_COASEGURO() As String
            Get
                Return ResourceManager.GetString("CONT_COASEGURO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CONT_DEDUCIBLE() As String
            Get
                Return ResourceManager.GetString("CONT_DEDUCIBLE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CONT_VALOR_ASEGURABLE() As String
            Get
                Return ResourceManager.GetString("CONT_VALOR_ASEGURABLE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Contenidos() As String
            Get
                Return ResourceManager.GetString("Contenidos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Convenio() As String
            Get
                Return ResourceManager.GetString("Convenio", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CONVENIO_COASEGURO() As String
            Get
                Return ResourceManager.GetString("CONVENIO_COASEGURO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CONVENIO_DEDUCIBLE() As String
            Get
                Return ResourceManager.GetString("CONVENIO_DEDUCIBLE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CONVENIO_LIMITE_MAXIMO() As String
            Get
                Return ResourceManager.GetString("CONVENIO_LIMITE_MAXIMO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CONVENIO_VALOR_ASEGURABLE() As String
            Get
                Return ResourceManager.GetString("CONVENIO_VALOR_ASEGURABLE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CoordenadasNoEstanEstadoEspecificado() As String
            Get
                Return ResourceManager.GetString("CoordenadasNoEstanEstadoEspecificado", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CoordenadasNoEstanMexicoUtilizaCP() As String
            Get
                Return ResourceManager.GetString("CoordenadasNoEstanMexicoUtilizaCP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CoordenadasNoSeEncuentranMexYNoHayCP() As String
            Get
                Return ResourceManager.GetString("CoordenadasNoSeEncuentranMexYNoHayCP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Copyright() As String
            Get
                Return ResourceManager.GetString("Copyright", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CPIncorrecto() As String
            Get
                Return ResourceManager.GetString("CPIncorrecto", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CPNoExiste() As String
            Get
                Return ResourceManager.GetString("CPNoExiste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CPNoPerteneceMunicipioCosteroNoEsValidoComoPLMar() As String
            Get
                Return ResourceManager.GetString("CPNoPerteneceMunicipioCosteroNoEsValidoComoPLMar", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CPPerteneceAEstadoDiferente() As String
            Get
                Return ResourceManager.GetString("CPPerteneceAEstadoDiferente", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreandoCarteraVirtualParaElGiro() As String
            Get
                Return ResourceManager.GetString("CreandoCarteraVirtualParaElGiro", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreandoCarteraVirtualParaSuEvaluacion() As String
            Get
                Return ResourceManager.GetString("CreandoCarteraVirtualParaSuEvaluacion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DatosDeEntrada() As String
            Get
                Return ResourceManager.GetString("DatosDeEntrada", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DatosXL() As String
            Get
                Return ResourceManager.GetString("DatosXL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property De() As String
            Get
                Return ResourceManager.GetString("De", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DE5000() As String
            Get
                Return ResourceManager.GetString("DE5000", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DE5001() As String
            Get
                Return ResourceManager.GetString("DE5001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DebeSeleccionarRutaEscenario() As String
            Get
                Return ResourceManager.GetString("DebeSeleccionarRutaEscenario", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DebeVerificarEnLaBDQElCampoExista() As String
            Get
                Return ResourceManager.GetString("DebeVerificarEnLaBDQElCampoExista", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DebidoEsquemaReACapasNoCubrePML() As String
            Get
                Return ResourceManager.GetString("DebidoEsquemaReACapasNoCubrePML", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DebidoTIPO_PRIMER_RIESGOesXX() As String
            Get
                Return ResourceManager.GetString("DebidoTIPO_PRIMER_RIESGOesXX", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DebidoTIPO_PRIMER_RIESGOesXXNoSeTomaElValorXX() As String
            Get
                Return ResourceManager.GetString("DebidoTIPO_PRIMER_RIESGOesXXNoSeTomaElValorXX", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DebidoTIPO_PRIMER_RIESGOesXXSiTomaElValorXX() As String
            Get
                Return ResourceManager.GetString("DebidoTIPO_PRIMER_RIESGOesXXSiTomaElValorXX", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Deducible() As String
            Get
                Return ResourceManager.GetString("Deducible", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeducibleCoaseguroYTipoCambio() As String
            Get
                Return ResourceManager.GetString("DeducibleCoaseguroYTipoCambio", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DelEstado() As String
            Get
                Return ResourceManager.GetString("DelEstado", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DelPeligroDe() As String
            Get
                Return ResourceManager.GetString("DelPeligroDe", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DesarrolladoX() As String
            Get
                Return ResourceManager.GetString("DesarrolladoX", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Descripcion() As String
            Get
                Return ResourceManager.GetString("Descripcion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescripcionDelError() As String
            Get
                Return ResourceManager.GetString("DescripcionDelError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescripcionError() As String
            Get
                Return ResourceManager.GetString("DescripcionError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescripcionProducto() As String
            Get
                Return ResourceManager.GetString("DescripcionProducto", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescripcionProductoReaseguro() As String
            Get
                Return ResourceManager.GetString("DescripcionProductoReaseguro", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescripcionSinAcento() As String
            Get
                Return ResourceManager.GetString("DescripcionSinAcento", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeseaCancelarAccesoAlSistema() As String
            Get
                Return ResourceManager.GetString("DeseaCancelarAccesoAlSistema", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeseaCancelarVerificacionCartera() As String
            Get
                Return ResourceManager.GetString("DeseaCancelarVerificacionCartera", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeseaContinuar() As String
            Get
                Return ResourceManager.GetString("DeseaContinuar", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeseaGuardarLosCambiosEnLasTablas() As String
            Get
                Return ResourceManager.GetString("DeseaGuardarLosCambiosEnLasTablas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeseaHacerNuevaEvaluacion() As String
            Get
                Return ResourceManager.GetString("DeseaHacerNuevaEvaluacion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeseaSalirPrograma() As String
            Get
                Return ResourceManager.GetString("DeseaSalirPrograma", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DespuesDeXL() As String
            Get
                Return ResourceManager.GetString("DespuesDeXL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DispositivoSeguridadConectado() As String
            Get
                Return ResourceManager.GetString("DispositivoSeguridadConectado", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Doble() As String
            Get
                Return ResourceManager.GetString("Doble", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E_R_R_O_R_E_S() As String
            Get
                Return ResourceManager.GetString("E_R_R_O_R_E_S", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ElBotonResultados() As String
            Get
                Return ResourceManager.GetString("ElBotonResultados", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ElCampoNumeroPolizaEsPKYNoPuedeHaberRepetidos() As String
            Get
                Return ResourceManager.GetString("ElCampoNumeroPolizaEsPKYNoPuedeHaberRepetidos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ElementosMasDesfavorablesFamPML() As String
            Get
                Return ResourceManager.GetString("ElementosMasDesfavorablesFamPML", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ElLimiteEsDe() As String
            Get
                Return ResourceManager.GetString("ElLimiteEsDe", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ElLMDeEstaCapaDebeSerMenorQLaCapaSiguiente() As String
            Get
                Return ResourceManager.GetString("ElLMDeEstaCapaDebeSerMenorQLaCapaSiguiente", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ElLMDeEstaCapaDebeSerMenorQLaSumaValoresAsegurablesTB_Cartera() As String
            Get
                Return ResourceManager.GetString("ElLMDeEstaCapaDebeSerMenorQLaSumaValoresAsegurablesTB_Cartera", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ElNombre() As String
            Get
                Return ResourceManager.GetString("ElNombre", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ElNombreCorrectoDebeSer() As String
            Get
                Return ResourceManager.GetString("ElNombreCorrectoDebeSer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ElProcesoHaTerminado() As String
            Get
                Return ResourceManager.GetString("ElProcesoHaTerminado", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ElRegistroSeAgregoCorrectamente() As String
            Get
                Return ResourceManager.GetString("ElRegistroSeAgregoCorrectamente", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ElRegistroSeGuardoCorrectamente() As String
            Get
                Return ResourceManager.GetString("ElRegistroSeGuardoCorrectamente", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ELValorAsegurableNOPuedeSerMenorAlAsegurado() As String
            Get
                Return ResourceManager.GetString("ELValorAsegurableNOPuedeSerMenorAlAsegurado", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ElValorTipoCarteraFueraLimites() As String
            Get
                Return ResourceManager.GetString("ElValorTipoCarteraFueraLimites", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EnCarterasColectivasXX() As String
            Get
                Return ResourceManager.GetString("EnCarterasColectivasXX", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EnElRenglonQTieneNenorLM() As String
            Get
                Return ResourceManager.GetString("EnElRenglonQTieneNenorLM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EnPolizasAgrupadas() As String
            Get
                Return ResourceManager.GetString("EnPolizasAgrupadas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Entero() As String
            Get
                Return ResourceManager.GetString("Entero", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EnteroLargo() As String
            Get
                Return ResourceManager.GetString("EnteroLargo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EP() As String
            Get
                Return ResourceManager.GetString("EP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERNCVASEG() As String
            Get
                Return ResourceManager.GetString("ERNCVASEG", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERNCVASEGx() As String
            Get
                Return ResourceManager.GetString("ERNCVASEGx", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErroDeAsignacionDeEstado() As String
            Get
                Return ResourceManager.GetString("ErroDeAsignacionDeEstado", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error1() As String
            Get
                Return ResourceManager.GetString("Error1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorAbrirBD() As String
            Get
                Return ResourceManager.GetString("ErrorAbrirBD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorAlIntentarGuardarCartera() As String
            Get
                Return ResourceManager.GetString("ErrorAlIntentarGuardarCartera", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorAlIntentarLeerTBXXDebidoNoEsta() As String
            Get
                Return ResourceManager.GetString("ErrorAlIntentarLeerTBXXDebidoNoEsta", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorArchivoxsdNoSeEncontroEsquemaTablaComuniqueseConAdministrador() As String
            Get
                Return ResourceManager.GetString("ErrorArchivoxsdNoSeEncontroEsquemaTablaComuniqueseConAdministrador", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorDeCampoNulo() As String
            Get
                Return ResourceManager.GetString("ErrorDeCampoNulo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorDispositivoSeguridad01() As String
            Get
                Return ResourceManager.GetString("ErrorDispositivoSeguridad01", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorEnElCampoXX() As String
            Get
                Return ResourceManager.GetString("ErrorEnElCampoXX", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorEnElCampoXXDelRenglonYY() As String
            Get
                Return ResourceManager.GetString("ErrorEnElCampoXXDelRenglonYY", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorEnParametro_1() As String
            Get
                Return ResourceManager.GetString("ErrorEnParametro_1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Errores() As String
            Get
                Return ResourceManager.GetString("Errores", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorLeerArchivoRutaArchivoParametro6NoExiste() As String
            Get
                Return ResourceManager.GetString("ErrorLeerArchivoRutaArchivoParametro6NoExiste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorLeerArchivoRutaArchivoParametro7NoExiste() As String
            Get
                Return ResourceManager.GetString("ErrorLeerArchivoRutaArchivoParametro7NoExiste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorNumero() As String
            Get
                Return ResourceManager.GetString("ErrorNumero", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorNumeroParametrosSistemaRequiere7_8Parametros() As String
            Get
                Return ResourceManager.GetString("ErrorNumeroParametrosSistemaRequiere7_8Parametros", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorParametroX_LaRutaNoExiste() As String
            Get
                Return ResourceManager.GetString("ErrorParametroX_LaRutaNoExiste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorTipoDatoDebeSerEntero() As String
            Get
                Return ResourceManager.GetString("ErrorTipoDatoDebeSerEntero", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Escenario() As String
            Get
                Return ResourceManager.GetString("Escenario", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EscenariosHistoricos() As String
            Get
                Return ResourceManager.GetString("EscenariosHistoricos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EscribiendoArchivosDeResultados() As String
            Get
                Return ResourceManager.GetString("EscribiendoArchivosDeResultados", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EsIncorrectoElNombreCorrectoEs() As String
            Get
                Return ResourceManager.GetString("EsIncorrectoElNombreCorrectoEs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Estado() As String
            Get
                Return ResourceManager.GetString("Estado", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EstaPolizaNoTieneNingunRegistroEnTablaDondeEstanLas() As String
            Get
                Return ResourceManager.GetString("EstaPolizaNoTieneNingunRegistroEnTablaDondeEstanLas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EstaTablaEstaIncompletaLeFaltanColumnas() As String
            Get
                Return ResourceManager.GetString("EstaTablaEstaIncompletaLeFaltanColumnas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EvaluacionDelEscenario() As String
            Get
                Return ResourceManager.GetString("EvaluacionDelEscenario", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EvaluacionDelPeligroDe() As String
            Get
                Return ResourceManager.GetString("EvaluacionDelPeligroDe", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EvaluacionTerminada() As String
            Get
                Return ResourceManager.GetString("EvaluacionTerminada", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExistenDemasiadosErroresSoloSeImp100() As String
            Get
                Return ResourceManager.GetString("ExistenDemasiadosErroresSoloSeImp100", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExisteUnoMasRegistrosConErrores() As String
            Get
                Return ResourceManager.GetString("ExisteUnoMasRegistrosConErrores", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Exp() As String
            Get
                Return ResourceManager.GetString("Exp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Exportar() As String
            Get
                Return ResourceManager.GetString("Exportar", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FactExposición() As String
            Get
                Return ResourceManager.GetString("FactExposición", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FactorDeCambio() As String
            Get
                Return ResourceManager.GetString("FactorDeCambio", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FactRugosidad() As String
            Get
                Return ResourceManager.GetString("FactRugosidad", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FamiliaDeEventosCriticos() As String
            Get
                Return ResourceManager.GetString("FamiliaDeEventosCriticos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Fecha() As String
            Get
                Return ResourceManager.GetString("Fecha", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FECHA_FIN() As String
            Get
                Return ResourceManager.GetString("FECHA_FIN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FECHA_INICIO() As String
            Get
                Return ResourceManager.GetString("FECHA_INICIO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FechaDeCorte() As String
            Get
                Return ResourceManager.GetString("FechaDeCorte", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FECHAFIN() As String
            Get
                Return ResourceManager.GetString("FECHAFIN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FECHAINICIO() As String
            Get
                Return ResourceManager.GetString("FECHAINICIO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FinPeriodoPrueba() As String
            Get
                Return ResourceManager.GetString("FinPeriodoPrueba", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FKTBErrores() As String
            Get
                Return ResourceManager.GetString("FKTBErrores", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FORMA_CUBIERTA() As String
            Get
                Return ResourceManager.GetString("FORMA_CUBIERTA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Frec() As String
            Get
                Return ResourceManager.GetString("Frec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Global1() As String
            Get
                Return ResourceManager.GetString("Global1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GraficaXL() As String
            Get
                Return ResourceManager.GetString("GraficaXL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Granizo() As String
            Get
                Return ResourceManager.GetString("Granizo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Grupo() As String
            Get
                Return ResourceManager.GetString("Grupo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GuardarComo() As String
            Get
                Return ResourceManager.GetString("GuardarComo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Hipotecario() As String
            Get
                Return ResourceManager.GetString("Hipotecario", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Historicos() As String
            Get
                Return ResourceManager.GetString("Historicos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HoraFin() As String
            Get
                Return ResourceManager.GetString("HoraFin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HoraInicio() As String
            Get
                Return ResourceManager.GetString("HoraInicio", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Hoteles() As String
            Get
                Return ResourceManager.GetString("Hoteles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Huracan() As String
            Get
                Return ResourceManager.GetString("Huracan", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IndemnizableARetencion() As String
            Get
                Return ResourceManager.GetString("IndemnizableARetencion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Independiente() As String
            Get
                Return ResourceManager.GetString("Independiente", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Industrial() As String
            Get
                Return ResourceManager.GetString("Industrial", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IniciandoFunciones() As String
            Get
                Return ResourceManager.GetString("IniciandoFunciones", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IniciandoLaVerificacion() As String
            Get
                Return ResourceManager.GetString("IniciandoLaVerificacion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INM_COASEGURO() As String
            Get
                Return ResourceManager.GetString("INM_COASEGURO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INM_DEDUCIBLE() As String
            Get
                Return ResourceManager.GetString("INM_DEDUCIBLE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INM_VALOR_ASEGURABLE() As String
            Get
                Return ResourceManager.GetString("INM_VALOR_ASEGURABLE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Inmueble() As String
            Get
                Return ResourceManager.GetString("Inmueble", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InmuebleConAdvertencias() As String
            Get
                Return ResourceManager.GetString("InmuebleConAdvertencias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InmuebleConErrores() As String
            Get
                Return ResourceManager.GetString("InmuebleConErrores", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InmuebleLeido() As String
            Get
                Return ResourceManager.GetString("InmuebleLeido", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InmuebleNaveIndustrialConMasTresNiveles() As String
            Get
                Return ResourceManager.GetString("InmuebleNaveIndustrialConMasTresNiveles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InmueblesEnEvaluacion() As String
            Get
                Return ResourceManager.GetString("InmueblesEnEvaluacion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InmuebleSinErrores() As String
            Get
                Return ResourceManager.GetString("InmuebleSinErrores", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Inundacion() As String
            Get
                Return ResourceManager.GetString("Inundacion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IRRE_PLANTA() As String
            Get
                Return ResourceManager.GetString("IRRE_PLANTA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LaCarteraTiene_n_Tablas() As String
            Get
                Return ResourceManager.GetString("LaCarteraTiene_n_Tablas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LaPolizaHaSidoGuardada() As String
            Get
                Return ResourceManager.GetString("LaPolizaHaSidoGuardada", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Las() As String
            Get
                Return ResourceManager.GetString("Las", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LaTabla_n_FueSeleccionadaEval() As String
            Get
                Return ResourceManager.GetString("LaTabla_n_FueSeleccionadaEval", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LaTablaNoTiene49Reg32EestadosY17Costeros() As String
            Get
                Return ResourceManager.GetString("LaTablaNoTiene49Reg32EestadosY17Costeros", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LATITUD() As String
            Get
                Return ResourceManager.GetString("LATITUD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LblCFGREquired() As String
            Get
                Return ResourceManager.GetString("LblCFGREquired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LblInvalidCfg() As String
            Get
                Return ResourceManager.GetString("LblInvalidCfg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LicenciaACaducado() As String
            Get
                Return ResourceManager.GetString("LicenciaACaducado", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LimiteCombinado() As String
            Get
                Return ResourceManager.GetString("LimiteCombinado", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LimiteConbinadoMayorASumasAseguradas() As String
            Get
                Return ResourceManager.GetString("LimiteConbinadoMayorASumasAseguradas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LimiteGlobalExpresadoTB_Capas() As String
            Get
                Return ResourceManager.GetString("LimiteGlobalExpresadoTB_Capas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LimiteIgualVA() As String
            Get
                Return ResourceManager.GetString("LimiteIgualVA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LIMITEMAXIMO() As String
            Get
                Return ResourceManager.GetString("LIMITEMAXIMO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LineaAzulPorcentajeTotal() As String
            Get
                Return ResourceManager.GetString("LineaAzulPorcentajeTotal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LineaRojaPorcentajeRetención() As String
            Get
                Return ResourceManager.GetString("LineaRojaPorcentajeRetención", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LONGITUD() As String
            Get
                Return ResourceManager.GetString("LONGITUD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Longitude() As String
            Get
                Return ResourceManager.GetString("Longitude", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LosResultadosPuedenSerIncoherentes() As String
            Get
                Return ResourceManager.GetString("LosResultadosPuedenSerIncoherentes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MagnCatInt() As String
            Get
                Return ResourceManager.GetString("MagnCatInt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Marea() As String
            Get
                Return ResourceManager.GetString("Marea", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MONTO_PRIMER_RIESGO() As String
            Get
                Return ResourceManager.GetString("MONTO_PRIMER_RIESGO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MostrarResultadosPorcPrimasPML() As String
            Get
                Return ResourceManager.GetString("MostrarResultadosPorcPrimasPML", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Mover() As String
            Get
                Return ResourceManager.GetString("Mover", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Municipio() As String
            Get
                Return ResourceManager.GetString("Municipio", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MUROS_CONTENCION() As String
            Get
                Return ResourceManager.GetString("MUROS_CONTENCION", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property No_Registro() As String
            Get
                Return ResourceManager.GetString("No_Registro", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoEncontroArchivo() As String
            Get
                Return ResourceManager.GetString("NoEncontroArchivo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoExistePLMarEnDF() As String
            Get
                Return ResourceManager.GetString("NoExistePLMarEnDF", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoFuePosibleTerminarEvaluacion() As String
            Get
                Return ResourceManager.GetString("NoFuePosibleTerminarEvaluacion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoFuePosibleTerminarVerificacion() As String
            Get
                Return ResourceManager.GetString("NoFuePosibleTerminarVerificacion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoHayMPR() As String
            Get
                Return ResourceManager.GetString("NoHayMPR", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Nombre_Tabla() As String
            Get
                Return ResourceManager.GetString("Nombre_Tabla", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NombreArchivoIncorrecto() As String
            Get
                Return ResourceManager.GetString("NombreArchivoIncorrecto", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NombreCampo() As String
            Get
                Return ResourceManager.GetString("NombreCampo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NombreTabla() As String
            Get
                Return ResourceManager.GetString("NombreTabla", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NombreTablaError() As String
            Get
                Return ResourceManager.GetString("NombreTablaError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoPoliza() As String
            Get
                Return ResourceManager.GetString("NoPoliza", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoPuedeGuardarProyecto() As String
            Get
                Return ResourceManager.GetString("NoPuedeGuardarProyecto", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoPuedeGuardarProyectoArchSistema() As String
            Get
                Return ResourceManager.GetString("NoPuedeGuardarProyectoArchSistema", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoPuntoRegistro() As String
            Get
                Return ResourceManager.GetString("NoPuntoRegistro", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoSePudoAgregarElRegistro() As String
            Get
                Return ResourceManager.GetString("NoSePudoAgregarElRegistro", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoSePudoAsignarFechaCorte() As String
            Get
                Return ResourceManager.GetString("NoSePudoAsignarFechaCorte", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoSePudoCrearElRegistro() As String
            Get
                Return ResourceManager.GetString("NoSePudoCrearElRegistro", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoSeTomaValorPISO() As String
            Get
                Return ResourceManager.GetString("NoSeTomaValorPISO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NUM_PISOS() As String
            Get
                Return ResourceManager.GetString("NUM_PISOS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NUM_POLIZA() As String
            Get
                Return ResourceManager.GetString("NUM_POLIZA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NUM_REGISTRO() As String
            Get
                Return ResourceManager.GetString("NUM_REGISTRO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Numero() As String
            Get
                Return ResourceManager.GetString("Numero", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Numero_de_Poliza() As String
            Get
                Return ResourceManager.GetString("Numero_de_Poliza", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NUMEROCAPA() As String
            Get
                Return ResourceManager.GetString("NUMEROCAPA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NumeroDePoliza() As String
            Get
                Return ResourceManager.GetString("NumeroDePoliza", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NumeroDeRegistros() As String
            Get
                Return ResourceManager.GetString("NumeroDeRegistros", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NUMEROPOLIZA() As String
            Get
                Return ResourceManager.GetString("NUMEROPOLIZA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NumeroRegistro() As String
            Get
                Return ResourceManager.GetString("NumeroRegistro", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NumEscenario() As String
            Get
                Return ResourceManager.GetString("NumEscenario", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NumRegEliminado() As String
            Get
                Return ResourceManager.GetString("NumRegEliminado", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property O() As String
            Get
                Return ResourceManager.GetString("O", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OBJETOS_CERCA() As String
            Get
                Return ResourceManager.GetString("OBJETOS_CERCA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OTROS_FACHADA() As String
            Get
                Return ResourceManager.GetString("OTROS_FACHADA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property P_E_() As String
            Get
                Return ResourceManager.GetString("P_E_", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PE_millar() As String
            Get
                Return ResourceManager.GetString("PE_millar", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PE_Ret_mill() As String
            Get
                Return ResourceManager.GetString("PE_Ret_mill", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PE_Retenida_Pesos() As String
            Get
                Return ResourceManager.GetString("PE_Retenida_Pesos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Peligro() As String
            Get
                Return ResourceManager.GetString("Peligro", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Perd_Espe_Pesos() As String
            Get
                Return ResourceManager.GetString("Perd_Espe_Pesos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Perd_Retenida_Moneda() As String
            Get
                Return ResourceManager.GetString("Perd_Retenida_Moneda", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Perd_Retenida_Porcent() As String
            Get
                Return ResourceManager.GetString("Perd_Retenida_Porcent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Perd_Total_Moneda() As String
            Get
                Return ResourceManager.GetString("Perd_Total_Moneda", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Perd_Total_Porcent() As String
            Get
                Return ResourceManager.GetString("Perd_Total_Porcent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Perdida_Bruta() As String
            Get
                Return ResourceManager.GetString("Perdida_Bruta", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Perdida_Neta() As String
            Get
                Return ResourceManager.GetString("Perdida_Neta", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Perdida_Neta_Retenida() As String
            Get
                Return ResourceManager.GetString("Perdida_Neta_Retenida", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PerdidaBruta() As String
            Get
                Return ResourceManager.GetString("PerdidaBruta", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PerdidaCapa() As String
            Get
                Return ResourceManager.GetString("PerdidaCapa", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PerdidaEscenario() As String
            Get
                Return ResourceManager.GetString("PerdidaEscenario", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PerdidaEsperadaARetenciónXEscenario() As String
            Get
                Return ResourceManager.GetString("PerdidaEsperadaARetenciónXEscenario", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PerdidaEsperadaTotalXEscenario() As String
            Get
                Return ResourceManager.GetString("PerdidaEsperadaTotalXEscenario", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PerdidaNetaRetenida() As String
            Get
                Return ResourceManager.GetString("PerdidaNetaRetenida", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PerdidaNetaTotal() As String
            Get
                Return ResourceManager.GetString("PerdidaNetaTotal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Periodo_de_Retorno() As String
            Get
                Return ResourceManager.GetString("Periodo_de_Retorno", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PeriodoDeRetorno() As String
            Get
                Return ResourceManager.GetString("PeriodoDeRetorno", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PISO() As String
            Get
                Return ResourceManager.GetString("PISO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Pisos() As String
            Get
                Return ResourceManager.GetString("Pisos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PMLdespuesXL() As String
            Get
                Return ResourceManager.GetString("PMLdespuesXL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PMLDespuesXL__() As String
            Get
                Return ResourceManager.GetString("PMLDespuesXL__", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PMLdespuesXLMoneda() As String
            Get
                Return ResourceManager.GetString("PMLdespuesXLMoneda", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PMLRetencion__() As String
            Get
                Return ResourceManager.GetString("PMLRetencion__", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PMLRetenido() As String
            Get
                Return ResourceManager.GetString("PMLRetenido", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PMLRetenido_2() As String
            Get
                Return ResourceManager.GetString("PMLRetenido_2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PMLRetenidoConRespectoA() As String
            Get
                Return ResourceManager.GetString("PMLRetenidoConRespectoA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PolizaNoInicioVigencia() As String
            Get
                Return ResourceManager.GetString("PolizaNoInicioVigencia", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PolizasEntreSegundo() As String
            Get
                Return ResourceManager.GetString("PolizasEntreSegundo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PolizaSinValoresAsegurablesNoSeEvaluara() As String
            Get
                Return ResourceManager.GetString("PolizaSinValoresAsegurablesNoSeEvaluara", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PolizaTerminoVigencia() As String
            Get
                Return ResourceManager.GetString("PolizaTerminoVigencia", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Por() As String
            Get
                Return ResourceManager.GetString("Por", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PORCENTAJE_CRISTAL_FACHADAS() As String
            Get
                Return ResourceManager.GetString("PORCENTAJE_CRISTAL_FACHADAS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PORCENTAJE_DOMOS() As String
            Get
                Return ResourceManager.GetString("PORCENTAJE_DOMOS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PORCENTAJE_RETENCION() As String
            Get
                Return ResourceManager.GetString("PORCENTAJE_RETENCION", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PorcentajeAvanceTotal() As String
            Get
                Return ResourceManager.GetString("PorcentajeAvanceTotal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PorcentajeDeSumaGlobal() As String
            Get
                Return ResourceManager.GetString("PorcentajeDeSumaGlobal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PorcentajeRealizado() As String
            Get
                Return ResourceManager.GetString("PorcentajeRealizado", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PP0() As String
            Get
                Return ResourceManager.GetString("PP0", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PP1() As String
            Get
                Return ResourceManager.GetString("PP1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PPDevengada() As String
            Get
                Return ResourceManager.GetString("PPDevengada", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PPNoDevengada() As String
            Get
                Return ResourceManager.GetString("PPNoDevengada", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PPuraDeveng_Pesos() As String
            Get
                Return ResourceManager.GetString("PPuraDeveng_Pesos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PPuraNoDeveng_Pesos() As String
            Get
                Return ResourceManager.GetString("PPuraNoDeveng_Pesos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PRet_millar() As String
            Get
                Return ResourceManager.GetString("PRet_millar", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PRetDevenga_Pesos() As String
            Get
                Return ResourceManager.GetString("PRetDevenga_Pesos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PRetNoDevenga_Pesos() As String
            Get
                Return ResourceManager.GetString("PRetNoDevenga_Pesos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Prima() As String
            Get
                Return ResourceManager.GetString("Prima", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrimaPuraTotal() As String
            Get
                Return ResourceManager.GetString("PrimaPuraTotal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrimaRetenida() As String
            Get
                Return ResourceManager.GetString("PrimaRetenida", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrimaRetenida_Pesos() As String
            Get
                Return ResourceManager.GetString("PrimaRetenida_Pesos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrimasPerdidasRetenidasConrespectoA() As String
            Get
                Return ResourceManager.GetString("PrimasPerdidasRetenidasConrespectoA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrimaTotal() As String
            Get
                Return ResourceManager.GetString("PrimaTotal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrimaTotal_Pesos() As String
            Get
                Return ResourceManager.GetString("PrimaTotal_Pesos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PRIMERA_LINEA_LAGO() As String
            Get
                Return ResourceManager.GetString("PRIMERA_LINEA_LAGO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PRIMERA_LINEA_MAR() As String
            Get
                Return ResourceManager.GetString("PRIMERA_LINEA_MAR", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProcesoFueDetenido() As String
            Get
                Return ResourceManager.GetString("ProcesoFueDetenido", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProcesoIniciado() As String
            Get
                Return ResourceManager.GetString("ProcesoIniciado", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProcesoTerminado() As String
            Get
                Return ResourceManager.GetString("ProcesoTerminado", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProyectoNuevo() As String
            Get
                Return ResourceManager.GetString("ProyectoNuevo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProyectoResultado() As String
            Get
                Return ResourceManager.GetString("ProyectoResultado", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProyectoResultados() As String
            Get
                Return ResourceManager.GetString("ProyectoResultados", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PTot_milla() As String
            Get
                Return ResourceManager.GetString("PTot_milla", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PuedeRevisarErroresPres() As String
            Get
                Return ResourceManager.GetString("PuedeRevisarErroresPres", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReactivarLicenciaUso() As String
            Get
                Return ResourceManager.GetString("ReactivarLicenciaUso", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RecientesColectivas() As String
            Get
                Return ResourceManager.GetString("RecientesColectivas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RecientesIndependientes() As String
            Get
                Return ResourceManager.GetString("RecientesIndependientes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Reinstala_Promedio() As String
            Get
                Return ResourceManager.GetString("Reinstala_Promedio", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Reinstalacion() As String
            Get
                Return ResourceManager.GetString("Reinstalacion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReporteDeErrores() As String
            Get
                Return ResourceManager.GetString("ReporteDeErrores", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Residencial() As String
            Get
                Return ResourceManager.GetString("Residencial", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RestanDiasUso() As String
            Get
                Return ResourceManager.GetString("RestanDiasUso", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Resultados() As String
            Get
                Return ResourceManager.GetString("Resultados", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResultadosDeFuentesDelPeligroDe() As String
            Get
                Return ResourceManager.GetString("ResultadosDeFuentesDelPeligroDe", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResultadosGenerales() As String
            Get
                Return ResourceManager.GetString("ResultadosGenerales", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResultadosPML() As String
            Get
                Return ResourceManager.GetString("ResultadosPML", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResultadosPorEscenariosDelPeligroDe() As String
            Get
                Return ResourceManager.GetString("ResultadosPorEscenariosDelPeligroDe", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResultadosPorPoliza() As String
            Get
                Return ResourceManager.GetString("ResultadosPorPoliza", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResultadosPorUbicacion() As String
            Get
                Return ResourceManager.GetString("ResultadosPorUbicacion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResultadosXUbicacion() As String
            Get
                Return ResourceManager.GetString("ResultadosXUbicacion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RETENCION() As String
            Get
                Return ResourceManager.GetString("RETENCION", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Retencion_2() As String
            Get
                Return ResourceManager.GetString("Retencion_2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Retenida() As String
            Get
                Return ResourceManager.GetString("Retenida", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Retenida_Moneda() As String
            Get
                Return ResourceManager.GetString("Retenida_Moneda", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Retenida_Porcentaje() As String
            Get
                Return ResourceManager.GetString("Retenida_Porcentaje", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RUGOSIDAD() As String
            Get
                Return ResourceManager.GetString("RUGOSIDAD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RutaEscenarioWELTEZO() As String
            Get
                Return ResourceManager.GetString("RutaEscenarioWELTEZO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Segundos() As String
            Get
                Return ResourceManager.GetString("Segundos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SegundosXPoliza() As String
            Get
                Return ResourceManager.GetString("SegundosXPoliza", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SeleccionarTabla() As String
            Get
                Return ResourceManager.GetString("SeleccionarTabla", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SeleccioneCarpetaParaGuardarLosResultados() As String
            Get
                Return ResourceManager.GetString("SeleccioneCarpetaParaGuardarLosResultados", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SemiAgrupadas() As String
            Get
                Return ResourceManager.GetString("SemiAgrupadas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SeNecesitaMinimo2CapasParaDefinirDeducibleYLimite() As String
            Get
                Return ResourceManager.GetString("SeNecesitaMinimo2CapasParaDefinirDeducibleYLimite", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SeRecomiendaUnaCapaConLimiteSuperiorA() As String
            Get
                Return ResourceManager.GetString("SeRecomiendaUnaCapaConLimiteSuperiorA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SeTomaraComoLMParaXXElValorEnXX() As String
            Get
                Return ResourceManager.GetString("SeTomaraComoLMParaXXElValorEnXX", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SeTomaraComoMPRSumaAseguradaDeLasCoberturas() As String
            Get
                Return ResourceManager.GetString("SeTomaraComoMPRSumaAseguradaDeLasCoberturas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SeTomaraMontoAPRSumaValoresAsegurablesEn() As String
            Get
                Return ResourceManager.GetString("SeTomaraMontoAPRSumaValoresAsegurablesEn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Simple() As String
            Get
                Return ResourceManager.GetString("Simple", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SOBREELEVACION_DESPLANTE() As String
            Get
                Return ResourceManager.GetString("SOBREELEVACION_DESPLANTE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SOPORTE_VENTANA() As String
            Get
                Return ResourceManager.GetString("SOPORTE_VENTANA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Sumas() As String
            Get
                Return ResourceManager.GetString("Sumas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SumasAsegurables() As String
            Get
                Return ResourceManager.GetString("SumasAsegurables", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SumasAseguradasCoberturasInvolucradas() As String
            Get
                Return ResourceManager.GetString("SumasAseguradasCoberturasInvolucradas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TablasCNSF() As String
            Get
                Return ResourceManager.GetString("TablasCNSF", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TablaVaciaTablaNoTieneRegistros() As String
            Get
                Return ResourceManager.GetString("TablaVaciaTablaNoTieneRegistros", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TAMANNO_CRISTAL() As String
            Get
                Return ResourceManager.GetString("TAMANNO_CRISTAL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TAMANO_CRISTAL() As String
            Get
                Return ResourceManager.GetString("TAMANO_CRISTAL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TAMAÑO_CRISTAL() As String
            Get
                Return ResourceManager.GetString("TAMAÑO_CRISTAL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TB_ImgIsNothing() As String
            Get
                Return ResourceManager.GetString("TB_ImgIsNothing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TextAccdbFiles() As String
            Get
                Return ResourceManager.GetString("TextAccdbFiles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Texto() As String
            Get
                Return ResourceManager.GetString("Texto", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TiempoPromedio() As String
            Get
                Return ResourceManager.GetString("TiempoPromedio", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TiempoRest() As String
            Get
                Return ResourceManager.GetString("TiempoRest", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TiempoTransc() As String
            Get
                Return ResourceManager.GetString("TiempoTransc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TiempoTranscurrido() As String
            Get
                Return ResourceManager.GetString("TiempoTranscurrido", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TienenErroresEsNecesarioCorregirlos() As String
            Get
                Return ResourceManager.GetString("TienenErroresEsNecesarioCorregirlos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tipo() As String
            Get
                Return ResourceManager.GetString("Tipo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TIPO_CUBIERTA() As String
            Get
                Return ResourceManager.GetString("TIPO_CUBIERTA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TIPO_DOMOS() As String
            Get
                Return ResourceManager.GetString("TIPO_DOMOS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TIPO_PRIMER_RIESGO() As String
            Get
                Return ResourceManager.GetString("TIPO_PRIMER_RIESGO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TIPO_VENTANAS() As String
            Get
                Return ResourceManager.GetString("TIPO_VENTANAS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tipo1PolizasIndependientesSinCapas() As String
            Get
                Return ResourceManager.GetString("Tipo1PolizasIndependientesSinCapas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tipo1PolizasIndSinCapas() As String
            Get
                Return ResourceManager.GetString("Tipo1PolizasIndSinCapas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tipo2PolColConCapas() As String
            Get
                Return ResourceManager.GetString("Tipo2PolColConCapas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tipo2PolizasColectivasPolizasConCapas() As String
            Get
                Return ResourceManager.GetString("Tipo2PolizasColectivasPolizasConCapas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TipoDatoDeLaColumnaXXEsIncorrectoElTipoDatoDebeSer() As String
            Get
                Return ResourceManager.GetString("TipoDatoDeLaColumnaXXEsIncorrectoElTipoDatoDebeSer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TipoDePeligro() As String
            Get
                Return ResourceManager.GetString("TipoDePeligro", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TipoError() As String
            Get
                Return ResourceManager.GetString("TipoError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TipoPeligro() As String
            Get
                Return ResourceManager.GetString("TipoPeligro", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TIPOPOLIZA() As String
            Get
                Return ResourceManager.GetString("TIPOPOLIZA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Todos() As String
            Get
                Return ResourceManager.GetString("Todos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TodosLosRegistrosDeLaCarteraTipo() As String
            Get
                Return ResourceManager.GetString("TodosLosRegistrosDeLaCarteraTipo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TomaraElXXDeTB_Capas() As String
            Get
                Return ResourceManager.GetString("TomaraElXXDeTB_Capas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TomaraLaTB_Capas() As String
            Get
                Return ResourceManager.GetString("TomaraLaTB_Capas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TomaraLaXXDeTB_DatosGeneralesCartera() As String
            Get
                Return ResourceManager.GetString("TomaraLaXXDeTB_DatosGeneralesCartera", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Total() As String
            Get
                Return ResourceManager.GetString("Total", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Total_Moneda() As String
            Get
                Return ResourceManager.GetString("Total_Moneda", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Total_Porcentaje() As String
            Get
                Return ResourceManager.GetString("Total_Porcentaje", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TotalContraRetenida() As String
            Get
                Return ResourceManager.GetString("TotalContraRetenida", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Totales() As String
            Get
                Return ResourceManager.GetString("Totales", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tsunami() As String
            Get
                Return ResourceManager.GetString("Tsunami", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UbicacionesEvaluadas() As String
            Get
                Return ResourceManager.GetString("UbicacionesEvaluadas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UbicacionesEvaluadasConAdvertencias() As String
            Get
                Return ResourceManager.GetString("UbicacionesEvaluadasConAdvertencias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UbicacionesNoEvaluadasPorErrores() As String
            Get
                Return ResourceManager.GetString("UbicacionesNoEvaluadasPorErrores", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UltimoDiaUso() As String
            Get
                Return ResourceManager.GetString("UltimoDiaUso", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property unPictureBxVacioNothing() As String
            Get
                Return ResourceManager.GetString("unPictureBxVacioNothing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Uso() As String
            Get
                Return ResourceManager.GetString("Uso", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property USO_INMUEBLE() As String
            Get
                Return ResourceManager.GetString("USO_INMUEBLE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Valor() As String
            Get
                Return ResourceManager.GetString("Valor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Valor_Asegurable() As String
            Get
                Return ResourceManager.GetString("Valor_Asegurable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Valor_Retenido() As String
            Get
                Return ResourceManager.GetString("Valor_Retenido", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ValorAsegurable_Pesos() As String
            Get
                Return ResourceManager.GetString("ValorAsegurable_Pesos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ValorAsegurableTotal() As String
            Get
                Return ResourceManager.GetString("ValorAsegurableTotal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ValorDebeSerMayorACero() As String
            Get
                Return ResourceManager.GetString("ValorDebeSerMayorACero", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ValorDelCampoEsIncorrecto() As String
            Get
                Return ResourceManager.GetString("ValorDelCampoEsIncorrecto", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ValorDeXXEstaFueraLimites() As String
            Get
                Return ResourceManager.GetString("ValorDeXXEstaFueraLimites", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Valores() As String
            Get
                Return ResourceManager.GetString("Valores", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ValorIndemnizableRetenido() As String
            Get
                Return ResourceManager.GetString("ValorIndemnizableRetenido", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ValorIndemnizableTotal() As String
            Get
                Return ResourceManager.GetString("ValorIndemnizableTotal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ValorNoDebeContenerCaracteres() As String
            Get
                Return ResourceManager.GetString("ValorNoDebeContenerCaracteres", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ValorRetenido_Pesos() As String
            Get
                Return ResourceManager.GetString("ValorRetenido_Pesos", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ValorXXNoPuedeSerMayorAlValorYY() As String
            Get
                Return ResourceManager.GetString("ValorXXNoPuedeSerMayorAlValorYY", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Var() As String
            Get
                Return ResourceManager.GetString("Var", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VariablesExtras() As String
            Get
                Return ResourceManager.GetString("VariablesExtras", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VerificacionTerminada() As String
            Get
                Return ResourceManager.GetString("VerificacionTerminada", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VerificandoCartera() As String
            Get
                Return ResourceManager.GetString("VerificandoCartera", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VerifiqueDispositivoSeguridadEsteConectado() As String
            Get
                Return ResourceManager.GetString("VerifiqueDispositivoSeguridadEsteConectado", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VerifiqueLMEnXXSeaMayorAlDeducibleEnXX() As String
            Get
                Return ResourceManager.GetString("VerifiqueLMEnXXSeaMayorAlDeducibleEnXX", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VerifiqueMontoAPRSeaMayorDeducibleEn() As String
            Get
                Return ResourceManager.GetString("VerifiqueMontoAPRSeaMayorDeducibleEn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Viento() As String
            Get
                Return ResourceManager.GetString("Viento", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Visible() As String
            Get
                Return ResourceManager.GetString("Visible", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Y() As String
            Get
                Return ResourceManager.GetString("Y", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
