/*
 * Settings for the one installation that ConfigManager.GetPathString singles out by type name.
 * With OKTA left false, GetPathString returns "/Account/SignInSiteMinder" when GetConfig returns
 * this class. Renaming the class would drop it to the default login route, because the check
 * compares type names.
 */
using NorroRo.Common.Config;

namespace NorroRo.Config.Configs
{
    public class Config_IXNEZO : ConfigNorroRo
    {
        public override bool DELETE_BINS => true;       
        /// <summary>
        /// ORACLE unless NORRORO_DB_SERVER parses to another server type, as in Config_ELMELIA.
        /// </summary>
        public override TypeServerDataBase TypeServerDataBase => ServidorConfigurado ?? TypeServerDataBase.ORACLE;

        public override TypeDataBasePATM TypeDataBasePATMPlus => TypeDataBasePATM.ORACLE;
        public override bool ARCHIVOS_REGULATORIOS => false;
        public override bool DELETE_XML => true;
        /// <summary>
        /// On here, but left at the base false in Config_ELMELIA.
        /// </summary>
        public override bool EVALUATION_FILE_ESCENARIO => true;
        /// <summary>
        /// Shares this IDENTIFICADOR with Config_ELMELIA.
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
