using System.Data;
using System.IO.Compression;
using System.Xml;
using LoadResultsProject;

namespace LoadResultsProject_RP
{
    /// <summary>
    /// Loads the PML of one model from a .resSisR, the zip that R_Core (029) writes with, per model,
    /// &lt;Model&gt;.datSave (the binary results) and &lt;Model&gt;.datSave.xml (their metadata, written by
    /// 027's CResEvaluacion.generaMetadatosXML). The metadata holds the PML curve at the default
    /// return periods: PML_Total (TR_Ti, PML_Ti) and PML_Retenido (TR_Ri, PML_Ri), numbered from 1;
    /// a PML_GroundUp (PML_GUPi) curve is read where present, as 019's result readers do, else the
    /// ground-up PML is 0.
    /// </summary>
    public class clLoadResultsProject
    {
        /// <summary>
        /// One row for each of periodos[1..], as 027 reads its return-period arrays (index 0 is no
        /// period), with the PML of the model at that period.
        /// </summary>
        /// <param name="carpeta">The folder of the stored evaluation, where the file lies.</param>
        /// <param name="archivo">The .resSisR.</param>
        /// <param name="modelo">The model whose results are read, e.g. SISMO.</param>
        public DataTable cargarProyecto(string carpeta, string archivo, string modelo, float[] periodos)
        {
            XmlDocument metadatos = new XmlDocument();
            using (ZipArchive zip = ZipFile.OpenRead(archivo))
            {
                // R_Core names each entry by the full path it had when zipped, in either path style.
                string nombre = modelo + ".datSave.xml";
                ZipArchiveEntry entrada = zip.Entries.FirstOrDefault(i => i.FullName.Split('/', '\\').Last().Equals(nombre, StringComparison.OrdinalIgnoreCase));
                if (entrada == null)
                    throw new FileNotFoundException($"{archivo} no tiene resultados del modelo {modelo}.", nombre);
                using (Stream datos = entrada.Open())
                    metadatos.Load(datos);
            }

            int numPer = Convert.ToInt32(metadatos.SelectSingleNode("//NumPer").InnerText);
            double[] trs = new double[numPer];
            double[] total = new double[numPer];
            double[] retenida = new double[numPer];
            double[] groundUp = new double[numPer];
            for (int i = 1; i <= numPer; i++)
            {
                trs[i - 1] = Convert.ToDouble(metadatos.SelectSingleNode("//PML_Total/TR_T" + i).InnerText);
                total[i - 1] = Convert.ToDouble(metadatos.SelectSingleNode("//PML_Total/PML_T" + i).InnerText);
                retenida[i - 1] = Convert.ToDouble(metadatos.SelectSingleNode("//PML_Retenido/PML_R" + i).InnerText);
                XmlNode gup = metadatos.SelectSingleNode("//PML_GroundUp/PML_GUP" + i);
                if (gup != null) groundUp[i - 1] = Convert.ToDouble(gup.InnerText);
            }

            DataTable tabla = CurvaPML.CreaTabla();
            for (int i = 1; i < periodos.Length; i++)
                tabla.Rows.Add(periodos[i], CurvaPML.Perdida(trs, total, periodos[i]), CurvaPML.Perdida(trs, retenida, periodos[i]), CurvaPML.Perdida(trs, groundUp, periodos[i]));
            return tabla;
        }
    }
}

namespace LoadResultsProject
{
    /// <summary>The .resSisR loader under the name the Peru configuration calls it by.</summary>
    public class clLoadResultsProject : LoadResultsProject_RP.clLoadResultsProject
    {
    }
}
