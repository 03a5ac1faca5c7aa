using System.Diagnostics;
using Microsoft.Extensions.Logging;
using NorroRo.Calculo;
using NorroRo.Common;

namespace NorroRo.Core.Services
{
    /// <summary>
    /// One engine run: takes a free copy of the engine under rutas.PathSystem (the PATM setting),
    /// prepares its results folder and starts the engine process there. A copy is taken by
    /// creating the file PATM.lock in its folder, and given back by deleting it.
    /// </summary>
    public class PATM
    {
        public const string ArchivoBloqueo = "PATM.lock";

        private readonly ILogger _logger;
        private readonly ArchivosProceso _archivos;
        private readonly RutasPATM _rutas;

        public ConfigCalculo configCalculo { get; set; }

        /// <summary>
        /// Marks a run over a hazard scenario (the AME file in the files' Path_Escenario).
        /// </summary>
        public bool CalculoEscenario { get; set; }

        public PATM(ILogger logger)
        {
            _logger = logger;
        }

        public PATM(ILogger logger, ArchivosProceso archivos, RutasPATM rutas) : this(logger)
        {
            _archivos = archivos;
            _rutas = rutas;
        }

        /// <summary>
        /// Takes the first copy of the engine (a folder under PathSystem holding
        /// configCalculo.FileName) that no run holds, and returns its folder; null when every copy
        /// is taken or there is none.
        /// </summary>
        public string BlockPATM()
        {
            string raiz = _rutas?.PathSystem;
            if (string.IsNullOrEmpty(raiz) || !Directory.Exists(raiz) || configCalculo == null)
                return null;

            var carpetas = Directory.GetFiles(raiz, configCalculo.FileName, SearchOption.AllDirectories)
                .Select(Path.GetDirectoryName)
                .Distinct()
                .OrderBy(i => i, StringComparer.Ordinal);
            foreach (string carpeta in carpetas)
            {
                try
                {
                    using (var bloqueo = new FileStream(Path.Combine(carpeta, ArchivoBloqueo), FileMode.CreateNew, FileAccess.Write))
                    using (var writer = new StreamWriter(bloqueo))
                        writer.Write(_rutas.User);
                    return carpeta;
                }
                catch (IOException)
                {
                    // Taken by another run.
                }
            }
            return null;
        }

        public void UnblockPATM(string path)
        {
            string bloqueo = Path.Combine(path, ArchivoBloqueo);
            if (File.Exists(bloqueo))
                File.Delete(bloqueo);
        }

        /// <summary>
        /// Leaves the run's results folder empty, so the results read afterwards are this run's.
        /// </summary>
        public void RebootCarpetaResultados()
        {
            string resultados = configCalculo.RutaResultados;
            if (string.IsNullOrEmpty(resultados))
                return;
            if (Directory.Exists(resultados))
                Directory.Delete(resultados, true);
            Directory.CreateDirectory(resultados);
        }

        /// <summary>
        /// Starts the engine in the folder taken and returns its process id, or 0 when it did not
        /// start. An engine driven by a settings file (R_Core, RH-Mex core) gets that file written
        /// first, with the run's portfolio files.
        /// </summary>
        public int Calcula()
        {
            try
            {
                if (configCalculo is IConfigCalculoRCore rcore)
                {
                    if (rcore.Carteras == null && _archivos != null)
                    {
                        rcore.Carteras = new List<Cartera>();
                        if (!string.IsNullOrEmpty(_archivos.Path_Independiente))
                            rcore.Carteras.Add(new Cartera { FileName = _archivos.Path_Independiente, Type = TypeFile.INDEPENDIENTE });
                        if (!string.IsNullOrEmpty(_archivos.Path_Colectiva))
                            rcore.Carteras.Add(new Cartera { FileName = _archivos.Path_Colectiva, Type = TypeFile.COLECTIVA });
                    }
                    if (!string.IsNullOrEmpty(rcore.Path_Json_Config))
                        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(rcore.Path_Json_Config)));
                    rcore.WriteConfig();
                }

                using Process proceso = Process.Start(configCalculo.InformacionSistema());
                return proceso?.Id ?? 0;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "PATM.Calcula");
                return 0;
            }
        }
    }
}
