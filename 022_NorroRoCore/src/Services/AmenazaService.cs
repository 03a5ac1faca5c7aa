/*
 * Looks up hazard records through Monitoreo.Amenazas and fetches their AME zip files into a local
 * temp folder. The query methods build a new Amenazas on each call and wrap the result in a
 * GenericResponse. GetAMEFile stores the temp folder in PathTemp and then calls DownloadAmenaza.
 * For a SISMO item that downloads one zip; for any other item it downloads three variants and
 * merges them through UnificaAMEs. Descarga_ZIP rewrites the item's RutaAME to a local file path
 * as it goes, so callers reset it between downloads, and the item ends up holding the path of the
 * final zip.
 */
using NorroRo.Calculo;
using NorroRo.Monitoreo;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using Microsoft.Extensions.Logging;
using System;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using NorroRo.Config;

namespace NorroRo.Core.Services
{
    public class AmenazaService
	{
		private readonly ILogger _logger;
        /// <summary>
        /// Root folder handed to every Monitoreo.Amenazas created here.
        /// </summary>
        private readonly string pathMonitoreo;

        /// <summary>
        /// Local folder that Descarga_ZIP combines with each RutaAME; it is shared state, set by
        /// GetAMEFile, and must be non-empty before any download.
        /// </summary>
        public string PathTemp { get; set; }
        public AmenazaService(ILogger logger, string pathMonitoreo)
        {
            _logger = logger;
            this.pathMonitoreo = pathMonitoreo;
        }
        public async Task<GenericResponse> GetUltimaAmenaza()
        {

            var amenazas = new Monitoreo.Amenazas(_logger, pathMonitoreo);
            var amenaza = await amenazas.GetUltimaAmenaza();
            // A null result from Amenazas is reported as a failed response rather than passed on
            // as data.
            if (amenaza == null)
                return new GenericResponse
                {
                    Success = false,
                    Mensaje = "La amenaza no se ha cargado"
                };
            return new GenericResponse
            {
                Success = true,
                RawData = amenaza
            };
           
        }

        public async Task<ItemAmenaza?> GetAmenaza(string nombreEvento)
        {
            var amenazas = new Monitoreo.Amenazas(_logger, pathMonitoreo);
            var amenaza = await amenazas.GetAllAmenazas();
            // Exact, case-sensitive match on the scenario name; returns null when the list is null
            // or nothing matches.
            return amenaza?.FirstOrDefault(i => i.GetNameEscenario == nombreEvento);
        }

        public async Task<GenericResponse> GetAllAmenazas()
        {
            var amenazas = new Monitoreo.Amenazas(_logger, pathMonitoreo);
            var amenaza = await amenazas.GetAllAmenazas();
            if (amenaza == null)
                return new GenericResponse
                {
                    Success = false,
                    Mensaje = "La amenaza no se ha cargado"
                };
            return new GenericResponse
            {
                Success = true,
                RawData = amenaza
            };

        }

        public async Task<GenericResponse> GetAMEFile(ItemAmenaza amenaza, string PathTemp)
        {
            // Checked here so that a missing folder yields a failure message instead of the
            // ArgumentNullException that Descarga_ZIP would throw.
            if(string.IsNullOrEmpty(PathTemp))
                return new GenericResponse(false, "Revisar la llave de configuración \"EVENTOS\"");
            // Stored on the instance because DownloadAmenaza and Descarga_ZIP read PathTemp rather
            // than taking it as a parameter.
            this.PathTemp = PathTemp;

            if (await DownloadAmenaza(amenaza))
            {
                return new GenericResponse(true, "Se ha obtenido el AME");
            }
            return new GenericResponse(false, "Revisar la obtención del AME");
        }

