/*
 * Settings for one installation with its own IDENTIFICADOR, running on POSTGRESQL by default and
 * leaving SISMO_REGULATORIA, TEMPORALIDADES and DELETE_BINS off. ARCHIVOS_REGULATORIOS and PCTRET
 * are not overridden, so both stay at the base false even though XL and the flags SP through
 * EVALDETCONT are on.
 */
using NorroRo.Common.Config;

namespace NorroRo.Config.Configs
{
    public class Config_WELTEZO_Linux : ConfigNorroRo
    {
        public override string IDENTIFICADOR => "54B9FC4E-F432-4427-A0DD-146ED812FF76";
        //FLAG ARCHIVOS REGULATORIOS en XL
        public override bool XL => true;
        /// <summary>
        /// POSTGRESQL unless NORRORO_DB_SERVER names another server type, matched without regard to
        /// case.
        /// </summary>
        public override TypeServerDataBase TypeServerDataBase => ServidorConfigurado ?? TypeServerDataBase.POSTGRESQL;

        public override int NumeroCores => 3;
        //FLAG-----------------
        public override bool CUMULOS => true;
        public override bool RNV => true;
        public override bool ESPECIALES => true;
        //FLAG-----------------
        public override bool DISASTER_CASH => true;
        /// <summary>
        /// Only PATMPlus is set; TypeDataBasePATMRHMex keeps the base ORACLE, the same value.
        /// </summary>
        public override TypeDataBasePATM TypeDataBasePATMPlus => TypeDataBasePATM.ORACLE;
        //OPEN SOURCE
        public override bool SISMO_REGULATORIA => false;
        /// <summary>
        /// Off along with SISMO_REGULATORIA, unlike Config_WELTEZO.
        /// </summary>
        public override bool TEMPORALIDADES => false;
        //OPEN SOURCE
        public override bool DELETE_BINS => false;
        public override bool SP => true;
        public override bool AEP => true;
        public override bool PERDIDAS_CONSECUENCIALES => true;
        public override bool RESERVA => true;
        public override bool PMLZAGR => true;
        public override bool LOSSESCPOL => true;
        public override bool EVALDETCONT => true;

        public override bool EVALUATION_FILE_ESCENARIO => true;
    }
}
