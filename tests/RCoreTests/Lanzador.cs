using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using R.Seguridad;
using Sistema_R_Core;

namespace RCoreTests
{
    /// <summary>
    /// The program of the tests. "datos &lt;folder&gt;" writes the binary data that part 029 ships
    /// (Datos.cs). Any other arguments are R_Core's own: the job runs as R_Core's Main runs it, with
    /// the licence record of Licencia() in place of the one that Main reads from its licence file
    /// (before the arguments, "sinreserva" takes that record without reserves).
    /// </summary>
    public static class Lanzador
    {
        public static int Main(string[] args)
        {
            if (args.Length == 2 && args[0] == "datos")
            {
                Datos.Escribe(args[1]);
                return 0;
            }

            var programa = typeof(SistemaR_Core);
            const BindingFlags estatico = BindingFlags.Static | BindingFlags.NonPublic;
            programa.GetField("localPath", estatico).SetValue(null, Path.GetDirectoryName(programa.Assembly.Location));
            programa.GetMethod("setCulture", estatico).Invoke(null, null);
            bool reserva = args.FirstOrDefault() != "sinreserva";
            programa.GetField("seg", estatico).SetValue(null, Licencia(reserva));
            SistemaR_Core.Ejecuta(reserva ? args : args.Skip(1).ToArray());
            return 0;
        }

        /// <summary>A licence for the earthquake model in Mexico, with non-valuable risks, valid for a year.</summary>
        public static Security Licencia(bool reserva = true)
        {
            return new Security
            {
                Vigencia = DateTime.Now.AddYears(1),
                PrimeraEjecucion = DateTime.Now.AddDays(-1),
                Cliente = "Pruebas",
                ModelosAutorizados = new List<model> { new model { Clave = 1, Nombre = "SISMO" } },
                PaisesDisponibles = new List<Pais> { new Pais { ClavePais = 52, NombrePais = "México", Cumulos = true } },
                Ames = new List<AmeRecord>(),
                RNV = true,
                Reserve = reserva,
            };
        }
    }
}
