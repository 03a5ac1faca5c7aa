using NorroRo.Common.Config;

namespace NorroRo.Config.Configs
{
    /// <summary>
    /// Shares IDENTIFICADOR with Config_WELTEZO but keeps cloud uploads, REPORTE_EVALUACION, SP and
    /// AEP off and turns off INSPECT, GEOLOC and AMIS rates.
    /// </summary>
    public class Config_QUADALIO : ConfigNorroRo
    {
        //FLEXIBLE-FIJO
        //----------------
        public override int NumeroLicencias => 14;
        public override string[] Idiomas => new[] { "es-MX" };
        public override bool ARCHIVOS_REGULATORIOS => true;
        public override bool XL => true;
        /// <summary>
        /// Repeats the base false; Config_WELTEZO with the same IDENTIFICADOR turns it on.
        /// </summary>
        public override bool REPORTE_EVALUACION => false;
        public override bool XL_REGULATORIO => true;
        public override string IDENTIFICADOR => "1a64f0f5-29a7-484c-9e26-44c64fc33bb6";
        /// <summary>
        /// Activa la subida de archivos a Google Drive
        /// </summary>
        public override bool CLOUD_GOOGLEDRIVE => false;
        /// <summary>
        /// Activa la subida de archivos a OneDrive
        /// </summary>
        public override bool CLOUD_ONEDRIVE => false;
        /// <summary>
        /// Same KEY_GEOLOC value as Config_WELTEZO and Config_VELDAZO.
        /// </summary>
        public override string KEY_GEOLOC => "YOUR_GOOGLE_MAPS_API_KEY";
        //FLAG-----------------
        public override int NumeroCores => 4;
        public override bool CUMULOS => true;
        public override bool RNV => true;
        public override bool ESPECIALES => true;
        //FLAG-----------------
        /// <summary>
        /// Bandera original, activa las ubicaciones de riesgo
        /// </summary>
        public override bool DISASTER_CASH => true;
        public override TypeDataBasePATM TypeDataBasePATMPlus => TypeDataBasePATM.ORACLE;
        public override TypeDataBasePATM TypeDataBasePATMRHMex => TypeDataBasePATM.ORACLE;

        //OPEN SOURCE
        public override bool SISMO_REGULATORIA => true;
        public override bool TEMPORALIDADES => true;
        public override bool DELETE_BINS => true;
        /// <summary>
        /// Cuando es cambiado, la base de datos en producción lo rechaza debido a que no guarda los documentos basados en las amenazas individuales con sus zonas correspondientes 
        /// </summary>
        public override bool SP => false;
        /// <summary>
        /// Kept false alongside SP; these are the two flags Config_WELTEZO turns on.
        /// </summary>
        public override bool AEP => false;
        public override bool PERDIDAS_CONSECUENCIALES => true;
        public override bool RESERVA => true;
        public override bool PMLZAGR => true;
        public override bool LOSSESCPOL => true;
        public override bool EVALDETCONT => true;

        /// <summary>
        /// RNV is fixed true above, so it does not follow this flag here.
        /// </summary>
        public override bool PCTRET => true;
        public override bool EVALUATION_FILE_ESCENARIO => true;
        /// <summary>
        /// AMIS rates, INSPECT and GEOLOC are turned off here, unlike the base.
        /// </summary>
        public override bool TARIFAS_AMIS => false;
        public override bool MODULO_INSPECT => false;
        public override bool MODULO_GEOLOC => false;
    }
}
