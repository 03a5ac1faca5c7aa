/*
 * Manages grouping zones, whose definitions live in one list loaded and saved through
 * ConfigurationService and whose shapefiles live in TMP_SISTEMA/ShapeStore/<NombreZona>.
 * ProcesaShape first checks that the name is new and copies the uploaded zip to a temporary file.
 * It then extracts the .shp, .shx and .dbf entries into the zone folder, converts the shape with
 * ShapeToGeoJson, and appends the zone to the list and saves it. EliminaZonaAgrupacion removes the
 * zone from the list, saves the list and only then deletes the folder. Both paths pass the folder
 * through IsInShapeStore before creating or deleting it.
 */
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using NorroRo.Calculo;
using NorroRo.Common;
using NorroRo.Database.Models;
using NorroRo.Locale;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading.Tasks;

namespace NorroRo.Core.Services
{
    public class AgrupacionShapeService : BaseService
    {
        private readonly IConfiguration _configuration;
        private readonly ILogger _logger;
        private readonly ConfigurationService _configurationService;
        public AgrupacionShapeService(ILogger logger, IConfiguration configuration, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            _logger = logger;
            _configuration = configuration;
            // The configuration service shares this service's logger and database context.
            _configurationService = new ConfigurationService(_logger, applicationDbContext);
        }

        /// <summary>
        /// Each outcome has its own message: no zones, an unknown id, or a failed save; the folder
        /// is deleted only after the shortened list was saved.
        /// </summary>
        public async Task<GenericResponse> EliminaZonaAgrupacion(Guid ZonaId)
        {
            List<ZonasAgrupacion> zonasAgrupacion = await _configurationService.GetZonasAgrupacion();

            if (zonasAgrupacion.Count == 0)
                return new GenericResponse { Mensaje = "No existen zonas por eliminar." };

            ZonasAgrupacion zona = zonasAgrupacion.FirstOrDefault(i => i.ZonaId.Equals(ZonaId));

            if (zona is null)
            {
                return new GenericResponse { Mensaje = "La zona de agrupación no existe." };
            }

            if (zonasAgrupacion.Remove(zona))
            {
                if (await _configurationService.UpdateZonasAgrupacion(zonasAgrupacion))
                {
                    string webRootPath = _configuration["TMP_SISTEMA"];
                    string path_dir_shape = Path.Combine(webRootPath, "ShapeStore", zona.NombreZona);
                    // Deletion happens only for a path strictly inside ShapeStore, and a missing
                    // folder is not treated as an error.
                    if (IsInShapeStore(Path.Combine(webRootPath, "ShapeStore"), path_dir_shape) && Directory.Exists(path_dir_shape))
                        Directory.Delete(path_dir_shape, true);

                    return new GenericResponse { Success = true, Mensaje = "Se ha eliminado la zona de agrupación." };
                }
            }

            return new GenericResponse { Mensaje = "Ha ocurrido un error al eliminar la zona de agrupación." };
        }

        /// <summary>
        /// Returns null both when no zones exist and when none has the given id.
        /// </summary>
        public async Task<ZonasAgrupacion> GetZonaAgrupacion(Guid ZonaId)
        {
            List<ZonasAgrupacion> zonasAgrupacion = await _configurationService.GetZonasAgrupacion();

            if (zonasAgrupacion.Count == 0)
                return null;

            return zonasAgrupacion.FirstOrDefault(i => i.ZonaId.Equals(ZonaId));
        }

        public async Task<List<ZonasAgrupacion>> GetZonas()
        {
            return await _configurationService.GetZonasAgrupacion();
        }

