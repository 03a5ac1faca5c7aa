Module MDeclaracionesGlobales
    ''' <summary>
    ''' Members are numbered from 1, so a zero value of this type matches no member.
    ''' </summary>
    Public Enum TipoArchivoRuta
        ''' <summary>
        ''' Archivo excel con todos los errores que pueden presentarse en la carga de la cartera en el Sistema
        ''' </summary>
        ''' <remarks></remarks>
        Errores = 1
        ERNFTSE = 2
        ERNFTST = 3
        ERNFTSR = 4
        ''' <summary>
        ''' 'Las pérdidas tanto para siniestros generales como para escenarios, se guardan en un archivo accesible con Access, aquí se especifica el path del archivo.
        ''' </summary>
        ResultadosGenerales = 5
        ResultadosPorUbicacion = 6
        FuentesRetenidasReaseguro = 7
        ArchReporteador = 8
        ArchEscenarios = 9
        ERNFTSGUP = 10
        ERNFTSCesion = 11

    End Enum

    ''' <summary>
    ''' These path fields stay Nothing until assigned, and the read-only properties below return
    ''' them as they are, Nothing included.
    ''' </summary>
    Private strArchivoErrores As String
    Private strArchivoTablaCNSF As String
    Private strArchivoResultadosUbicacion As String
    Private strArchivoReporteador As String
    Public systemPath As String
    Private strArchivoSQM As String
    Private strArchivoPerdidaEsc As String

    Public VersionReaseguro As Boolean = False

    Public ReadOnly Property RutaArchivosPerdidaESc As String
        Get
            Return strArchivoPerdidaEsc
        End Get
    End Property
    Public ReadOnly Property RutaArchivosSQM As String
        Get
            Return strArchivoSQM
        End Get
    End Property
    Public ReadOnly Property RutaArchivoErrores As String
        Get
            Return strArchivoErrores
        End Get
    End Property

    Public ReadOnly Property RutaArchivoTablaCNSF As String
        Get
            Return strArchivoTablaCNSF
        End Get
    End Property

    Public ReadOnly Property RutaArchivoResultadosUbicacion As String
        Get
            Return strArchivoResultadosUbicacion
        End Get
    End Property

    Public ReadOnly Property RutaArchivoReporteador As String
        Get
            Return strArchivoReporteador
        End Get
    End Property
    Public Enum Empresa
        NoCaduca = 0
        Demo = 1
        Garderix = 2
        DalraVik = 3
        DORLERIA = 4
        DaldaVo = 5
        Melretro = 6
        ZendaTix = 7
        Elmelia = 8
        SolneTix = 9
        RalraRo = 10
        Dorteno = 11
        EVBEREL = 12
        RenroNor = 13
        Ixtazo = 14
        Atlas = 15
        IxnezoGlobalPC = 16
        ZalvoFen = 17
        ObroNex = 18
        ElviVia = 19
        QUADALIO = 20
        IxnezoMX = 21
        JalnoZo = 22
    End Enum

    Public Enum Tipo_Peligro
        Marea = 1
        Viento = 2
        Tsunami = 3
        Granizo = 4
        Inundacion = 5
        Huracan = 6
    End Enum

    Public VersionSistemaReaseguro As String = "Beta"

    Public VersionCambiosSSC As Boolean = False
    Public VersionSistemaAutomatico As Boolean = False
    Public EscribirPerdidasDetalladas As Boolean = False
    Public EscribirPerdidasDetalladasUI As Boolean = False

    ''' <summary>
    ''' All edition flags start False, and this module never changes them.
    ''' </summary>
    Public VersionFull As Boolean = False
    Public VersionExpress As Boolean = False
    Public VersionWELTEZO As Boolean = False
    Public VersionDemo As Boolean = False
    Public VersionAMIS As Boolean = False
    Public VersionCNSF As Boolean = False
    Public VersionGarderix As Boolean = False
    Public SolreNex As Boolean = False
    Public VersionDORLERIA As Boolean = False
    Public VersionDalraVik As Boolean = False
    Public VersionMelretro As Boolean = False
    Public VersionZendaTix As Boolean = False
    Public VersionRalraRo As Boolean = False
    Public VersionDorteno As Boolean = False
    Public VersionEVBEREL As Boolean = False
    Public VersionRenroNor As Boolean = False
    Public VersionIxtazo As Boolean = False
    Public VersionIxnezoGlobalPC As Boolean = False
    Public VersionAtlas As Boolean = False
    Public VersionElmelia As Boolean = False
    Public VersionZalvoFen As Boolean = False
    Public VersionObroNex As Boolean = False
    Public VersionElviVia As Boolean = False
    Public VersionQUADALIO As Boolean = False
    Public VersionAXAMX As Boolean = False
    Public VersionJalnoZo As Boolean = False
    Public VersionAlneNor As Boolean = False

    ''' <summary>
    ''' Esta estructura se emplea para guardar el número de edificios en la cartera.
    ''' </summary>
    ''' <remarks></remarks>
    Public G_NUM_EDIFICIOS As Integer
    ''' <summary>
    ''' Número de pólizas en al cual pasamos a procesamiento por archivos
    ''' </summary>
    Public G_NUM_POLIZAS As Integer


    ''' <summary>
    ''' Período de retorno para el cálculo Prima A para las líneas CNSF:
    ''' Terremoto, Hidrometeorológicos, Hidrometeorológicos adicionales.
    ''' </summary>
    Public TR() As Double

    ''' <summary>
    ''' Período de retorno del archivo de resultados de PML
    ''' </summary>
    Public PML() As modTiposComunes.TIPO_PRIMAS

    Public Val_Aseg_Total As Double
    Public Val_Indem_Ret As Double
    Public Indem_Ret_PC As Double 'Indmenización retenida portafolio completo: pérdida total con RU * Prob. media
    Public Val_Ind_Total As Double

    Public PrimaRespectoTotal As Boolean
    Public PMLRespectoTotal As Boolean

    Public PorcentajeProceso As String
    Public BanderaPararProceso As Boolean

    ''' <summary>
    ''' Guarda los datos del edificio
    ''' </summary>
    ''' <remarks></remarks>
    Public G_CARTERA() As modTiposComunes.DATOS_EDIFICIO = New modTiposComunes.DATOS_EDIFICIO(0) {}

    ''' <summary>
    ''' Guarda los datos de los eventos que afectaron a la cartera.
    ''' </summary>
    ''' <remarks></remarks>
    Public G_PERDIDA() As modTiposComunes.DATOS_PERDIDA = New modTiposComunes.DATOS_PERDIDA(0) {}
    ''' <summary>
    ''' Like G_CARTERA and G_PERDIDA, this starts as a one-element array whose only index is 0,
    ''' so it is never Nothing before loading.
    ''' </summary>
    Public G_CABEZA_POLIZA() As modTiposComunes.CABEZA_POLIZA = New modTiposComunes.CABEZA_POLIZA(0) {}

    Public bArchivoErrores As Boolean
    Public bArchivoTablaCNSF As Boolean
    Public bArchivoResultadosUbicacion As Boolean
    Public bArchivoReporteador As Boolean
    Public bArchivoSQM As Boolean
    Public bArchivoPerdidaEsc As Boolean
    ''' <summary>
    ''' Nothing until a caller assigns a DataSet.
    ''' </summary>
    Public DSetGlobal As DataSet
    ''' <summary>
    ''' Delcarreación de la matriz o clase FacVulnera
    ''' </summary>
    Public FacRubro As FacVulnera

    Public VersionCaduca As Integer
    Public ReemplazarArchivoReporteador As Boolean

    ''' <summary>
    ''' Topografía del CNSF para cálculo de altura
    ''' </summary>
    Public Topografia As modTopo.Mapa_Topo = New modTopo.Mapa_Topo()
    ''' <summary>
    ''' Created at load like Topografia, so both maps exist even before any data is read into
    ''' them.
    ''' </summary>
    Public FactExp As modTopo.Mapa_Topo = New modTopo.Mapa_Topo()

    ''' <summary>
    ''' Four entries, indexes 0 to 3, the same size as PorcAvanceVerificacion.
    ''' </summary>
    Public PorcAvanceTotal(3) As Single
    Public PorcAvanceVerificacion(3) As Integer 'Porcentaje de verificación para: 0=Tablas, 1=siniestros, 2=escenarios, 3=cartera

    Public BDSystemJet As String = "SystemJet.cnt"

    Private ExisteAlMenosUnError As Boolean

    Private TBOrdInd As String
    Private TBOrdCol As String

    ''' <summary>
    ''' Until assigned, this holds the default Date value, which is DateTime.MinValue.
    ''' </summary>
    Public cutoffdate As Date
    ''' <summary>
    ''' Returns the folder of the first file that exists, trying TBOrdInd before TBOrdCol. When
    ''' neither is set or exists, or any step throws, the result is the text "5" rather than a
    ''' folder, so callers must check it before using it as a path.
    ''' </summary>
    Public Function GenerarRutaGeneral() As String
        Dim fiAlt As IO.FileInfo = Nothing
        Try

            ' A path that is set but does not point to an existing file falls through to
            ' TBOrdCol.
            If TBOrdInd IsNot Nothing Then
                If IO.File.Exists(TBOrdInd) Then
                    fiAlt = New IO.FileInfo(TBOrdInd)
                End If
            End If

            ' TBOrdCol is checked only when TBOrdInd gave no file, so TBOrdInd wins when both
            ' exist.
            If fiAlt Is Nothing Then
                If TBOrdCol IsNot Nothing Then
                    If IO.File.Exists(TBOrdCol) Then
                        fiAlt = New IO.FileInfo(TBOrdCol)
                    End If
                End If
            End If

            If fiAlt Is Nothing Then
                Return CStr(5)
            Else
                ' Returns the folder that holds the file, not the file path itself.
                Return fiAlt.DirectoryName
            End If

        Catch ex As Exception
            ' Any exception from the file checks gives the same fallback as finding no file.
            Return CStr(5)
        End Try
    End Function
End Module
