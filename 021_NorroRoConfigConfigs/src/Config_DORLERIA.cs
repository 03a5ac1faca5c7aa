/*
 * Settings for one installation, used when ConfigManager.GetConfig returns this class. Its OKTA is
 * true, so GetPathString returns "/Account/SignIn" before the type-name check is reached. Apart
 * from OKTA, its overrides match Config_Comercial value for value, so a change meant for both must
 * be made in both classes. The server type is not overridden, so it is SQLSERVER unless
 * NORRORO_DB_SERVER names another.
 */
using NorroRo.Common.Config;

namespace NorroRo.Config.Configs
{


    public class Config_DORLERIA : ConfigNorroRo
    {
        //FLEXIBLE-FIJO
        //----------------
        public override bool OKTA => true;
        /// <summary>
        /// Shares this IDENTIFICADOR with Config_Comercial and Config_VELDAZO.
        /// </summary>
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
        /// Evaluated through PCTRET at each read, so RNV is true here only because PCTRET, below,
        /// is true.
        /// </summary>
        public override bool RNV => PCTRET;
        public override bool ESPECIALES => false;
        //FLAG-----------------
        public override bool DISASTER_CASH => true;
        public override TypeDataBasePATM TypeDataBasePATMPlus => TypeDataBasePATM.ORACLE;
        public override TypeDataBasePATM TypeDataBasePATMRHMex => TypeDataBasePATM.ORACLE;

        //OPEN SOURCE
        public override bool SISMO_REGULATORIA => true;
        /// <summary>
        /// Repeats the base true, as SISMO_REGULATORIA above does.
        /// </summary>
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
