namespace NorroRo.Core.Cluster
{
    /// <summary>
    /// A map point (X longitude, Y latitude) with the value VA it weighs in a cluster.
    /// </summary>
    public class Point
    {
        public Point(double x, double y)
        {
            X = x;
            Y = y;
        }

        public double X { get; set; }
        public double Y { get; set; }
        public double VA { get; set; }
    }

    /// <summary>
    /// K-means over map points: each point goes to its nearest centre and each centre moves to the
    /// mean of its points, until no point changes centre. A centre left without points has NaN
    /// coordinates.
    /// </summary>
    public class KMeansWorker
    {
        private const int MaxIteraciones = 100;

        /// <summary>
        /// The final centres, each with the points assigned to it.
        /// </summary>
        public Dictionary<Point, List<Point>> centerAssignments { get; private set; } = new Dictionary<Point, List<Point>>();

        public List<Point> Cluster(List<Point> points, int k)
        {
            centerAssignments = new Dictionary<Point, List<Point>>();
            if (points == null || points.Count == 0 || k <= 0)
                return new List<Point>();

            k = Math.Min(k, points.Count);
            // Starting centres spread evenly over the input order.
            var centros = Enumerable.Range(0, k).Select(i => points[i * points.Count / k]).Select(p => new Point(p.X, p.Y)).ToList();
            int[] asignacion = Enumerable.Repeat(-1, points.Count).ToArray();

            for (int iteracion = 0; iteracion < MaxIteraciones; iteracion++)
            {
                bool cambio = false;
                for (int i = 0; i < points.Count; i++)
                {
                    int cercano = Cercano(centros, points[i]);
                    if (cercano != asignacion[i])
                    {
                        asignacion[i] = cercano;
                        cambio = true;
                    }
                }
                for (int c = 0; c < k; c++)
                {
                    var miembros = points.Where((p, i) => asignacion[i] == c).ToList();
                    centros[c] = miembros.Count == 0
                        ? new Point(double.NaN, double.NaN)
                        : new Point(miembros.Average(p => p.X), miembros.Average(p => p.Y));
                }
                if (!cambio)
                    break;
            }

            for (int c = 0; c < k; c++)
                centerAssignments[centros[c]] = points.Where((p, i) => asignacion[i] == c).ToList();
            return centros;
        }

        private static int Cercano(List<Point> centros, Point punto)
        {
            int mejor = -1;
            double distancia = double.MaxValue;
            for (int c = 0; c < centros.Count; c++)
            {
                if (double.IsNaN(centros[c].X))
                    continue;
                double dx = centros[c].X - punto.X, dy = centros[c].Y - punto.Y;
                double d = dx * dx + dy * dy;
                if (d < distancia)
                {
                    distancia = d;
                    mejor = c;
                }
            }
            return mejor;
        }
    }
}