        public async Task<bool> DownloadAmenaza(ItemAmenaza itemAmenaza)
        {
            // Seismic items need a single zip, which is copied to a fixed name, SISMO.zip, in the
            // same folder; RutaAME then points at that copy.
            if (itemAmenaza.Ramo == RAMO.SISMO)
            {
                var exist_sismo = await Descarga_ZIP(itemAmenaza);
                if (!exist_sismo) return false;
                var dest = Path.Combine(new FileInfo(itemAmenaza.RutaAME).Directory.FullName, "SISMO.zip");
                // The copy overwrites any earlier SISMO.zip, because File.Copy without the
                // overwrite flag throws when the target exists.
                if (File.Exists(dest)) File.Delete(dest);
                File.Copy(itemAmenaza.RutaAME, dest);
                itemAmenaza.RutaAME = dest;
                return true;
            }
            string AME_Viento = "";
            string AME_Marea = "";
            string AME_Inundacion = "";
            // Keeps the original remote-style path, because each Descarga_ZIP call replaces
            // RutaAME with its local file path.
            string URL_ = itemAmenaza.RutaAME;
            var Viento = await Descarga_ZIP(itemAmenaza);
            if (Viento) AME_Viento = itemAmenaza.RutaAME;
            itemAmenaza.RutaAME = URL_;

            // The Marea and Inunda paths are derived from the Viento one, e.g. "/x/Viento_1.zip"
            // becomes "/x/Marea_1.zip" and "/x/Inunda_1.zip".
            itemAmenaza.RutaAME = itemAmenaza.RutaAME.Replace("Viento","Marea");
            var Marea = await Descarga_ZIP(itemAmenaza);
            if (Marea) AME_Marea = itemAmenaza.RutaAME;
            itemAmenaza.RutaAME = URL_;

            itemAmenaza.RutaAME = itemAmenaza.RutaAME.Replace("Viento", "Inunda");
            var Inundacion = await Descarga_ZIP(itemAmenaza);
            if (Inundacion) AME_Inundacion = itemAmenaza.RutaAME;

            // All three downloads must succeed; if any fails, nothing is merged and RutaAME is
            // left at whatever path the last call set.
            if (Viento & Inundacion & Marea)
            {
                string? path = UnificaAMEs(AME_Viento, AME_Marea, AME_Inundacion);
                if(path is null) return false;

                itemAmenaza.RutaAME = path;

                // The merged zip is copied to HIDRO.zip, replacing any older copy, and RutaAME is
                // updated to point at it.
                var dest = Path.Combine(new FileInfo(itemAmenaza.RutaAME).Directory.FullName, "HIDRO.zip");
                if (File.Exists(dest)) File.Delete(dest);
                File.Copy(itemAmenaza.RutaAME, dest);
                itemAmenaza.RutaAME = dest;
                return true;
            }
            return false;    
        }

