
/*
 * Declares the enumerations and string constants shared across the program: file and database
 * kinds, perils, portfolio, calculation and policy types, and statuses for evaluations, queues and
 * notifications. It also holds file names, file-name patterns, configuration keys and one
 * validation regex. Each enum member is defined by its explicit number rather than by where it is
 * declared. Several enums have no zero member, so their default value matches no name. The
 * constants are compile-time strings, and some of them are composite-format templates meant for
 * string.Format.
 */
namespace NorroRo.Common
{
    /// <summary>
    /// NA = 0 is the default value, so an unassigned TYPE_FILE reads as NA.
    /// </summary>
    public enum TYPE_FILE
    {
        NA = 0,
        ACCESS = 1,
        EXCEL = 2,
        ZIP = 3,
        SQLITE = 4,
    }
    /// <summary>
    /// NA = 0 is declared after AMBOS, but the numbers define the members, so default(RAMO) is NA.
    /// AMBOS equals SISMO + HIDRO numerically (1 + 2 = 3), although the enum has no Flags
    /// attribute.
    /// </summary>
    public enum RAMO
    {
        SISMO = 1,
        HIDRO = 2,
        AMBOS = 3,
        NA = 0,
        /// <summary>
        /// The flood peril alone (engine peril code T, or TR in regulatory runs).
        /// </summary>
        ZAGROS = 4,
        /// <summary>
        /// Non-valued risks, which carry no earthquake or flood peril.
        /// </summary>
        RIESGOSNOVALUABLES = 5
    }

    /// <summary>
    /// No member has the value zero, so default(RVALIDACION) is 0, which matches none of these
    /// names.
    /// </summary>
    public enum RVALIDACION
    {
        ERROR = 1,
        WARNING = 2,
        INFO = 3,
        ERROR_WARNING = 4
    }

    /// <summary>
    /// NA = 0 is the default. CUMULOS = 3 and RNV = 4 use the same numbers as in TypeFile.
    /// </summary>
    public enum TIPO_CARTERA
    {
        NA = 0,
        ACTUALIZADA = 1,
        REGULATORIA = 2,
        CUMULOS = 3,
        RNV = 4,
        /// <summary>
        /// Individual and collective files evaluated with a scenario (INDIV_COLECT_ESC), or the
        /// same run through the evaluation core (INDIV_COLECT_ESC_EVAL).
        /// </summary>
        INDIV_COLECT_ESC = 5,
        INDIV_COLECT_ESC_EVAL = 6,
    }

    /// <summary>
    /// Values run without gaps from 0 to 11, and NA = 0 is the default.
    /// </summary>
    public enum TIPO_CALCULO
    {
        NA = 0,
        ACTUALIZADA = 1,
        REGULATORIA = 2,
        AMIS = 3,
        ESCENARIO = 4,
        PPC = 5,
        CUMULOS = 6,
        AFECTACION = 7,
        RNV = 8,
        /// <summary>
        /// Hydro runs of the RH-MEX core (one chunk), flood runs with ZAGROS mitigation, and
        /// financing-incentive evaluations (engine peril codes SC and HC).
        /// </summary>
        RHMEX_NORMAL = 9,
        FloodZagrosMitigation = 10,
        IncentivosFinanciamiento_Evaluacion = 11
    }

    /// <summary>
    /// RNV = 0 is declared last but is the default value, so an unassigned TIPO_POLIZA reads as RNV
    /// rather than as a collective type.
    /// </summary>
    public enum TIPO_POLIZA
    {
        /// <summary>
        /// A collective policy whose lowest layer carries a retention (no deductible layer), as the
        /// import stores it (023 InsertFile), 022's writers read it and 024's validators tell it.
        /// </summary>
        SEMIAGRUPADA = 1,
        /// <summary>
        /// A collective policy whose lowest layer is the deductible (no retention on it), as the
        /// import stores it and 024's validators tell it.
        /// </summary>
        AGRUPADA = 2,
        INDEPENDIENTE = 3,
        RNV = 0
    }

    public enum TIPO_INSPECCION
    {
        NA = 0,
        DANIO = 1,
        VULNERABILIDAD = 2,
    }

    /// <summary>
    /// Each number from 0 to 12 is used once. VALIDATION_CAPAS_ERROR = 9 is declared between 5 and
    /// 6, so sorting by value does not follow declaration order.
    /// </summary>
    public enum DataBaseState
    {
        OK = 0,
        ERROR = 1,
        DUPLICATED = 2,
        ZERO_RESULTS = 3,
        NOT_EXIST = 4,
        VALIDATION_ERROR = 5,
        VALIDATION_CAPAS_ERROR = 9,
        FILE_RESULT = 6,
        RAMO_NOT_SUPPORTED = 7,
        NOT_SUPPORTED = 8,
        NOT_INCISOS = 10,
        NOT_RESULTS = 11,
        DISABLED = 12
    }

