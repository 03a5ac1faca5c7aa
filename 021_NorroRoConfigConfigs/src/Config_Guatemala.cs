/*
 * Settings for one installation with its own IDENTIFICADOR. REGION is only 502, so the base
 * IS_HIDRO_ENABLED, which checks REGION.Contains(52), is false here, while installations that keep
 * the base REGION of 52 get true. OKTA stays false and the type is not Config_IXNEZO, so the login
 * route is "/Identity/Account/Login".
 */
using NorroRo.Common.Config;

namespace NorroRo.Config.Configs
{
    public class Config_Guatemala : ConfigNorroRo
    {
        public override string IDENTIFICADOR => "88D2DD2E-C627-4F23-BF3D-810770D7132F";
        /// <summary>
        /// ServidorConfigurado is null when NORRORO_DB_SERVER is unset or names no server type, and
        /// MYSQL then applies; a value such as "oracle" gives ORACLE.
        /// </summary>
        public override TypeServerDataBase TypeServerDataBase => ServidorConfigurado ?? TypeServerDataBase.MYSQL;

        public override TypeDataBasePATM TypeDataBasePATMPlus => TypeDataBasePATM.ORACLE;

        public override TypeDataBasePATM TypeDataBasePATMRHMex => TypeDataBasePATM.ORACLE;
        public override bool ARCHIVOS_REGULATORIOS => true;
        public override string[] Idiomas => new[] { "es-GT", "en-GT" };
        /// <summary>
        /// Repeats the base true.
        /// </summary>
        public override bool LM_DISABLED => true;
        public override bool DELETE_BINS => true;
        public override bool DELETE_XML => true;
        public override bool DOLAR => false;
        public override int NumeroCores => 3;
        public override bool ESPECIALES => false;
        //FLAG-----------------
        public override int[] REGION => new[] { 502 };

        public override bool TARIFAS_AMIS => false;
        public override bool MODULO_INSPECT => false;
        public override bool MODULO_GEOLOC => false;
        /// <summary>
        /// Desactivar Huracanes para Guatemala
        /// </summary>
        public override bool RHAZARD => false;
        /// <summary>
        /// Desactivando SISMOS y temporalidades para implementación de Guatemala
        /// </summary>
        public override bool SISMO_REGULATORIA => false;
        public override bool TEMPORALIDADES => false;
        //desactivar zonas de reporte de riesgo
        public override bool ZONAS_AGRUPACION => false;
        public override bool EVALUATION_FILE_ESCENARIO => true;

        public override bool FILTROS_DINAMICOS => false;
        public override bool MODULO_TARIFF => false;
    }
}
