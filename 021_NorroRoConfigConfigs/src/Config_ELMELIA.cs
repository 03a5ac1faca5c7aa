/*
 * Settings for an installation with the same IDENTIFICADOR as Config_IXNEZO. The two differ in
 * DELETE_BINS, DELETE_XML and EVALUATION_FILE_ESCENARIO, and this class also implements
 * IRunAsService. GetPathString compares type names, not IDENTIFICADOR, so this class gets
 * "/Identity/Account/Login", while Config_IXNEZO gets the SiteMinder route.
 */
using NorroRo.Config.Configs;
using NorroRo.Common.Config;

namespace NorroRo.Config.Configs
{
    public class Config_ELMELIA : ConfigNorroRo, IRunAsService
    {
        public override bool DELETE_BINS => false;


        /// <summary>
        /// When NORRORO_DB_SERVER is unset or fails to parse, ServidorConfigurado is null and
        /// ORACLE applies; set to "postgresql", it parses without regard to case to POSTGRESQL.
        /// </summary>
        public override TypeServerDataBase TypeServerDataBase => ServidorConfigurado ?? TypeServerDataBase.ORACLE;
        public override TypeDataBasePATM TypeDataBasePATMPlus => TypeDataBasePATM.ORACLE;
        public override bool ARCHIVOS_REGULATORIOS => false;
        public override bool DELETE_XML => false;
        /// <summary>
        /// Same IDENTIFICADOR as Config_IXNEZO, so this value alone does not tell the two apart.
        /// </summary>
        public override string IDENTIFICADOR => "736F6C09-27CB-4EE0-B859-B807CF81BC10";
        public override int NumeroCores => 4;
        public override bool RHAZARD => false;
        public override bool TARIFAS_AMIS => false;
        public override string[] Idiomas => new[] { "es-MX" };
        public override bool ZONAS_AGRUPACION => false;
        public override bool REGULATORIAS => false;
        public override bool ESPECIALES => false;
        public override bool MODULO_EMISIONSUSCRIPCION => false;
        public override bool MODULO_INSPECT => false;
        public override bool MODULO_GEOLOC => false;
        public override bool MODULO_TARIFF => false;

    }
}
