namespace NorroRo.Config.Configs
{
    /// <summary>
    /// Keeps SQL as database engine and changes the region, hazards and modules.
    /// </summary>
    public class Config_Colombia : ConfigNorroRo
    {
        public override string IDENTIFICADOR => "76EFA62E-897F-4E50-A6B6-E03D48865A1E";
        
        public override int NumeroCores => 3;       
        public override bool ESPECIALES => false;
        /// <summary>
        /// Replacing 52 with 57 makes IS_HIDRO_ENABLED false for this installation, since it checks
        /// for 52.
        /// </summary>
        public override int[] REGION => new[] { 57 };
        public override bool TARIFAS_AMIS => false;
        public override bool MODULO_INSPECT => false;
        public override bool MODULO_GEOLOC => false;
        /// <summary>
        /// Desactivar Huracanes para Colombia
        /// </summary>
        public override bool RHAZARD => false;
        /// <summary>
        /// Desactivando SISMOS y temporalidades para implementación de Colombia
        /// </summary>
        public override bool SISMO_REGULATORIA => false;
        /// <summary>
        /// Turned off together with SISMO_REGULATORIA.
        /// </summary>
        public override bool TEMPORALIDADES => false;
        //desactivar zonas de reporte de riesgo
        public override bool ZONAS_AGRUPACION => false;
        /// <summary>
        /// Activar código de seguridad para archivos
        /// </summary>
        public override bool EVALUATION_FILE_ESCENARIO => true;
    }
}
