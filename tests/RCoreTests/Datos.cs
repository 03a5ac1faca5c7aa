using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Crisis.Geometry;
using ICSharpCode.SharpZipLib.Zip;
using Microsoft.Data.Sqlite;
using WELTEZO.FileTypes;
using WELTEZO.HazardGrid;
using WELTEZO.RandomFunctions;

namespace RCoreTests
{
    /// <summary>
    /// Writes the binary data that 029_SistemaRCore ships, with the project's own writers
    /// (`mono RCoreTests.exe datos 029_SistemaRCore`): under System, Mexico's limits, grouping
    /// zones and seismic coefficients over one square of 0.1 degrees around -99, 19, the master
    /// tables of clusters, the general-results template and the seismic model's hazard file; under
    /// Ejemplo, the sample portfolios and a scenario.
    /// </summary>
    public static class Datos
    {
        public const double Oeste = -99.05, Centro = -99.0, Este = -98.95, Sur = 18.95, Norte = 19.05;

        /// <summary>Intensity of scenario k of the hazard file (1..20): 20 k cm/s², everywhere on the square.</summary>
        public static double Intensidad(int k) => 20.0 * k;
        public const double Frecuencia = 0.002;
        public const int NumEscenarios = 20;

        public static void Escribe(string parte)
        {
            string sis = Path.Combine(parte, "System", "System52");
            Directory.CreateDirectory(Path.Combine(sis, "CS"));
            Poligonos(Path.Combine(sis, "Limites"), new[] { new DBFFieldDescriptor("OID_1", 'N', 10, 0) },
                (Oeste, Este, new object[] { 1 }));
            Poligonos(Path.Combine(sis, "AGSismo"), new[] { new DBFFieldDescriptor("ZONA_AMIS", 'C', 5, 0), new DBFFieldDescriptor("ZONA_SISMO", 'C', 5, 0) },
                (Oeste, Centro, new object[] { "C", "Z1" }), (Centro, Este, new object[] { "C", "Z2" }));
            Poligonos(Path.Combine(sis, "CS", "CsMexico"), new[] { new DBFFieldDescriptor("Dato", 'N', 10, 0), new DBFFieldDescriptor("19002100A", 'N', 10, 3), new DBFFieldDescriptor("19002100B", 'N', 10, 3) },
                (Oeste, Este, new object[] { 1, 0.4, 0.3 }));
            foreach (string giro in new[] { "Comercial", "Hipotecaria", "Hotel", "Industrial", "Residencial" })
                TablaMaestra(Path.Combine(sis, $"TMSismo{giro}.mdb"));
            Plantilla(Path.Combine(parte, "System", "ERNCVASEG.bin"));
            Plantilla(Path.Combine(parte, "System", "ERNCVASEGCOMP.bin"));

            string modSismo = Path.Combine(parte, "System", "ModSismo");
            Directory.CreateDirectory(modSismo);
            AME(Path.Combine(modSismo, "SM3_ConDF_Arroyo_GarciaAnaliticaBHG V2_Parametrico.AME"), Enumerable.Range(1, NumEscenarios).Select(k => ($"Escenario {k}", Frecuencia, Intensidad(k))));

            string ejemplo = Path.Combine(parte, "Ejemplo");
            Directory.CreateDirectory(ejemplo);
            Carteras.Escribe(ejemplo);
            string ame = Path.Combine(Path.GetTempPath(), "Sismo_Costa.ame");
            AME(ame, new[] { ("Sismo costa", 1.0, 300.0) });
            using (var zip = new ZipOutputStream(File.Create(Path.Combine(ejemplo, "escenario.zip"))))
            {
                zip.PutNextEntry(new ZipEntry("Sismo_Costa.ame"));
                byte[] b = File.ReadAllBytes(ame);
                zip.Write(b, 0, b.Length);
            }
            File.Delete(ame);
        }

        /// <summary>One rectangle per entry, from x0 to x1 across the square's latitudes, with its attributes.</summary>
        static void Poligonos(string baseShape, DBFFieldDescriptor[] campos, params (double x0, double x1, object[] valores)[] rectangulos)
        {
            var shp = new Shape();
            var c = new DBFFieldDescriptor[campos.Length + 1];
            campos.CopyTo(c, 1);
            shp.OpenCreate(baseShape, (int)TiposShape.Polygon, c);
            foreach (var r in rectangulos)
            {
                var rec = new ShapeRecord((int)TiposShape.Polygon);
                foreach (var (x, y) in new[] { (r.x0, Sur), (r.x0, Norte), (r.x1, Norte), (r.x1, Sur), (r.x0, Sur) })
                    rec.AddPoint(new PointType(x, y, 0));
                var dbf = new DBFRecord(true, r.valores.Length);
                for (int i = 1; i <= r.valores.Length; i++)
                    dbf[i] = r.valores[i - 1];
                shp.AddRecord(dbf, rec);
            }
            shp.Close();
        }

        /// <summary>AMENormal: one earthquake intensity (mean, dispersion 0) per scenario on a 3 x 3 grid over the square.</summary>
        static void AME(string archivo, IEnumerable<(string nombre, double frecuencia, double intensidad)> escenarios)
        {
            var ame = new AMENormal(TipoAmenaza.Sismo, 1, 2, TipoDistribucion.LogNormal, Enumeraciones.TipoVariable.TipoDouble, new WELTEZO.MetadatosCAPRA.MetaDatosCAPRA());
            ame.OpenWrite(archivo);
            foreach (var e in escenarios)
            {
                var esc = new EscenarioNormal { Name = e.nombre, Frecuencia = e.frecuencia };
                esc.mvarGrids = new ModGRN[2, 3];
                for (int m = 1; m <= 2; m++)
                {
                    esc.mvarGrids[1, m] = new ModGRN(Enumeraciones.TipoVariable.TipoDouble, 3, 3, Oeste, Este, Sur, Norte, 1.0E+20, -1.0E+20);
                    for (int i = 1; i <= 3; i++)
                        for (int j = 1; j <= 3; j++)
                            esc.mvarGrids[1, m].SetZValue(i, j, m == 1 ? e.intensidad : 0.0);
                }
                ame.AddScenario(esc);
            }
            ame.Close();
        }

        /// <summary>
        /// Master table of the buildings of a cluster (Access file in the OleDb stand-in's form):
        /// in zone Z1, two buildings that share the cluster's values half and half.
        /// </summary>
        static void TablaMaestra(string archivo)
        {
            File.Delete(archivo);
            var columnas = Carteras.ColumnasIncisosAccess.Append("ZONA TEXT").ToArray();
            Carteras.Tabla(archivo, "TB_Incisos", columnas,
                Carteras.Inciso(1, "", -99.02, 19.0, 0.5, 0.5, 0.0, 0).Append("Z1").ToArray(),
                Carteras.Inciso(2, "", -99.03, 19.01, 0.5, 0.5, 0.0, 0).Append("Z1").ToArray());
        }

        /// <summary>
        /// The general-results workbook in the OleDb stand-in's form: the sheets "Resultados
        /// Generales" and "Resultados Generales Completo" with columns A to G and 45 rows, whose
        /// cells the results writer fills.
        /// </summary>
        static void Plantilla(string archivo)
        {
            File.Delete(archivo);
            var columnas = "ABCDEFG".Select(l => l + " TEXT").ToArray();
            var filas = Enumerable.Range(2, 44).Select(_ => new object[7]).ToArray();
            foreach (string hoja in new[] { "Resultados Generales", "Resultados Generales Completo" })
                Carteras.Tabla(archivo, hoja, columnas, filas);
        }
    }
}
