/*
 * Builds the Puerto Rico configuration profile on top of ConfigNorroRo. It turns on regulatory
 * files, both cloud switches, XL, CUMULOS and SISMO_REGULATORIA, and the prospecting, issuance and
 * tariff modules, while the main database server type still comes from the base class. Every value
 * is a fixed expression except RNV, which reads another member of the same object.
 */
using NorroRo.Common.Config;

namespace NorroRo.Config.Configs
{
    /// <summary>
    /// Puerto Rico profile. TypeServerDataBase is not overridden here, so the main server type
    /// comes from ConfigNorroRo.
    /// </summary>
    public class Config_PuertoRico : ConfigNorroRo
    {
        #region Nombre del Modulo o Proyecto o Licencia
        /// <summary>
        /// This is the same string as IDENTIFICADOR in Config_Regulatorio, so this value alone
        /// cannot tell the two profiles apart.
        /// </summary>
        public override string IDENTIFICADOR => "E2EDA216-BA48-452B-A712-B1005A610F1E";
        public override bool ARCHIVOS_REGULATORIOS => true;
        public override bool DELETE_XML => false;
        public override bool CLOUD_GOOGLEDRIVE => true;
        public override bool CLOUD_ONEDRIVE => true;
        public override bool XL => true;
        public override string KEY_GEOLOC => "-";
        public override int NumeroCores => 4;
        public override bool CUMULOS => true;
        /// <summary>
        /// RNV is read from PCTRET each time rather than fixed. PCTRET below returns false, so RNV
        /// is false here, but a subclass that overrides PCTRET to true would also turn RNV on
        /// through virtual dispatch.
        /// </summary>
        public override bool RNV => PCTRET;
        public override bool ESPECIALES => false;
        public override bool DISASTER_CASH => false;
        public override TypeDataBasePATM TypeDataBasePATMPlus => TypeDataBasePATM.ORACLE;
        public override TypeDataBasePATM TypeDataBasePATMRHMex => TypeDataBasePATM.ORACLE;
        public override bool SISMO_REGULATORIA => true;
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
        /// <summary>
        /// A new array is created on each read, so changes a caller makes to it are not kept.
        /// </summary>
        public override int[] REGION => new int[] { 787 };
        #endregion Nombre del Modulo o Proyecto o Licencia

        #region Licencias
        public override bool MODULO_PROSPECTAR => true;
        public override bool MODULO_EMISIONSUSCRIPCION => true;
        public override bool MODULO_TARIFF => true;
        public override bool isJustTARIFF => false;
        public override bool MODULO_INSPECT => false;
        public override bool MODULO_MONITOREO => false;
        public override bool MODULO_ANALISIS => false;
        public override bool MODULO_GEOLOC => false;
        #endregion
    }
}