        public async Task<GenericResponse> ProcesaShape(MemoryStream memory, ZonasAgrupacion agrupacion)
        {
            try
            {
                List<ZonasAgrupacion> zonasAgrupacion = await _configurationService.GetZonasAgrupacion();

                // Zone names must be unique; string == is an exact, case-sensitive comparison.
                if (zonasAgrupacion.FirstOrDefault(i => i.NombreZona == agrupacion.NombreZona) != null)
                {
                    return new GenericResponse
                    {
                        Mensaje = $"La zona de agrupación con el identifiacodr {agrupacion.NombreZona} ya existe."
                    };
                }

                memory.Position = 0;
                // The whole stream is written to a temporary file so ZipFile can open it by path;
                // the caller's stream is closed here and cannot be reused.
                string file_tmp = Path.GetTempFileName();

                try
                {
                    using (FileStream file = new(file_tmp, FileMode.Create, FileAccess.Write))
                    {
                        byte[] bytes = memory.ToArray();
                        file.Write(bytes, 0, bytes.Length);
                        memory.Close();
                        memory.Dispose();
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "Error al escribir archivo temporal.");

                    return new GenericResponse { Mensaje = "Error al procesar el Shape." };
                }

                string webRootPath = _configuration["TMP_SISTEMA"];
                string path_dir_shape = Path.Combine(webRootPath, "ShapeStore", agrupacion.NombreZona);

                // Rejects names that resolve outside ShapeStore or to ShapeStore itself before any
                // folder is created.
                if (!IsInShapeStore(Path.Combine(webRootPath, "ShapeStore"), path_dir_shape))
                {
                    return new GenericResponse { Mensaje = "El nombre de la zona de agrupación no es válido." };
                }

                if (!Directory.Exists(path_dir_shape))
                    Directory.CreateDirectory(path_dir_shape);

                string shape_file = "";

                using (ZipArchive zip = ZipFile.Open(file_tmp, ZipArchiveMode.Read))
                {
                    if (zip.Entries.Count == 0)
                    {
                        return new GenericResponse
                        {
                            Success = false,
                            Mensaje = CultureHelper.GetValue("ERROR_ZIP_VACIO")
                        };
                    }

                    // Each pick is the first entry, in archive order, whose full path contains the
                    // extension text anywhere; for example "data/zona.shp" matches ".shp".
                    ZipArchiveEntry shpFile = zip.Entries.FirstOrDefault(i => i.FullName.Contains(".shp"));
                    ZipArchiveEntry shxFile = zip.Entries.FirstOrDefault(i => i.FullName.Contains(".shx"));
                    ZipArchiveEntry dbfFile = zip.Entries.FirstOrDefault(i => i.FullName.Contains(".dbf"));

                    if (shpFile is null || shxFile is null || dbfFile is null)
                        return new GenericResponse { Success = false, Mensaje = CultureHelper.GetValue("ERROR_ZIP_NO_ARCHIVOS_VALIDO") };

                    // Files are extracted under Name, which drops folders inside the archive, and
                    // existing files are overwritten; shape_file keeps the .shp path for the
                    // conversion.
                    shape_file = Path.Combine(path_dir_shape, shpFile.Name);
                    shpFile.ExtractToFile(shape_file, true);
                    shxFile.ExtractToFile(Path.Combine(path_dir_shape, shxFile.Name), true);
                    dbfFile.ExtractToFile(Path.Combine(path_dir_shape, dbfFile.Name), true);
                }

                ShapeToGeoJson shapeToGeoJson = new(_logger);

                var response = shapeToGeoJson.GeneraGeoJSON(shape_file, agrupacion.COBERTURA, null);

                // On a failed conversion the zone folder is deleted and the converter's response
                // is returned unchanged.
                if (!response.Success)
                {
                    Directory.Delete(path_dir_shape, true);
                    return response;
                }

                // The stored zone points at the extracted .shp file.
                agrupacion.FileName = shape_file;
                zonasAgrupacion.Add(agrupacion);

                // On a successful save the converter's response is returned; otherwise the folder
                // is deleted, so no files remain for a zone that was not recorded.
                if (await _configurationService.UpdateZonasAgrupacion(zonasAgrupacion))
                {
                    return response;
                }

                Directory.Delete(path_dir_shape, true);

                return new GenericResponse(false, "Ha ocurrido un error al guardar el shape.");
            }
            catch (Exception ex)
            {
                _logger.LogError("ProcesaShape", ex);
                return new GenericResponse { Mensaje = ex.Message };
            }
        }

        /// <summary>
        /// Both paths are made absolute, and the root gets a trailing separator so a sibling such
        /// as "ShapeStoreOld" fails the prefix test, while the length test rejects the store
        /// itself. For store "/t/ShapeStore": zone "" gives "/t/ShapeStore", shorter than
        /// "/t/ShapeStore/", so false; "../x" gives "/t/x", false; "A" gives "/t/ShapeStore/A",
        /// true. The comparison is ordinal, so case must match.
        /// </summary>
        private static bool IsInShapeStore(string storeDir, string path)
        {
            string root = Path.GetFullPath(storeDir);
            if (!root.EndsWith(Path.DirectorySeparatorChar))
                root += Path.DirectorySeparatorChar;
            string full = Path.GetFullPath(path);
            return full.StartsWith(root, StringComparison.Ordinal) && full.Length > root.Length;
        }
    }
}
