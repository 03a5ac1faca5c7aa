using System.Data;

namespace LoadResultsProject
{
    /// <summary>
    /// The PML table that the loaders return, one row per requested return period with the
    /// columns TR, Total, Retenida and GroundUp, and the reading of a stored PML curve at a period.
    /// </summary>
    internal static class CurvaPML
    {
        public static DataTable CreaTabla()
        {
            DataTable tabla = new DataTable("PML");
            tabla.Columns.Add("TR", typeof(double));
            tabla.Columns.Add("Total", typeof(double));
            tabla.Columns.Add("Retenida", typeof(double));
            tabla.Columns.Add("GroundUp", typeof(double));
            return tabla;
        }

        /// <summary>
        /// The loss at return period tr of a curve stored at the periods trs (ascending, all
        /// positive). Between the two stored periods around tr the loss is linear in the logarithm
        /// of the annual rate 1/tr, as NuaBeta (005, 008) places a loss between two points of known
        /// rate; outside the stored periods it is the loss of the nearest one, as Curva.GetX (033)
        /// reads beyond a curve.
        /// </summary>
        public static double Perdida(double[] trs, double[] perdidas, double tr)
        {
            int n = trs.Length;
            if (tr <= trs[0]) return perdidas[0];
            for (int i = 1; i < n; i++)
            {
                if (tr <= trs[i])
                    return perdidas[i - 1] + (Math.Log(1 / tr) - Math.Log(1 / trs[i - 1])) * (perdidas[i] - perdidas[i - 1]) / (Math.Log(1 / trs[i]) - Math.Log(1 / trs[i - 1]));
            }
            return perdidas[n - 1];
        }
    }
}
