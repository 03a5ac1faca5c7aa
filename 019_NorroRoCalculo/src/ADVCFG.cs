/*
 * Holds protected settings for subclasses: working paths, a fixed user folder name and
 * configuration file name, path delimiter characters and a default list of period values. It also
 * has a helper that creates a directory.
 */
using System.IO;

namespace NorroRo.Calculo
{
    public class ADVCFG
    {
        protected string path_tmp_file { get; set; }
        protected string path_tmp_PATM { get; set; }
        protected string path_PATM_System { get; set; }
        protected string path_PATM_Base { get; set; }

        protected string Dir_Usuario { get { return "uZAGR"; } }
        protected string ArchivoConf { get { return "adv.cfg"; } }

        protected ConfigCalculo configCalculo { get; set; }

        protected char[] delimiterChars = { '\\', '\t', '/', '/', '|' };
        protected string[] DefaultPeriodos = { "50", "100", "200", "500", "1000", "1500", "2000", "2500", "4500" };

        public ADVCFG()
        {

        }


        public bool CrearAdv()
        {


            return true;
        }
        /// <summary>
        /// Directory.CreateDirectory also creates any missing parent folders and does nothing if
        /// the folder already exists. Any failure throws instead of returning false, so true means
        /// the folder is there.
        /// </summary>
        public bool CreaDirUsuario(string path)
        {
            //Crea directorio
            Directory.CreateDirectory(path);

            return true;
        }
    }
}