    /// <summary>
    /// There are no explicit values, so the members number from bmp = 0 to unknown = 5. The default
    /// is bmp, not unknown, so a fallback of unknown has to be assigned.
    /// </summary>
    public enum ImageFormatValidation
    {
        bmp,
        jpeg,
        gif,
        tiff,
        png,
        unknown
    }

    /// <summary>
    /// No member has the value 2. INACTIVO = 0 is the default, so an unset ESTATUS reads as
    /// INACTIVO.
    /// </summary>
    public enum ESTATUS
    {
        ACTIVO = 1,
        INACTIVO = 0,
        ELIMINADO = 3
    }

    public enum TIPO_MENSAJE
    {
        NOTIFICACION = 0,
        ADVERTENCIA = 1,
        ERROR = 2
    }
    public enum TYPE_TASK
    {
        PORTFOLIOVALIDATION = 0,
        PORTFOLIOIMPORT = 1
    }

    /// <summary>
    /// Values run from 0 to 10, and NO_EVALUADO = 0 is the default.
    /// </summary>
    public enum ESTATUS_EVALUACION
    {
        NO_EVALUADO = 0,
        EVALUADO = 1,
        EVALUANDO = 2,
        NO_RESULTADOS = 3,
        ERROR = 4,
        ANALIZANDO = 5,
        DESACTUALIZADA = 6,
        INDEXANDO = 7,
        DETENIDO = 8,
        DETENIENDO = 9,
        ANALIZADO = 10
    }
    public enum ESTATUS_CHECK_EVALUACION
    {
        AVAILABLE = 0,
        USUARIO = 1,
        CARTERA = 2
    }

    /// <summary>
    /// There is no zero member, so default(SCOPE_EVALUACION) matches neither name.
    /// </summary>
    public enum SCOPE_EVALUACION
    {
        CARTERA = 1,
        POLIZA = 2,
    }

    /// <summary>
    /// Every member is a const string, which the compiler copies into each assembly that uses it,
    /// so a changed value only takes effect after those assemblies are rebuilt.
    /// </summary>
    public static class Constants
    {
        public const string TMP_H_MDB = "tmp_mdb_h";
        #region "Paths & Name"
        public const string CarteraName = "_Cartera";
        public const string CarteraId = "_CarteraId";
        public const string TipoCartera = "_TipoCartera";
        public const string MonitoreoPath = "MONITOR";
        public const string Key_Strings = "YOUR_KEY_STRINGS";
        public const string Resultados = "Resultados";
        public const string Hidro = "Hidro";
        public const string Sismo = "Sismo";
        public const string Store = "Store";
        public const string Regulatorio = "R";
        public const string Actualizado = "A";
        public const string R_Core = "R-Core";
        public const string R_Core_Regulator = "R-Core_Regulator";
        public const string R_Plus_Dir = "rcore_plus";
        public const string R_Core_RHMEX = "R-Core_RHMEX";
        public const string EXE_R_Core = "R_Core.exe";
        public const string EXE_R_Plus = "SistemaR.exe";

        /// <summary>
        /// This holds the same file name as EXE_R_Plus.
        /// </summary>
        public const string EXE_GaldeNor = "SistemaR.exe";

        public const string File_Independiente = "independiente.xml";
        public const string File_Colectiva = "colectiva.xml";

        public const string File_Independiente_SQLite = "independiente.db";
        public const string File_Colectiva_SQLite = "colectiva.db";

        /// <summary>
        /// The _Add names differ from the plain SQLite names only by their suffix.
        /// </summary>
        public const string File_Independiente_SQLite_Add = "independiente_add.db";
        public const string File_Colectiva_SQLite_Add = "colectiva_add.db";

        public const string File_Independiente_Access = "independiente.mdb";
        public const string File_Colectiva_Access = "colectiva.mdb";

        public const string File_Independiente_Zip = "independiente.zip";
        public const string File_Colectiva_Zip = "colectiva.zip";

        public const string File_Independiente_XLSX = "independiente.xlsx";
        public const string File_Colectiva_XLSX = "colectiva.xlsx";
        public const string File_Cumulo_XLSX = "cumulo.xlsx";
        public const string File_RNV_XLSX = "RNV.xlsx";


