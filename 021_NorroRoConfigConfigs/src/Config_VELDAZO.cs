/*
 * Settings that largely match Config_Comercial's overrides. They differ in running on POSTGRESQL
 * by default, in NumeroCores 3 instead of 4, in KEY_GEOLOC, in leaving DISASTER_CASH false and in
 * turning MODULO_INSPECT off. OKTA stays false, so GetPathString returns
 * "/Identity/Account/Login". REGION is not overridden, so IS_HIDRO_ENABLED is true.
 */
using NorroRo.Common.Config;

namespace NorroRo.Config.Configs
{
    /// <summary>
    /// Third installation with IDENTIFICADOR E2EDA216, alongside Config_DORLERIA and
    /// Config_Comercial.
    /// </summary>
    public class Config_VELDAZO : ConfigNorroRo
    {
        //FLEXIBLE-FIJO
        //----------------
        public override string IDENTIFICADOR => "E2EDA216-BA48-452B-A712-B1005A610F1E";
        public override bool ARCHIVOS_REGULATORIOS => true;
        public override bool DELETE_XML => true;
        public override bool CLOUD_GOOGLEDRIVE => true;
        public override bool CLOUD_ONEDRIVE => true;
        public override bool XL => true;
        /// <summary>
        /// Repeats the base false; Config_WELTEZO and Config_QUADALIO set it true.
        /// </summary>
        public override bool XL_REGULATORIO => false;
        //FLAG----------------
        public override string KEY_GEOLOC => "YOUR_GOOGLE_MAPS_API_KEY";
        public override int NumeroCores => 3;
        public override bool CUMULOS => true;
        /// <summary>
        /// Fixed true here rather than derived from PCTRET as in Config_DORLERIA.
        /// </summary>
        public override bool RNV => true;
        public override bool ESPECIALES => false;
        //FLAG-----------------
        public override bool DISASTER_CASH => false;
        /// <summary>
        /// If NORRORO_DB_SERVER is unset, ServidorConfigurado is null and POSTGRESQL applies; set
        /// to "SQLSERVER", it gives SQLSERVER instead.
        /// </summary>
        public override TypeServerDataBase TypeServerDataBase => ServidorConfigurado ?? TypeServerDataBase.POSTGRESQL;
        public override TypeDataBasePATM TypeDataBasePATMPlus => TypeDataBasePATM.ORACLE;
        public override TypeDataBasePATM TypeDataBasePATMRHMex => TypeDataBasePATM.ORACLE;

        //OPEN SOURCE
        public override bool SISMO_REGULATORIA => true;
        public override bool TEMPORALIDADES => true;

        public override bool DELETE_BINS => true;
        public override bool SP => true;
        public override bool AEP => true;
        public override bool PERDIDAS_CONSECUENCIALES => true;
        public override bool RESERVA => true;
        public override bool PMLZAGR => true;
        public override bool LOSSESCPOL => true;

        public override bool EVALDETCONT => true;

        public override bool PCTRET => true;
        public override bool EVALUATION_FILE_ESCENARIO => true;
        /// <summary>
        /// Turns off a module that stays on in Config_Comercial and Config_DORLERIA.
        /// </summary>
        public override bool MODULO_INSPECT => false;
    }
}
