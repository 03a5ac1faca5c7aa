/*
 * Geocodes addresses through a GEOLOC HTTP API that works in jobs: a request or CSV upload creates
 * job IDs, each job is polled once a second until its status is "finished", then its results are
 * fetched or downloaded and deleted on the server. ProcesoResultado handles one address, checking
 * locally stored localizations first and calling the API only on a miss. ProcessFile handles a
 * whole CSV after checking the remaining quota. ConfigGeoloc must succeed before any API wrapper
 * is called, because it sets the client's base address. Both flows use partition 2 for every call.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Http.Json;
using System.Threading.Tasks;
using NorroRo.Common;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using System.Text;
using NorroRo.Common.GeoLOC;
using CsvHelper;
using System.Globalization;
using System.Threading;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using NorroRo.Locale;

namespace NorroRo.Core.Services
{
    /// <summary>
    /// Holds one HttpClient and the GEOLOC settings as instance state, so the settings read by
    /// ConfigGeoloc are shared by every wrapper call made on the same instance.
    /// </summary>
    public class ApiGeoLocService : BaseService
    {
        private readonly IConfiguration _configuration;
        private readonly ILogger<BaseService> _logger;
        /// <summary>
        /// These three fields are filled by ConfigGeoloc, each only once its key has been found, so
        /// they stay null until that check passes.
        /// </summary>
        private string UriGeoloc;
        private string User;
        private string Password;
        /// <summary>
        /// Each instance has its own client, made by the constructor; ConfigGeoloc sets its base
        /// address and Accept header.
        /// </summary>
        HttpClient client;
        /// <summary>
        /// Only the three-argument constructor creates these two helper services; the other
        /// constructors leave them null.
        /// </summary>
        private readonly ConfigurationService _configuracionService;
        private readonly LocalizacionService _localizacionService;
        /// <summary>
        /// This constructor leaves configuration, logger, client and both helper services unset, so
        /// ConfigGeoloc and ProcesoResultado would hit null references on an instance built this
        /// way.
        /// </summary>
        public ApiGeoLocService(ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
        }

        /// <summary>
        /// GeoLocService
        /// </summary>
        public ApiGeoLocService(IConfiguration configuration, ILogger<BaseService> logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            _configuration = configuration;
            _logger = logger;
            client = new HttpClient();
            // Both helper services get the same logger and database context as this service, so
            // localizations and quota counters are read from and written to the same database.
            _localizacionService = new LocalizacionService(_logger, applicationDbContext);
            _configuracionService = new ConfigurationService(_logger, applicationDbContext);
        }

        /// <summary>
        /// Geoloc para EficienciasServicesHelper
        /// </summary>
        public ApiGeoLocService(IConfiguration configuration, ILogger<BaseService> logger)
        {
            // This constructor runs the base type's parameterless constructor and gives no
            // database context. It also sets neither helper service, so on such an instance only
            // ConfigGeoloc and the endpoint wrappers can run.
            _configuration = configuration;
            _logger = logger;
            client = new HttpClient();
        }

        /// <summary>
        /// Reads the address only from request.Informacion[0, 1]. A stored localization for that
        /// text is returned as one result. Otherwise the address goes through one API job: submit,
        /// poll, fetch, store the first result, count one use and delete the job. Every outcome
        /// comes back as a ResponseGeoLoc with Estatus 1 or 0, never as an exception.
        /// </summary>
        public async Task<ResponseGeoLoc> ProcesoResultado(RequestGeoLoc request, string name, bool resultados_ = false)
        {
            List<ItemResponseGeoLoc> resultados = new List<ItemResponseGeoLoc>();
            // The same query text is saved below as DireccionQuery when an API result is stored,
            // so a later call with the identical text can be answered from the database.
            var resp_loc = await _localizacionService.ExisteLocalizacion(request.Informacion[0, 1]);
            if (resp_loc != null)
            {
                resultados.Add(new ItemResponseGeoLoc()
                {
                    ID = resp_loc.LocalizacionId,
                    Direccion = resp_loc.Direccion,
                    Latitud = resp_loc.Latitud,
                    Longitud = resp_loc.Longitud,
                    Calle = resp_loc.Calle,
                    Numero = resp_loc.Numero,
                    Colonia = resp_loc.Colonia,
                    CP = resp_loc.CP,
                    Localidad = resp_loc.Localidad,
                    Estado = resp_loc.Estado,
                    Pais = resp_loc.Pais,
                    Confiabilidad = resp_loc.Confiabilidad
                });
                // A stored hit returns TotalResultados 1 and never calls AddItemInfoGeoLoc, so
                // answers served from the database do not use up GEOLOC quota.
                return new ResponseGeoLoc()
                {
                    TotalResultados = resultados.Count,
                    Resultados = resultados,
                    Estatus = 1,
                    Mensaje = "ok"
                };
            }

            GenericResponse response;
            try
            {
                // When configuration fails, the caller gets the generic "No se obtuvieron
                // resultados." message, not ConfigGeoloc's specific Mensaje.
                if (ConfigGeoloc().Success)
                {
                    // On success, RawData carries the job ID from GeoDir. The (int) cast below
                    // unboxes it, which throws unless that ID is an int.
                    response = await GeoDir(request.Informacion[0, 1], 2);
                    if (response.Success)
                    {
                        var id = (int)response.RawData;
                        int timeout = 60;
                        var second = 0;
                        // second counts 0 to 60, so a job that never finishes gets 61 status calls
                        // and 60 one-second waits before the loop gives up. A failed status call
                        // simply waits and retries. Thread.Sleep blocks the current thread for
                        // each wait.
                        while (true)
                        {
                            response = await GetStatusGeoDir(2, id);
                            // If the call succeeds but Status is null, Equals throws a
                            // NullReferenceException, and the catch below turns it into Estatus 0.
                            if (response.Success)
                                if (response.RawData.Equals("finished"))
                                    break;
                            if (second == timeout)
                                break;
                            Thread.Sleep(1000);
                            second++;
                        }
                        // Reached both after "finished" and after the timeout, and the two cases
                        // are not told apart: the result is requested either way.
                        response = await GetResultGeoDir(2, id);
                        if (response.Success)
                        {
                            // The as-cast yields null if RawData is not a
                            // List<ResponseItemGeoResult>, so .Count would throw into the catch.
                            if ((response.RawData as List<ResponseItemGeoResult>).Count > 0)
                            {
                                // Every result is returned to the caller, but only this first one
                                // is stored as a localization.
                                var item = (response.RawData as List<ResponseItemGeoResult>).FirstOrDefault();
                                resultados = (response.RawData as List<ResponseItemGeoResult>).Select(i => new ItemResponseGeoLoc()
                                {
                                    Calle = i.datCatalle,
                                    Colonia = i.datColonia,
                                    Confiabilidad = i.datExactitud,
                                    CP = i.datCP.ToString(),
                                    Direccion = i.datFormattedAddress,
                                    Estado = i.datEstado,
                                    Latitud = i.datLatitude,
                                    Longitud = i.datLongitude,
                                    Pais = i.datPais,
                                    Numero = i.datNumero,
                                }).ToList();

                                await _localizacionService.AgregaLocalizacion(new TB_Localizacion()
                                {
                                    Estado = item.datEstado,
                                    Calle = item.datCatalle,
                                    Colonia = item.datColonia,
                                    Confiabilidad = item.datExactitud,
                                    CP = item.datCP.ToString(),
                                    Direccion = item.datFormattedAddress,
                                    DireccionQuery = request.Informacion[0, 1],
                                    Latitud = item.datLatitude,
                                    Longitud = item.datLongitude,
                                    Numero = item.datNumero,
                                    Pais = item.datPais
                                });
                            }
                            // Counts one use for every successful result fetch, including one that
                            // returned zero results.
                            await _configuracionService.AddItemInfoGeoLoc();
                            // Clears this job's result only; other jobs in partition 2 keep
                            // theirs.
                            await DeleteResultGeoDir(2, id);
                            // The count comes from the raw result list, so it is 0 when the API
                            // found nothing, while Estatus is still 1.
                            return new ResponseGeoLoc()
                            {
                                TotalResultados = (response.RawData as List<ResponseItemGeoResult>).Count,
                                Resultados = resultados,
                                Estatus = 1,
                                Mensaje = "ok"
                            };
                        }
                    }
                }
                // Reached when configuration, submission or result fetch fails. The job is not
                // deleted on the fetch-failure path.
                return new ResponseGeoLoc()
                {
                    Estatus = 0,
                    Mensaje = "No se obtuvieron resultados."
                };
            }
            catch (Exception ex)
            {
                // The exception message goes straight back to the caller and nothing is logged
                // here.
                return new ResponseGeoLoc()
                {
                    Estatus = 0,
                    Mensaje = ex.Message
                };
            }
        }

        /// <summary>
        /// Writes the uploaded CSV to a temporary file, rejects it when it is empty or over quota,
        /// and uploads it by its DIRECCION or COORDENADAS column. It then polls every returned job
        /// and, once all are finished, downloads the combined result file. On success it returns
        /// DownloadFileGeoDir's response, whose Mensaje carries the encoded result file name.
        /// </summary>
        public async Task<GenericResponse> ProcessFile(MemoryStream memory, string name)
        {
            memory.Position = 0;
            // The finally block deletes this file on every path inside the try, including the
            // early returns.
            string file_tmp = Path.GetTempFileName();
            try
            {
                if (ConfigGeoloc().Success)
                {
                    using (var file = new FileStream(file_tmp, FileMode.Create, FileAccess.Write))
                    {
                        var bytes = memory.ToArray();
                        file.Write(bytes, 0, bytes.Length);
                        // The caller's stream is closed here when configuration succeeds, so it
                        // cannot be read again after this call. On the configuration-failure path
                        // it is left open.
                        memory.Close();
                        memory.Dispose();
                    }

                    // Counts every line, header included. For example, a header plus 3 data rows
                    // gives 4, and a file with only a header gives 1, which is rejected just
                    // below.
                    int totalRegistros = 0;
                    using (var r = new StreamReader(file_tmp))
                    {
                        while (r.ReadLine() != null)
                        {
                            totalRegistros++;
                        }
                    }

                    if (totalRegistros <= 1) return new GenericResponse() { Mensaje = "No existen registros dentro del archivo." };

                    // disponibles is the quota left, and it is compared with the line count
                    // including the header. For example, with TotalItems 100 and ActualItems 97,
                    // disponibles is 3, and a header plus 3 rows (4 lines) returns the limit
                    // message.
                    var geolocInformation = await _configuracionService.GetTotalInfoGeoloc();
                    int disponibles = geolocInformation.TotalItems - geolocInformation.ActualItems;
                    if (totalRegistros > disponibles)
                    {
                        return new GenericResponse() { Mensaje = string.Format(CultureHelper.GetValue("GeoLocLimiteRebasara"), disponibles) };
                    }

                    using (var reader = new StreamReader(file_tmp))
                    using (var csv = new CsvReader(reader, CultureInfo.InvariantCulture, false))
                    {
                        // CsvHelper needs Read before ReadHeader to load the first row as the
                        // header. Contains on the string array matches the column names exactly,
                        // case included.
                        csv.Read();
                        csv.ReadHeader();
                        if (csv.HeaderRecord.Contains("DIRECCION") || csv.HeaderRecord.Contains("COORDENADAS"))
                        {
                            GenericResponse response = null;
                            // When both columns are present, DIRECCION wins and the file goes to
                            // the address endpoint.
                            if (csv.HeaderRecord.Contains("DIRECCION"))
                                response = await UpFileGeoDir(2, file_tmp, API_FILE_GEOLOC_TYPE.DIRECCION);
                            else if (csv.HeaderRecord.Contains("COORDENADAS"))
                                response = await UpFileGeoDir(2, file_tmp, API_FILE_GEOLOC_TYPE.COORDENADAS);
                            if (response.Success)
                            {
                                // A null resp from the upload would make the loop below throw; the
                                // outer catch turns that into ERROR.
                                var tasksIds = response.RawData as List<ResponseGeoDir>;
                                // second is reset to 0 whenever any job finishes, so the loop
                                // gives up only after 60 one-second waits in a row with no job
                                // finishing. Jobs that keep finishing can extend the total wait
                                // well past 60 seconds.
                                int timeout = 60;
                                var second = 0;
                                while (true)
                                {
                                    List<ResponseGeoDir> toRemove = new List<ResponseGeoDir>();
                                    foreach (var item in tasksIds)
                                    {
                                        // Each round makes one status call per job still pending.
                                        // A failed call leaves that job pending for the next
                                        // round.
                                        response = await GetStatusGeoDir(2, item.ID);
                                        if (response.Success)
                                            if (response.RawData.Equals("finished"))
                                            {
                                                toRemove.Add(item);
                                            }
                                    }
                                    if (toRemove.Count > 0)
                                    {
                                        foreach (var item in toRemove)
                                            tasksIds.Remove(item);
                                        second = 0;
                                    }
                                    if (tasksIds.Count == 0)
                                        break;
                                    // On timeout some jobs are still unfinished.
                                    if (second == timeout)
                                        break;
                                    Thread.Sleep(1000);
                                    second++;
                                }
                                // The rows of unfinished jobs would be missing from the download:
                                // the partition is cleared, as a download clears it, and the upload
                                // fails without counting its rows.
                                if (tasksIds.Count > 0)
                                {
                                    await DeleteAllResultGeoDir(2);
                                    return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR };
                                }
                                // Downloads every result in partition 2 as one file.
                                // DownloadFileGeoDir clears the partition after writing it, so the
                                // next upload starts empty.
                                response = await DownloadFileGeoDir(2);
                                if (response.Success)
                                {
                                    // Counts data rows only; the header line is subtracted.
                                    await _configuracionService.AddItemInfoGeoLoc(totalRegistros - 1);
                                    return response;
                                }
                            }
                            // Reached when the upload or the download fails; this returns
                            // ERROR with no message, as a timeout does.
                            return new DataBaseResponse()
                            {
                                dataBaseState = DataBaseState.ERROR
                            };
                        }
                        else
                        {
                            // The file has neither expected column, so nothing is uploaded and no
                            // quota is used.
                            return new GenericResponse()
                            {
                                Mensaje = CultureHelper.GetValue("ERROR_COLUMNA_DIRECCION")
                            };
                        }
                    }
                }

                // ConfigGeoloc failed. Its specific message is dropped and only the ERROR state
                // comes back.
                return new DataBaseResponse()
                {
                    dataBaseState = DataBaseState.ERROR
                };

            }
            catch (Exception ex)
            {
                // This catch also covers upload, polling and quota errors, not only the temporary
                // file write.
                _logger.LogError(ex, "Error al escribir archivo temporal.");
                return new DataBaseResponse()
                {
                    dataBaseState = DataBaseState.ERROR
                };

            }
            finally
            {
                // Removes only the upload copy. The file written by DownloadFileGeoDir is a
                // different temporary file and stays on disk.
                File.Delete(file_tmp);
            }
        }

        /// <summary>
        /// Comprueba si GEOLOC esta configurado.
        /// </summary>
        public GenericResponse ConfigGeoloc()
        {
            // The checks run in order: module flag, GEOLOC section, URI, USER, PASSWORD. Each
            // value is stored as soon as its key exists, so a later failure leaves earlier fields
            // set. The USER and PASSWORD failures return the same GEOLOC-URI message as the URI
            // check.
            if (!Config.ConfigManager.GetConfig().MODULO_GEOLOC)
                return new GenericResponse()
                {
                    Success = false,
                    Mensaje = "GEOLOC no se encuentra configurado. Contacte a WELTEZO."
                };

            if (!_configuration.GetSection("GEOLOC").Exists())
            {
                return new GenericResponse()
                {
                    Success = false,
                    Mensaje = "No se encuentra configurado GEOLOC. Contacte a WELTEZO."
                };
            }
            if (!_configuration.GetSection("GEOLOC:URI").Exists())
            {
                return new GenericResponse()
                {
                    Success = false,
                    Mensaje = "No se encuentra configurado GEOLOC-URI. Contacte a WELTEZO."
                };
            }
            UriGeoloc = _configuration["GEOLOC:URI"];
            if (!_configuration.GetSection("GEOLOC:USER").Exists())
            {
                return new GenericResponse()
                {
                    Success = false,
                    Mensaje = "No se encuentra configurado GEOLOC-URI. Contacte a WELTEZO."
                };
            }
            User = _configuration["GEOLOC:USER"];
            if (!_configuration.GetSection("GEOLOC:PASSWORD").Exists())
            {
                return new GenericResponse()
                {
                    Success = false,
                    Mensaje = "No se encuentra configurado GEOLOC-URI. Contacte a WELTEZO."
                };
            }
            Password = _configuration["GEOLOC:PASSWORD"];
            // BaseAddress can only be set before the client sends its first request, so a second
            // call keeps the address the first one set.
            if (client.BaseAddress == null)
                client.BaseAddress = new Uri(UriGeoloc);
            // Clearing before adding keeps exactly one JSON Accept value, however many times this
            // method runs on the same client.
            client.DefaultRequestHeaders.Accept.Clear();
            client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            return new GenericResponse()
            {
                Success = true
            };
        }

        /// <summary>
        /// Obtiene datos de Geocodificacion de una direccion.
        /// </summary>
        public async Task<GenericResponse> GeoDir(string direccion, int usuarioId)
        {
            try
            {
                // The address is escaped as a query value, so characters such as & or # in it stay
                // in it. The "1*" prefix is sent as shown. all={false} is rendered as "False".
                string query = $"GEO_DIR?u={usuarioId}&q=1*{Uri.EscapeDataString(direccion)}&all={false}";
                // The relative query is resolved against BaseAddress. Without a prior successful
                // ConfigGeoloc, BaseAddress is null and GetAsync throws, which the catch logs and
                // turns into an empty response.
                HttpResponseMessage response = await client.GetAsync(query);
                if (response.IsSuccessStatusCode)
                {
                    // A JSON null body gives a null responseGeo, and reading its ID then throws
                    // into the catch below.
                    var responseGeo = await response.Content.ReadFromJsonAsync<ResponseGeoDir>();

                    return new GenericResponse()
                    {
                        Success = true,
                        RawData = responseGeo.ID
                    };
                }

                // A non-success status returns an empty response without reading the body or
                // logging anything.
                return new GenericResponse()
                {

                };
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "GeoDir");
                return new GenericResponse()
                {

                };
            }
        }

        /// <summary>
        /// Obtiene estatus de Geocodificacion de una direccion.
        /// </summary>
        public async Task<GenericResponse> GetStatusGeoDir(int usuarioId, int id)
        {
            try
            {
                // The returned Status is compared with "finished" by both polling loops. Any other
                // value keeps them waiting.
                string query = $"GEO_STATUS?u={usuarioId}&id={id}";
                HttpResponseMessage response = await client.GetAsync(query);
                if (response.IsSuccessStatusCode)
                {
                    var responseGeo = await response.Content.ReadFromJsonAsync<ResponseGeoStatus>();

                    return new GenericResponse()
                    {
                        Success = true,
                        RawData = responseGeo.Status
                    };
                }

                return new GenericResponse()
                {
                };
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "GetStatusGeoDir");
                return new GenericResponse()
                {

                };
            }
        }

        /// <summary>
        /// Obtiene resultado de Geocodificacion de una direccion.
        /// </summary>
        public async Task<GenericResponse> GetResultGeoDir(int usuarioId, int id)
        {
            try
            {
                string query = $"GEO_RESULT?u={usuarioId}&id={id}&op=j";
                HttpResponseMessage response = await client.GetAsync(query);
                if (response.IsSuccessStatusCode)
                {
                    // RawData carries responseGeo.resp, which ProcesoResultado reads as a
                    // List<ResponseItemGeoResult>.
                    var responseGeo = await response.Content.ReadFromJsonAsync<ResponseGeoResult>();

                    return new GenericResponse()
                    {
                        Success = true,
                        RawData = responseGeo.resp
                    };
                }

                return new GenericResponse()
                {

                };
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "GetResultGeoDir");
                return new GenericResponse()
                {

                };
            }
        }

        /// <summary>
        /// Elimina todos los resultados de la partición del usuarioId.
        /// </summary>
        public async Task<GenericResponse> DeleteAllResultGeoDir(int usuarioId)
        {
            try
            {
                // The callers ignore this method's result, so a failed clear goes unnoticed apart
                // from the log entry written in the catch.
                string query = $"GEO_ELIMINAR_TODOS?u={usuarioId}";
                HttpResponseMessage response = await client.GetAsync(query);
                if (response.IsSuccessStatusCode)
                {
                    var responseGeo = await response.Content.ReadFromJsonAsync<ResponseDeleteGeo>();

                    return new GenericResponse()
                    {
                        Success = true,
                        RawData = responseGeo.resp
                    };
                }

                return new GenericResponse()
                {

                };
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "DeleteAllResultGeoDir");
                return new GenericResponse()
                {

                };
            }
        }

        /// <summary>
        /// Elimina un resultado de la partición del usuarioId.
        /// </summary>
        public async Task<GenericResponse> DeleteResultGeoDir(int usuarioId, int id)
        {
            try
            {
                // Deletes a single job's result, used by ProcesoResultado after fetching it.
                // ProcessFile relies on the whole-partition clear instead.
                string query = $"GEO_ELIMINAR?u={usuarioId}&id={id}";
                HttpResponseMessage response = await client.GetAsync(query);
                if (response.IsSuccessStatusCode)
                {
                    var responseGeo = await response.Content.ReadFromJsonAsync<ResponseDeleteGeo>();

                    return new GenericResponse()
                    {
                        Success = true,
                        RawData = responseGeo.resp
                    };
                }

                return new GenericResponse()
                {

                };
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "DeleteResultGeoDir");
                return new GenericResponse()
                {

                };
            }
        }

        /// <summary>
        /// Sube un Archivo CSV a la API GEOLOC.
        /// </summary>
        public async Task<GenericResponse> UpFileGeoDir(int usuarioId, string filePath, API_FILE_GEOLOC_TYPE tipo)
        {
            try
            {
                // Disposing the multipart content also disposes the StreamContent and the file
                // stream it wraps. That releases the temporary file before ProcessFile's finally
                // block deletes it.
                using (var multipartFormContent = new MultipartFormDataContent())
                {
                    //Load the file and set the file's Content-Type header
                    var fileStreamContent = new StreamContent(System.IO.File.OpenRead(filePath));
                    fileStreamContent.Headers.ContentType = new MediaTypeHeaderValue("text/csv");

                    //Add the file
                    multipartFormContent.Add(fileStreamContent, name: "file", fileName: $"{Guid.NewGuid().ToString()}.csv");
                    // tipo picks the upload endpoint: DIRECCION goes to GEO_UP_DIR and any other
                    // value goes to GEO_UP_COORD. all is sent as "False" either way.
                    string query = tipo == API_FILE_GEOLOC_TYPE.DIRECCION ? $"GEO_UP_DIR?u={usuarioId}&all={false}" : $"GEO_UP_COORD?u={usuarioId}&all={false}";

                    //Send it
                    var response = await client.PostAsync(query, multipartFormContent);

                    if (response.IsSuccessStatusCode)
                    {
                        // ProcessFile casts resp to List<ResponseGeoDir> to get the job IDs it
                        // polls.
                        var ids = await response.Content.ReadFromJsonAsync<ResponseGeoDirFile>();

                        return new GenericResponse()
                        {
                            Success = true,
                            RawData = ids.resp
                        };
                    }

                    return new GenericResponse()
                    {

                    };
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "UpFileGeoDir");
                return new GenericResponse()
                {

                };
            }
        }

        /// <summary>
        /// Descarga un archivo CSV desde la API GEOLOC
        /// </summary>
        public async Task<GenericResponse> DownloadFileGeoDir(int usuarioId)
        {
            try
            {
                string query = $"GEO_DOWNLOAD?u={usuarioId}&op={1}";
                HttpResponseMessage response = await client.GetAsync(query);
                if (response.IsSuccessStatusCode)
                {
                    // This temporary file is kept after the method returns. Only its file name,
                    // without the directory, is passed back.
                    string file_tmp = Path.GetTempFileName();
                    using (MemoryStream ms = new MemoryStream())
                    {
                        // The whole response body is buffered in memory before it is written to
                        // disk.
                        await response.Content.CopyToAsync(ms);
                        ms.Position = 0;
                        using (var file = new FileStream(file_tmp, FileMode.Create, FileAccess.Write))
                        {
                            ms.WriteTo(file);

                            string NameFile = Path.GetFileName(file_tmp);
                            var plainTextBytes = Encoding.UTF8.GetBytes(NameFile);
                            // The file name is UTF-8 encoded and then Base64 encoded, and the
                            // result travels in Mensaje, not in RawData.
                            var encodedText = Convert.ToBase64String(plainTextBytes);
                            // The partition is cleared only after the file has been written.
                            // Success is still true even if this clear fails.
                            await DeleteAllResultGeoDir(usuarioId);
                            return new GenericResponse()
                            {
                                Success = true,
                                Mensaje = encodedText
                            };
                        }
                    }
                }

                return new GenericResponse()
                {

                };
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "DownloadFileGeoDir");
                return new GenericResponse()
                {

                };
            }
        }
    }
}
