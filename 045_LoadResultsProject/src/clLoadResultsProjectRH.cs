using System.Data;
using System.Data.OleDb;
using LoadResultsProject;

namespace LoadResultsProject_RH
{
    /// <summary>
    /// Loads the PML of a .resrh, the Access database that SistemaR (028) saves through CProyecto:
    /// TBTR holds the return periods of its PML curve and TBPMLOrigen, row for row, the retained and
    /// total PML at each (a first row of period 0 is no point of the curve). The file holds no
    /// ground-up PML, so that column is 0.
    /// </summary>
    public class clLoadResultsProjectRH
    {
        /// <summary>One row with the PML at the return period periodo.</summary>
        public DataTable cargarProyecto(string archivo, double periodo)
        {
            List<double> trs = new List<double>();
            List<double> total = new List<double>();
            List<double> retenida = new List<double>();
            using (OleDbConnection conexion = new OleDbConnection("Data Source=" + archivo + "; Provider=Microsoft.ACE.OLEDB.12.0; Jet OLEDB:Database Password = '';"))
            {
                conexion.Open();
                DataTable tablaTR = new DataTable();
                DataTable tablaPML = new DataTable();
                new OleDbDataAdapter(new OleDbCommand("SELECT * FROM TBTR", conexion)).Fill(tablaTR);
                new OleDbDataAdapter(new OleDbCommand("SELECT * FROM TBPMLOrigen", conexion)).Fill(tablaPML);
                for (int i = 0; i < tablaTR.Rows.Count; i++)
                {
                    double tr = Convert.ToDouble(tablaTR.Rows[i]["Tr"]);
                    if (tr <= 0) continue;
                    trs.Add(tr);
                    total.Add(Convert.ToDouble(tablaPML.Rows[i]["Total"]));
                    retenida.Add(Convert.ToDouble(tablaPML.Rows[i]["Retenida"]));
                }
            }

            DataTable tabla = CurvaPML.CreaTabla();
            tabla.Rows.Add(periodo, CurvaPML.Perdida(trs.ToArray(), total.ToArray(), periodo), CurvaPML.Perdida(trs.ToArray(), retenida.ToArray(), periodo), 0.0);
            return tabla;
        }
    }
}

namespace LoadResultsProjectsRH
{
    /// <summary>The .resrh loader under the name the evaluation-core and regulatory configurations call it by.</summary>
    public class clLoadResultsProjectRH : LoadResultsProject_RH.clLoadResultsProjectRH
    {
    }
}
