using System.Linq;
using NorroRo.Config.Configs;

namespace NorroRo.Config
{
    /// <summary>
    /// Entry point for the per-installation settings; every caller reads flags through GetConfig,
    /// so the concrete class returned decides the whole feature set.
    /// </summary>
    public class ConfigManager
    {
        /// <summary>
        /// Cambiar esto para compilar
        /// </summary>
        public static ConfigNorroRo GetConfig()
        {
            // Only this line selects the installation; the result is a fresh instance on each
            // call, so switching clients means returning a different ConfigNorroRo subclass here
            // and rebuilding.
            return new Config_Regulatorio();
            
        }

        /// <summary>
        /// Picks the login route from the active settings; the checks run in order, so an
        /// installation with OKTA true gets "/Account/SignIn" even if it is Config_IXNEZO.
        /// </summary>
        public static string GetPathString()
        {
            // GetConfig is called again for each check, building a new instance each time; the
            // properties are constant expressions, so the answers agree.
            if (GetConfig().OKTA)
                return "/Account/SignIn";
            else if (typeof(Config_IXNEZO).Name == GetConfig().GetType().Name)
                return "/Account/SignInSiteMinder";
            // Fallback for every installation that is neither OKTA nor Config_IXNEZO.
            return "/Identity/Account/Login";
        }
    }

    /// <summary>
    /// Base defaults for every installation; each subclass overrides only the flags that differ, so
    /// a flag left out takes the value declared here.
    /// </summary>
    public abstract class ConfigNorroRo
    {
        public virtual string NoVersion => "1.5.4";
        public virtual string IDENTIFICADOR => "-";

        public virtual bool OKTA => false;
        public virtual bool USE_GENERIC_INSERT => false;
        public virtual bool DELETE_XML => false;
        public virtual bool CLOUD_GOOGLEDRIVE => false;
        public virtual bool CLOUD_ONEDRIVE => false;
        public virtual bool ARCHIVOS_REGULATORIOS => false;
        public virtual string TIPO_COTIZACIONES => "1,2,3";
        public virtual bool XL => false;
        public virtual bool XL_REGULATORIO => false;
        public virtual bool DOLAR => true;
        public virtual bool REPORTE_EVALUACION => false;
        /// <summary>
        /// Key de google maps válida (Otorgada) solo para DORLERIA, implementación debe realizarse en el resto
        /// </summary>
        public virtual string KEY_GEOLOC => "";
        /// <summary>
        /// Arreglo de idiomas soportados por el cliente
        /// </summary>
        public virtual string[] Idiomas => new string[] { "es-MX" };
        /// <summary>
        /// The database server the host connects to, where the setting (environment variable)
        /// NORRORO_DB_SERVER names one (SQLSERVER, ORACLE, POSTGRESQL, SQLITE, MYSQL); otherwise
        /// null, and each installation keeps its own server below.
        /// </summary>
        protected static NorroRo.Common.Config.TypeServerDataBase? ServidorConfigurado =>
            System.Enum.TryParse(System.Environment.GetEnvironmentVariable("NORRORO_DB_SERVER"), true, out NorroRo.Common.Config.TypeServerDataBase servidor) ? servidor : null;

        /// <summary>
        /// Main database engine defaults to SQL; subclasses switch it to ORACLE, POSTGRESQL or
        /// MYSQL.
        /// </summary>
        public virtual NorroRo.Common.Config.TypeServerDataBase TypeServerDataBase => ServidorConfigurado ?? NorroRo.Common.Config.TypeServerDataBase.SQLSERVER;
        public virtual NorroRo.Common.Config.TypeDataBasePATM TypeDataBasePATMPlus => NorroRo.Common.Config.TypeDataBasePATM.ORACLE;
        public virtual NorroRo.Common.Config.TypeDataBasePATM TypeDataBasePATMRHMex => NorroRo.Common.Config.TypeDataBasePATM.ORACLE;
        //FLAG-----------------
        public virtual bool CUMULOS => false;
        public virtual bool RNV => false;
        public virtual bool DISASTER_CASH => false;
        public virtual int NumeroPATM => 10;
        public virtual int NumeroLicencias => 10;//SOLO WELTEZO-AIS
        //NEW PROCESS: on where the setting (environment variable) NORRORO_NEW_PROCESS is true
        public virtual bool NEW_PROCESS => bool.TryParse(System.Environment.GetEnvironmentVariable("NORRORO_NEW_PROCESS"), out bool activo) && activo;
        //FLAG-----------------OPENSOURCE
        /// <summary>
        /// Habilita la descarga de zonas para los niveles de exposición sísmicos en regulatorias (por amenaza)
        /// </summary>
        public virtual bool SISMO_REGULATORIA => true;
        /// <summary>
        /// Habilita el uso de Livemap para visualizar. La api Key de google No es Obligatoria
        /// </summary>
        public virtual bool LM_DISABLED => true;
        /// <summary>
        /// Temporalidades para evaluar riesgo de inundación
        /// </summary>
        public virtual bool TEMPORALIDADES => true;
        /// <summary>
        /// Códigos telefónicos de los países de regiones de partner exclusivo 
        /// </summary>
        public virtual int[] REGION => new[] { 52 };
        /// <summary>
        /// Derived from REGION rather than stored, so an override of REGION changes it too: { 52 }
        /// gives true, { 57 } or { 502 } gives false, and an empty array gives false.
        /// </summary>
        public virtual bool IS_HIDRO_ENABLED => REGION.Contains(52);
        public virtual int NumeroCores => 10;
        public virtual bool EVALUATION_FILE_ESCENARIO => false;
        /// <summary>
        /// Bandera que permite activar el Cálculo de PML por Exposición
        /// </summary>
        public virtual bool CALCULO_PML => true;
        public virtual bool TARIFAS_AMIS => true;
        public virtual bool DELETE_BINS => true;
        public virtual bool ACTUALIZADAS => true;
        /// <summary>
        /// Activa la funcionalidad de Regulatorias
        /// </summary>
        public virtual bool REGULATORIAS => true;
        /// <summary>
        /// Activa el uso de Riesgo por Huracan
        /// </summary>
        public virtual bool RHAZARD => false;
        public virtual bool ZONAS_AGRUPACION => true;
        public virtual bool ESPECIALES => true;
        public virtual bool SP => false;
        public virtual bool AEP => false;
        public virtual bool PERDIDAS_CONSECUENCIALES => false;
        public virtual bool RESERVA => false;
        public virtual bool PMLZAGR => false;
        public virtual bool LOSSESCPOL => false;
        public virtual bool EVALDETCONT => false;
        public virtual bool HUMANLOSSES => false;
        public virtual bool PCTRET => false;

        public virtual bool FILTROS_DINAMICOS => false;

        public virtual bool MODULO_PROSPECTAR => true;
        public virtual bool MODULO_EMISIONSUSCRIPCION => true;
        public virtual bool MODULO_INSPECT => true;
        public virtual bool MODULO_MONITOREO => true;
        public virtual bool MODULO_ANALISIS => true;
        public virtual bool MODULO_GEOLOC => true;
        public virtual bool API_GEOLOC => true;
        public virtual bool MODULO_TARIFF => true;
        public virtual bool isJustTARIFF => false;
    }
}
