/*
 * Settings for one installation with its own IDENTIFICADOR. It turns on CUMULOS, RNV, XL and
 * XL_REGULATORIO and turns off several modules. Neither the server type nor OKTA is overridden, so
 * it runs on SQLSERVER unless NORRORO_DB_SERVER names another, and it gets
 * "/Identity/Account/Login".
 */
using NorroRo.Common.Config;

namespace NorroRo.Config.Configs
{
    public class Config_ObroNex : ConfigNorroRo
    {
        public override string IDENTIFICADOR => "2334E96B-94E3-475C-B2B4-96299BD6E222";
        public override string[] Idiomas => new[] { "es-MX" };
        public override int NumeroCores => 3;
        /// <summary>
        /// Repeats the base false, just as SISMO_REGULATORIA and TEMPORALIDADES below repeat the
        /// base true.
        /// </summary>
        public override bool RHAZARD => false;
        public override bool CUMULOS => true;
        public override bool RNV => true;
        public override bool XL => true;
        public override bool XL_REGULATORIO => true;
        public override bool SISMO_REGULATORIA => true;
        public override bool TEMPORALIDADES => true;
        /// <summary>
        /// Activa que no se borren los bins 
        /// </summary>
        public override bool DELETE_BINS => true;
        public override bool ARCHIVOS_REGULATORIOS => true;
        public override bool DELETE_XML => true;
        public override bool EVALUATION_FILE_ESCENARIO => true;
        public override bool ZONAS_AGRUPACION => false;
        public override bool ESPECIALES => false;

        public override bool FILTROS_DINAMICOS => false;
        public override bool TARIFAS_AMIS => false;
        public override bool MODULO_INSPECT => false;
        public override bool MODULO_GEOLOC => false;

    }
}
