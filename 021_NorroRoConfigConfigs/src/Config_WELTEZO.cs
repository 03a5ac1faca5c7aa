using NorroRo.Common.Config;

namespace NorroRo.Config.Configs
{
    /// <summary>
    /// Shares IDENTIFICADOR with Config_QUADALIO; differs from it in cloud uploads,
    /// REPORTE_EVALUACION, SP and AEP.
    /// </summary>
    public class Config_WELTEZO : ConfigNorroRo
    {
        //FLEXIBLE-FIJO
        //----------------
        public override bool ARCHIVOS_REGULATORIOS => true;
        public override bool XL => true;
        public override bool XL_REGULATORIO => true;
        /// <summary>
        /// Only installation shown that turns USE_GENERIC_INSERT on.
        /// </summary>
        public override bool USE_GENERIC_INSERT => true;
        public override string IDENTIFICADOR => "1a64f0f5-29a7-484c-9e26-44c64fc33bb6";
        /// <summary>
        /// Activa la subida de archivos a Google Drive
        /// </summary>
        public override bool CLOUD_GOOGLEDRIVE => true;
        /// <summary>
        /// Activa la subida de archivos a OneDrive
        /// </summary>
        public override bool CLOUD_ONEDRIVE => true;
        //FLAG-----------------

        public override string KEY_GEOLOC => "YOUR_GOOGLE_MAPS_API_KEY";
        /// <summary>
        /// Habilita el reporte de evaluación
        /// </summary>
        public override bool REPORTE_EVALUACION => true;
        /// <summary>
        /// Between the 3 and 4 used elsewhere and the base value of 10.
        /// </summary>
        public override int NumeroCores => 5;
        public override bool CUMULOS => true;
        public override bool RNV => true;
        /// <summary>
        /// ESPECIALES stays true, matching the base, unlike most installations.
        /// </summary>
        public override bool ESPECIALES => true;
        //FLAG-----------------
        public override bool DISASTER_CASH => true;
        /// <summary>
        /// Repeats the base ORACLE values for both PATM settings.
        /// </summary>
        public override TypeDataBasePATM TypeDataBasePATMPlus => TypeDataBasePATM.ORACLE;
        public override TypeDataBasePATM TypeDataBasePATMRHMex => TypeDataBasePATM.ORACLE;

        //OPEN SOURCE
        public override bool SISMO_REGULATORIA => true;
        public override bool TEMPORALIDADES => true;
        //OPEN SOURCE Activa el borrado de bins locales despues de guardar los archivos de BATCH
        public override bool DELETE_BINS => false;

        /// <summary>
        /// SP and AEP on here; Config_QUADALIO, with the same IDENTIFICADOR, keeps them off.
        /// </summary>
        public override bool SP => true;
        public override bool AEP => true;
        public override bool PERDIDAS_CONSECUENCIALES => true;
        public override bool RESERVA => true;
        public override bool PMLZAGR => true;
        public override bool LOSSESCPOL => true;

        public override bool EVALDETCONT => true;

        public override bool PCTRET => true;
        //FLEXIBLE FIJO -ARCHIVO EVALUCION------------------------
        public override bool EVALUATION_FILE_ESCENARIO => true;

    }
}