        public const string File_Buildings = "buildings.bin";
        /// <summary>
        /// The * wildcard, used as a directory search pattern, matches numbered files such as
        /// buildings_2.bin; the portfolio-data pattern works the same way.
        /// </summary>
        public const string File_Buildings_Pattern = "buildings_*.bin";
        public const string File_PortfolioData = "portfolioData.bin";
        public const string File_PortfolioData_Pattern = "portfolioData_*.bin";
        /// <summary>
        /// This is a composite-format template: string.Format(File_Calculo_Pattern, 3, 7) gives
        /// p3_7.bin. The SISMO and HIDRO variants add S or H after the p.
        /// </summary>
        public const string File_Calculo_Pattern = "p{0}_{1}.bin";
        public const string File_Calculo_Pattern_SISMO = "pS{0}_{1}.bin";
        public const string File_Calculo_Pattern_HIDRO = "pH{0}_{1}.bin";
        /// <summary>
        /// The regulatory hydro template uses the prefix pRH and the extension .rhb instead of
        /// .bin.
        /// </summary>
        public const string File_Calculo_Pattern_HIDRO_Regulatorio = "pRH{0}_{1}.rhb";
        /// <summary>
        /// string.Format(File_Config, 2) gives config2.json, and the two GeoJSON templates fill
        /// their single slot the same way.
        /// </summary>
        public const string File_Config = "config{0}.json";
        public const string File_FM_OK = "PortfolioID.id";
        public const string File_FM_ERROR = "ErrorLM.txt";
        public const string File_GeoJSON_H = "FileGeoJSONH_{0}.json";
        public const string File_GeoJSON_S = "FileGeoJSONS_{0}.json";
        public const string ZonasStore = "ShapeStore";
        #endregion "Paths & Name"

        #region "Los valores de los catalogos"
        public const string Cnf_Periodo = "Periodo";
        public const string Cnf_Retencion = "Retencion";
        public const string Cnf_GeoLOCMax = "GeoLOC_Max";
        public const string Cnf_GeoLOCActual = "GeoLOC_Actual";
        public const string Cnf_Hazzard = "HazzardScales";
        public const string Cnf_ZonasAgrupacion = "ZonasAgrupacion";
        public const string Cnf_CONSEC = "ConfigCONSEC";
        public const string StoreKeys = "StoreKeys";
        public const string ConfigurationCore = "ConfigProcess";
        public const string ConfigurationRHCore = "ConfigRHProcess";
        public const string ConfigurationDeletePortfolio = "DeletePortfolio";
        public const string ConfigurationValidateExhaustive = "ValidateExhaustive";
        public const string ConfigurationAssignCoordinates = "AssignCoordinates";
        #endregion

        #region "Expresiones Regulares"
        /// <summary>
        /// In the verbatim string the doubled quote is one quote character, and the regex backslash
        /// escapes it. The negated class therefore excludes &amp;, &lt;, &gt;, ", ' and /.
        /// </summary>
        public const string RegExInvalidCharacters = @"[^&<>\""'/]*$";
        #endregion
    }

    /// <summary>
    /// NONE = 0 is the default currency value.
    /// </summary>
    public enum TIPO_MONEDA
    {
        NONE = 0,
        PESOS = 1,
        DOLARES = 2
    }

    public enum TIPO_PROCESO
    {
        L = 0,
        LC = 1,
        LS = 2,
        esc = 3,
        LM = 4
    }

    public enum ResultProject
    {
        clLoadResultsProject = 1,
        clLoadResultsProjectRH = 2
    }

    /// <summary>
    /// There is no zero member, so the default value matches neither name.
    /// </summary>
    public enum VersionRTariff
    {
        ACTUALIZADO = 1,
        REGULATORIO = 2
    }

    public enum CORE_EVALUACION
    {
        NA = 0,
        PATM = 1,
        RCORE = 2
    }

    /// <summary>
    /// Values cover 0 to 9, but EVENTO_ANALISIS_FINALIZADO = 8 is declared before 5, so the members
    /// are not in numeric order.
    /// </summary>
    public enum TIPO_NOTIFICATION
    {
        INFO = 0,
        SUCCESS = 1,
        WARNING = 2,
        ERROR = 3,

        EVENTO_CALCULO_FINALIZADO = 4,
        EVENTO_ANALISIS_FINALIZADO = 8,
        EVENTO_GENERICO = 5,
        TARIFAS_NOTIFICATION = 6,

        TARIFAS_FINALIZADO = 7,
        STOP_EVALUACION = 9,
    }

    /// <summary>
    /// Values run without gaps from 0 to 12, and IN_QUEUE = 0 is the default.
    /// </summary>
    public enum TIPO_QUEUE
    {
        IN_QUEUE = 0,
        ANALISIS = 1,
        IMPORTAR = 2,
        CALCULO = 3,
        INTEGRACION = 4,
        INDEX = 5,
        INDEX_RUN = 6,
        TARIFA_LANZA_CALCULO = 7,
        TARIFA_CALCULO_PROCESO = 8,
        TARIFA_CALCULO_FINALIZADO = 9,
        CARTERA_MONITOREANDO = 10,
        IN_QUEUE_ANALISIS = 11,
        CANCELACION = 12,
    }
    /// <summary>
    /// Values start at 1 with no zero member. The numbers match TIPO_CARTERA's CUMULOS and RNV, but
    /// the two are separate types and need a cast to compare.
    /// </summary>
    public enum TypeFile
    {
        INDEPENDIENTE = 1,
        COLECTIVA = 2,
        CUMULOS = 3,
        RNV = 4,
    }
}