        private async Task<bool> Descarga_ZIP(ItemAmenaza request)
        {

            // Thrown outside the try block, so this exception reaches the caller instead of being
            // logged and turned into false.
            if (string.IsNullOrEmpty(PathTemp))
                throw new ArgumentNullException("Inicializa la variable PathTemp");
            // Drops the first character of RutaAME because Path.Combine returns its second
            // argument alone when that argument is rooted. A file already present locally counts
            // as downloaded.
            if (File.Exists(Path.Combine(PathTemp, request.RutaAME.Substring(1))))
            {
                request.RutaAME = Path.Combine(PathTemp, request.RutaAME.Substring(1));
                return true;
            }
            try
            {
                request.RutaAME = Path.Combine(PathTemp, request.RutaAME.Substring(1));

                SplitPath(request.RutaAME, out string firstPart, out string secondPart);

                if (File.Exists(request.RutaAME))
                    return true;

                request.RutaOverlay = request.RutaOverlay.Remove(request.RutaOverlay.Length - 1);

                char[] delimiterChars = { '\\', '\t', '/', '/', '|', ' ' };
                string[] _ruta = request.RutaOverlay.Split(delimiterChars);
                string[] zip_name = request.RutaAME.Split(delimiterChars);
                _ruta[_ruta.Length - 1] = zip_name[zip_name.Length - 1];
                string ruta = string.Join("/", _ruta);



                // Creates the local folder for the target file if it does not exist yet.
                var dir = new FileInfo(request.RutaAME).Directory.FullName;

                if (!Directory.Exists(dir))
                    Directory.CreateDirectory(dir);

                // If the built string is not an absolute URI, the call returns false without
                // downloading anything.
                var isValid = Uri.TryCreate(ruta, UriKind.Absolute, out var uriResult);
                if (isValid)
                {
                    using (HttpClient httpClient = new HttpClient())
                    {
                        httpClient.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0 (compatible; AcmeInc/1.0)");
                        httpClient.DefaultRequestHeaders.Accept.ParseAdd("*/*");
                        httpClient.DefaultRequestHeaders.Connection.ParseAdd("keep-alive");
                        var fileStream = await httpClient.GetStreamAsync(uriResult);
                        // CreateNew throws if the file appeared meanwhile; the outer catch then
                        // logs the error and returns false.
                        using (var outputFileStream = new FileStream(request.RutaAME, FileMode.CreateNew))
                        {
                            try
                            {
                                await fileStream.CopyToAsync(outputFileStream);
                            }
                            catch
                            {
                                // An incomplete copy is removed so a later call downloads it again.
                                outputFileStream.Dispose();
                                File.Delete(request.RutaAME);
                                throw;
                            }
                        }

                    }
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception e)
            {
                // Any download or file error is logged and reported as false. RutaAME still holds
                // the local path it was given.
                _logger.LogError(e, "Descarga_ZIP");
                return false;
            }
        }

        /// <summary>
        /// Splits a path at the first "MonitoreoAME" segment. Everything before that segment goes
        /// to firstPart and the rest to secondPart, both joined with "/". If no segment matches,
        /// firstPart is the whole path and secondPart is empty.
        /// </summary>
        void SplitPath(string mainText, out string firstPart, out string secondPart)
        {
            var delimite = new char[] { '/', '\\' };
            var splt = mainText.Split(delimite);
            int pos = splt.Length;
            for (int i = 0; i < splt.Length; i++)
            {
                if (splt[i] == "MonitoreoAME")
                {
                    pos = i;
                    break;
                }
            }
            firstPart = string.Join("/", splt.Take(pos));
            secondPart = string.Join("/", splt.Skip(pos));
        }
        /// <summary>
        /// Builds AME_Ambos.zip in the folder of the first file and returns its path, or null if
        /// any input is missing or an error occurs.
        /// </summary>
        private string? UnificaAMEs(string AME_Viento, string AME_Inunda, string AME_Marea)
        {
            try
            {
                var AME_inf = new FileInfo(AME_Viento);
                var zipfiile = Path.Combine(AME_inf.Directory.FullName, "AME_Ambos.zip");

                // An existing AME_Ambos.zip is returned as is and is not rebuilt from the inputs.
                if (File.Exists(zipfiile))
                    return zipfiile;
                if (!File.Exists(AME_Viento))
                    return null;
                if (!File.Exists(AME_Inunda))
                    return null;
                if (!File.Exists(AME_Marea))
                    return null;

  

                // All three archives are extracted into the same folder, so files with the same
                // name overwrite one another.
                using (var zip = System.IO.Compression.ZipFile.Open(AME_Viento, System.IO.Compression.ZipArchiveMode.Read))
                {
                    System.IO.Compression.ZipFileExtensions.ExtractToDirectory(zip, AME_inf.Directory.FullName, true);
                }
                    
                using (var zip = System.IO.Compression.ZipFile.Open(AME_Inunda, System.IO.Compression.ZipArchiveMode.Read))
                {
                    System.IO.Compression.ZipFileExtensions.ExtractToDirectory(zip, AME_inf.Directory.FullName, true);
                }

                using (var zip = System.IO.Compression.ZipFile.Open(AME_Marea, System.IO.Compression.ZipArchiveMode.Read))
                {
                    System.IO.Compression.ZipFileExtensions.ExtractToDirectory(zip, AME_inf.Directory.FullName, true);
                }
                
                    using (var zip = System.IO.Compression.ZipFile.Open(zipfiile, System.IO.Compression.ZipArchiveMode.Create))
                {
                    // Every .Ame file in that folder is packed under its bare file name, including
                    // any that were already there before extraction.
                    foreach (var item in Directory.GetFiles(AME_inf.Directory.FullName, "*.Ame"))
                    {
                        var iteminf = new FileInfo(item);
                        System.IO.Compression.ZipFileExtensions.CreateEntryFromFile(zip, item, iteminf.Name);
                    }
                }
                
                // The extracted .Ame files are removed after packing, so only the zips remain in
                // the folder.
                foreach (var item in Directory.GetFiles(AME_inf.Directory.FullName, "*.Ame"))
                {
                    File.Delete(item);
                }
 

                return zipfiile;
            }
            catch (Exception e)
            {
                _logger.LogError(e, "UnificaAMEs");
                return null;
            }
        }
    }
}
