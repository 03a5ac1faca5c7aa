/*
 * Settings for one installation, in force only when ConfigManager.GetConfig returns this class;
 * each property overrides a ConfigNorroRo default. TypeServerDataBase is not overridden, so it
 * stays SQLSERVER unless the NORRORO_DB_SERVER variable names another server type. REGION is not
 * overridden either, so IS_HIDRO_ENABLED, which checks REGION.Contains(52), is true.
 */
using NorroRo.Common.Config;

namespace NorroRo.Config.Configs
{
    /// <summary>
    /// Same flag set as Config_DORLERIA except OKTA, which stays false here, so this one gets
    /// "/Identity/Account/Login".
    /// </summary>
    public class Config_Comercial : ConfigNorroRo
    {
        //FLEXIBLE-FIJO
        //----------------
        public override string IDENTIFICADOR => "E2EDA216-BA48-452B-A712-B1005A610F1E";
        public override bool ARCHIVOS_REGULATORIOS => true;
        public override bool DELETE_XML => true;
        public override bool CLOUD_GOOGLEDRIVE => true;
        public override bool CLOUD_ONEDRIVE => true;
        public override bool XL => true;
        public override string KEY_GEOLOC => "-";
        public override int NumeroCores => 4;
        public override bool CUMULOS => true;
        /// <summary>
        /// Read through the virtual PCTRET on each access. PCTRET is true below, so RNV is true;
        /// setting PCTRET to false would turn RNV off with it.
        /// </summary>
        public override bool RNV => PCTRET;
        public override bool ESPECIALES => false;
        //FLAG-----------------
        public override bool DISASTER_CASH => true;
        /// <summary>
        /// Both PATM types repeat the base ORACLE default.
        /// </summary>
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
    }
}
