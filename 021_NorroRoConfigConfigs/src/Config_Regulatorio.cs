/*
 * Builds the regulatory configuration profile over ConfigNorroRo and also marks it with
 * IRunAsService. Unlike the Peru and Puerto Rico profiles, it sets a single language and turns on
 * REGULATORIAS, XL_REGULATORIO, RESERVA and EVALUATION_FILE_ESCENARIO, while switching off
 * TEMPORALIDADES and the tariff module. Callers that hold a ConfigNorroRo reference get these
 * values by virtual dispatch.
 */
using NorroRo.Common.Config;

namespace NorroRo.Config.Configs
{
    /// <summary>
    /// Config_Peru and Config_PuertoRico do not implement IRunAsService, so among these three
    /// profiles only this one passes a type test against that interface.
    /// </summary>
    public class Config_Regulatorio : ConfigNorroRo, IRunAsService
    {
        #region Nombre del Modulo o Proyecto o Licencia
        /// <summary>
        /// Version and license count are set only in this profile. The other profiles use the
        /// ConfigNorroRo values.
        /// </summary>
        public override string NoVersion => "1.5.4.4";
        public override int NumeroLicencias => 2;
        public override string IDENTIFICADOR => "E2EDA216-BA48-452B-A712-B1005A610F1E";
        /// <summary>
        /// A new single-element array is built on each read, so the profile offers only es-MX, and
        /// editing the returned array does not change what later reads return.
        /// </summary>
        public override string[] Idiomas => new string[] { "es-MX" };
        public override bool TARIFAS_AMIS => false;
        public override bool ACTUALIZADAS => false;
        public override bool REGULATORIAS => true;
        public override bool ARCHIVOS_REGULATORIOS => true;
        public override bool DELETE_XML => false;
        public override bool CLOUD_GOOGLEDRIVE => false;
        public override bool CLOUD_ONEDRIVE => false;
        public override bool XL => false;
        public override bool XL_REGULATORIO => true;
        public override string KEY_GEOLOC => "-";
        public override int NumeroCores => 3;
        public override bool CUMULOS => false;
        public override bool RNV => true;
        public override bool ESPECIALES => false;
        public override bool DISASTER_CASH => false;
        /// <summary>
        /// Uses an Oracle server, unlike the market profiles. The PATM back ends
        /// below stay on Oracle.
        /// </summary>
        public override TypeServerDataBase TypeServerDataBase => ServidorConfigurado ?? TypeServerDataBase.ORACLE;
        public override TypeDataBasePATM TypeDataBasePATMPlus => TypeDataBasePATM.ORACLE;
        public override TypeDataBasePATM TypeDataBasePATMRHMex => TypeDataBasePATM.ORACLE;
        public override bool SISMO_REGULATORIA => true;
        /// <summary>
        /// TEMPORALIDADES is off here, while Peru and Puerto Rico both turn it on.
        /// </summary>
        public override bool TEMPORALIDADES => false;
        public override bool DELETE_BINS => true;
        public override bool SP => false;
        public override bool AEP => false;
        public override bool PERDIDAS_CONSECUENCIALES => false;
        public override bool RESERVA => true;
        public override bool PMLZAGR => false;
        public override bool LOSSESCPOL => false;
        public override bool EVALDETCONT => false;
        public override bool PCTRET => false;
        public override bool EVALUATION_FILE_ESCENARIO => true;
        #endregion Nombre del Modulo o Proyecto o Licencia

        #region Licencias
        public override bool MODULO_TARIFF => false;
        public override bool MODULO_INSPECT => false;
        public override bool MODULO_MONITOREO => false;
        public override bool MODULO_ANALISIS => false;
        public override bool MODULO_GEOLOC => false;
        #endregion
    }
}
