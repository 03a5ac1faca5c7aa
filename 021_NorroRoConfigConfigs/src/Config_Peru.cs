/*
 * Builds the Peru configuration profile as a subclass of ConfigNorroRo, overriding feature
 * switches, region, core count, database back ends and module licenses with fixed values. Code
 * that reads these members through a ConfigNorroRo reference gets the Peru values by virtual
 * dispatch. The members hold no state, and each getter works out its value again on every read.
 */
using NorroRo.Common.Config;

namespace NorroRo.Config.Configs
{
    /// <summary>
    /// Peru profile. Any member not overridden here keeps the ConfigNorroRo value, including
    /// NoVersion, Idiomas and NumeroLicencias.
    /// </summary>
    public class Config_Peru : ConfigNorroRo
    {
        #region Nombre del Modulo o Proyecto o Licencia
        public override bool ARCHIVOS_REGULATORIOS => false;
        public override bool XL => false;
        public override bool XL_REGULATORIO => false;
        /// <summary>
        /// The getter builds a new one-element array on every read, so a caller that changes the
        /// returned array does not alter what the next read returns.
        /// </summary>
        public override int[] REGION => new int[] { 51 };
        public override string IDENTIFICADOR => "1a64f0f5-29a7-484c-9e26-44c64fc33bb6";
        public override bool CLOUD_GOOGLEDRIVE => false;
        public override bool CLOUD_ONEDRIVE => false;
        public override string KEY_GEOLOC => "YOUR_GEOLOCATION_API_KEY";
        public override bool REPORTE_EVALUACION => true;
        public override int NumeroCores => 10;
        public override bool CUMULOS => false;
        public override bool RNV => false;
        public override bool ESPECIALES => true;
        public override bool DISASTER_CASH => false;
        public override bool ZONAS_AGRUPACION => false;
        public override bool TARIFAS_AMIS => false;
        /// <summary>
        /// When ServidorConfigurado is not null, the configured server takes precedence, and Oracle
        /// is used only when it is null. The two PATM back ends below are fixed to Oracle whatever
        /// server is configured.
        /// </summary>
        public override TypeServerDataBase TypeServerDataBase => ServidorConfigurado ?? TypeServerDataBase.ORACLE;
        public override TypeDataBasePATM TypeDataBasePATMPlus => TypeDataBasePATM.ORACLE;
        public override TypeDataBasePATM TypeDataBasePATMRHMex => TypeDataBasePATM.ORACLE;
        public override bool SISMO_REGULATORIA => false;
        public override bool TEMPORALIDADES => true;
        public override bool DELETE_BINS => true;
        public override bool SP => false;
        public override bool AEP => false;
        public override bool PERDIDAS_CONSECUENCIALES => false;
        public override bool RESERVA => false;
        public override bool PMLZAGR => false;
        public override bool LOSSESCPOL => false;
        public override bool EVALDETCONT => false;
        public override bool PCTRET => false;
        public override bool EVALUATION_FILE_ESCENARIO => false;
        #endregion Nombre del Modulo o Proyecto o Licencia

        #region Licencias
        public override bool MODULO_INSPECT => false;
        public override bool MODULO_MONITOREO => false;
        public override bool MODULO_ANALISIS => false;
        public override bool MODULO_GEOLOC => false;
        #endregion
    }
}
