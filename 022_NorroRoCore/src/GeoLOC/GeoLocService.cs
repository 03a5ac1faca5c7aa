/*
 * Reads an uploaded Excel workbook of addresses, passes them to the Geoloc library for lookup, and
 * then writes or returns the results. Along the way it keeps a shared usage counter and stores
 * each location it gets back. ProcessFile copies the upload to a temp file, opens the first sheet
 * through OLE DB, checks for the DIRECCION column and the remaining quota, and hands the packed
 * addresses to WriteResultado. WriteResultado and ProcesoResultado share one flow: check the API
 * status, call the coordinate or address lookup, update the counter through ConfigurationService
 * and store each result row through LocalizacionService. WriteResultado streams rows into a CSV
 * temp file and returns its name, while ProcesoResultado first tries a stored location and returns
 * result objects. ExisteResultados reads TEMP_DIR, which only CrearCarpetaUsuarios assigns within
 * this class.
 */
using GeolocDLL;
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Data;
using System.IO;
using System.Text;
using System.Linq;
using System.Threading.Tasks;
using NorroRo.Common;
using NorroRo.Common.GeoLOC;
using Microsoft.Extensions.Logging;
using NorroRo.Core.Services;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using NorroRo.Locale;
using NorroRo.Config;

namespace NorroRo.Core.GeoLOC
{
    public class GeoLocService : BaseService
    {
        /// <summary>
        /// The same logger instance is handed to both helper services built in the constructor, so
        /// all three write under the BaseService category.
        /// </summary>
        private readonly ILogger<BaseService> _logger;        
        private readonly ConfigurationService _configuracionService;
        private readonly LocalizacionService _localizacionService;

        ///-------------------------------------------------------------------
        /// <resumen>
        /// Variable que nos indica donde se encuentra el directorio temporal del sistema.
        /// </resumen>
        ///-------------------------------------------------------------------
        public static string path_tmp_sistema;


        ///-------------------------------------------------------------------
        /// <resumen>
        /// Variable que nos indica donde se encuenta la carpeta de usuarios que se esta generando.
        /// </resumen>
        ///-------------------------------------------------------------------
        public string TEMP_DIR;


        ///-------------------------------------------------------------------
        /// <resumen>
        /// Constructor de la clase GeoLocService.
        /// </resumen>
        /// <paramname="logger">Log con la configuración para escribir logs.</param>
        /// <paramname="applicationDbContext">Contexto de base de datos.</param>
        /// -------------------------------------------------------------------
        public GeoLocService(ILogger<BaseService> logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            _logger = logger;
            // Both helper services are built here rather than injected, and they receive the same
            // ApplicationDbContext instance that is passed to the base class.
            _configuracionService = new ConfigurationService(_logger, applicationDbContext);
            _localizacionService = new LocalizacionService(_logger, applicationDbContext);
        }

        ///-------------------------------------------------------------------
        /// <resumen>
        /// Función para crear la carpeta Temporal de usuarios.
        /// </resumen>
        /// -------------------------------------------------------------------
        bool CrearCarpetaUsuarios()
        {
            // The static path_tmp_sistema must be set beforehand. If it is null, Path.Combine
            // throws before TEMP_DIR is assigned, and the catch logs the error and returns false.
            // CreateDirectory does nothing when the folder already exists, so a repeated call
            // still returns true.
            try
            {
                TEMP_DIR = Path.Combine(path_tmp_sistema, "Usuarios");
                Directory.CreateDirectory(TEMP_DIR);
                return true;
            }
            catch (Exception err)
            {
                _logger.LogError(err, "CrearCarpetaUsuarios");
                return false;
            }
        }

        ///-------------------------------------------------------------------
        /// <resumen>
        /// Función para iniciar la lectura del archivo de excel.
        /// </resumen>
        /// <paramname="memory">Archivo en memoria.</param>
        /// -------------------------------------------------------------------
        public async Task<GenericResponse> ProcessFile(MemoryStream memory, string name)
        {
            // On success the stream is closed and disposed inside the try below, so callers must
            // not use it after this call.
            memory.Position = 0;
            //Se crea archivo tmp para almacenar el contenido temporal
            string file_tmp = Path.GetTempFileName();

            // The using declaration ends with this try block, so the write handle on the temp file
            // is released before OLE DB opens the same file below. If copying fails, the temp file
            // is deleted and an error DataBaseResponse is returned instead of a message.
            try
            {
                using FileStream file = new(file_tmp, FileMode.Create, FileAccess.Write);
                //Se toman en arreglo de byte el archivo en memoria del request.
                byte[] bytes = memory.ToArray();
                //Se agrega el contenido al archivo temporal.
                file.Write(bytes, 0, bytes.Length);
                memory.Close();
                memory.Dispose();
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error al escribir archivo temporal.");
                File.Delete(file_tmp);
                return new DataBaseResponse()
                {
                    dataBaseState = DataBaseState.ERROR
                };
            }

            //Se toma el contenido del archivo tmp y se toman los datos necesarios, en este caso se tomán todos los registros.
            using OleDbConnection conn = new OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;data source=" + file_tmp + ";Extended Properties=\"Excel 12.0;HDR=YES\";");
            // The temporary copy is deleted once the connection is disposed, on every way out.
            conn.Disposed += (s, e) => File.Delete(file_tmp);
            // Opening needs the ACE OLE DB 12.0 provider. HDR=YES makes the first sheet row the
            // column names, so the counts and column list below exclude that row.
            conn.Open();
            
            //Se obtienen el nombre de las hojas del archivo de excel.
            DataTable schemaTable = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, new object[] { null, null, null, "TABLE" });
            // Sheet names are collected in schema order, but only the first one is queried below;
            // any other sheets are ignored.
            List<string> esquemaTablas = new List<string>();
            foreach (DataRow dataTableRow in schemaTable.Rows)
            {
                string tableName = dataTableRow["Table_Name"].ToString();
                esquemaTablas.Add(tableName);
            }

            //Si no existen pestañas se manda un mensaje.
            if (esquemaTablas.Count == 0)
                return new GenericResponse() { Mensaje = "No existen hojas dentro del archivo." };

            // Counts every data row of the first sheet, including rows whose address cell is
            // blank. This total sizes the buffer and is the figure the quota check compares, not
            // the number of addresses actually sent.
            string query = string.Format("SELECT Count(*) as Total FROM [{0}]", esquemaTablas.First());
            OleDbCommand cmd = new OleDbCommand(query, conn);
            int totalRegistros = 0;
            using (OleDbDataReader reader = cmd.ExecuteReader())
                if (reader.Read())
                    totalRegistros = reader.GetInt32(0);

            if (totalRegistros == 0)
                return new GenericResponse() { Mensaje = "No existen registros dentro del archivo." };

            //Se obtienen las columnas que existen.
            schemaTable = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, new Object[] { null, null, esquemaTablas.First() });
            // The ordinal of COLUMN_NAME is looked up once so that each schema row can be read by
            // position.
            int columnOrdinalForName = schemaTable.Columns["COLUMN_NAME"].Ordinal;
            List<string> cols = schemaTable.Rows.Cast<DataRow>()
                .Select(r => r.ItemArray[columnOrdinalForName].ToString())
                .ToList();

            // Processing continues only when every name in this list appears among the sheet's
            // columns. Intersect uses the default case-sensitive string comparison, so a header
            // spelled Direccion does not match. Example: cols {ID, DIRECCION} gives an
            // intersection of 1, equal to the list size, so the sheet is accepted.
            List<string> columnns = new List<string>() { "DIRECCION" };
            var result = columnns.Intersect(cols);

            // One row per sheet record. Slot 0 holds a 1-based sequence number and slot 1 holds
            // the address. Rows with empty addresses are skipped, so numbering has no gaps, and only
            // the rows filled are sent.
            string[,] Informacion = new string[totalRegistros, 2];
            if (columnns.Count == result.Count())
            {
                // This is the quota left before the upload. For example, TotalItems 1000 and
                // ActualItems 990 leave 10, so a sheet with 12 counted rows is rejected below with
                // the localized message formatted with 10.
                GeoLocInformation geolocInformation = await _configuracionService.GetTotalInfoGeoloc();
                int disponibles = geolocInformation.TotalItems - geolocInformation.ActualItems;
                query = string.Format("SELECT Count(*) as Total FROM [{0}]", esquemaTablas.First());
                cmd = new OleDbCommand(query, conn);

                int total_registros = 0;
                using (OleDbDataReader reader1 = cmd.ExecuteReader())
                    while (reader1.Read())
                        total_registros = reader1.GetInt32(0);

                // The rejection happens before any API call. The connection is closed, and the
                // using declaration then disposes it, which removes the temp copy.
                if (totalRegistros > disponibles)
                {
                    conn.Close();
                    return new GenericResponse() { Mensaje = string.Format(CultureHelper.GetValue("GeoLocLimiteRebasara"), disponibles) };
                }

                // Reads only the DIRECCION column. A null or empty cell is skipped without
                // advancing index, so the kept rows are packed at the front of the buffer and
                // numbered 1, 2, 3 without gaps.
                query = string.Format("SELECT DIRECCION FROM [{0}]", esquemaTablas.First());
                cmd = new OleDbCommand(query, conn);
                using (OleDbDataReader reader2 = cmd.ExecuteReader())
                {
                    int index = 0;
                    while (reader2.Read())
                    {
                        string direccion = reader2.IsDBNull(0) ? null : reader2.GetString(0);
                        if (string.IsNullOrEmpty(direccion))
                            continue;

                        Informacion[index, 0] = (index + 1).ToString();
                        Informacion[index, 1] = direccion.ToString();
                        index++;
                    }
                    // Trims the buffer to the rows actually filled. Array.Copy walks a rectangular
                    // array in row-major order, so copying index * 2 elements copies exactly the
                    // first index rows. With 5 sheet rows of which 2 are blank, index is 3 and 6
                    // elements move into a 3 by 2 array.
                    string[,] llenas = new string[index, 2];
                    Array.Copy(Informacion, llenas, index * 2);
                    Informacion = llenas;
                }

                // Setting Direccion = true makes WriteResultado call FuncObtenerCoordenadasGoogle
                // with the address rows. The user name is only used there for logging.
                conn.Close();

                //Inicia la petición de la información
                GenericResponse response = await WriteResultado(new RequestGeoLoc()
                {
                    Informacion = Informacion,
                    Direccion = true
                },
                name);

                return response;
            }
            else
            {
                conn.Close();
                return new GenericResponse() { Mensaje = CultureHelper.GetValue("ERROR_COLUMNA_DIRECCION") };
            }
        }

        ///-------------------------------------------------------------------
        /// <resumen>
        /// Función para obtener los resultados y escribirlos en un archivo temporal.
        /// </resumen>
        /// <paramname="request">Petición que será procesada dentro de la función.</param>
        /// <paramname="name">Nombre del usuario que esta actualmente en el sistema.</param>
        /// -------------------------------------------------------------------
        public async Task<GenericResponse> WriteResultado(RequestGeoLoc request, string name)
        {
            // j starts at 1 and grows after each written row. It only feeds the error log, where
            // it is the 1-based position of the row being handled when an exception was thrown.
            int j = 1;

            // The temp file is created before the try and is not deleted on any path here. On
            // success its name is what the caller receives.
            string file_tmp = Path.GetTempFileName();
            try
            {
                Geoloc geo = new Geoloc();
                //Se valida que no se haya llegado al limite de la API
                if (!geo.ObtenerStatusAPI())
                {
                    // When the library reports the daily limit as reached, nothing is queried,
                    // counted or written.
                    return new GenericResponse()
                    {
                        Success = false,
                        Mensaje = "Se ha llegado al límite del peticiones por día."
                    };
                }

                //Informacion de busquedas
                _logger.LogInformation($"El usuario {name} esta buscando {request.Informacion.Length / 2}.");
                System.Data.DataTable resultados;
                // Direccion picks the lookup: true calls FuncObtenerCoordenadasGoogle and false
                // calls FuncObtenerDireccionGoogle. Both receive the configured KEY_GEOLOC and the
                // Mexico flag, in a different argument order.
                if (request.Direccion)
                {
                    resultados = geo.FuncObtenerCoordenadasGoogle(request.Informacion, request.Mexico, ConfigManager.GetConfig().KEY_GEOLOC);
                }
                else
                {
                    resultados = geo.FuncObtenerDireccionGoogle(request.Informacion, ConfigManager.GetConfig().KEY_GEOLOC, request.Mexico);
                }

                // The counter call below adds the number of request rows, not total_resultados.
                // Informacion.Length counts every cell of the two-column array, so a 3 by 2 array
                // adds 6 / 2 = 3. The increment happens before the CSV is written, so it stays
                // even if writing fails later.
                int total_resultados = resultados.Rows.Count;

                //Incriementamos el contador
                await _configuracionService.AddItemInfoGeoLoc(request.Informacion.Length / 2);

                // The header names 12 columns, with an empty fifth name, matching the 12 values
                // writeItem emits per row. The header ends with a bare \n, while each row ends
                // through AppendLine.
                using (StreamWriter swriter = new StreamWriter(file_tmp))
                {
                    swriter.Write("ID,Direccion,Latitud,Longitud,,Numero,Colonia,CP,Localidad,Estado,Pais,Confiabilidad\n");

                    foreach (DataRow row in resultados.Rows)
                    {
                        StringBuilder stringb = new StringBuilder();

                        if (request.Direccion)
                        {
                            // Both branches produce the same layout. writeItem also stores the row
                            // in the database, so rows are persisted one by one while the file is
                            // being written.
                            await writeItem(stringb, row);
                        }
                        else
                        {
                            await writeItem(stringb, row);
                        }

                        swriter.Write(stringb.ToString());

                        j++;
                    }
                }

                // The caller gets only the temp file's name, not its full path, UTF-8 encoded and
                // then Base64 encoded in Mensaje. The file itself lives in the folder given by
                // Path.GetTempPath.
                string NameFile = Path.GetFileName(file_tmp);
                var plainTextBytes = System.Text.Encoding.UTF8.GetBytes(NameFile);
                string encodedText = Convert.ToBase64String(plainTextBytes);

                return new GenericResponse()
                {
                    Success = true,
                    Mensaje = encodedText
                };
            }
            catch (Exception ex)
            {
                // Any exception, including database or parse errors raised inside writeItem, ends
                // the loop. The exception text is returned as Mensaje with Success false.
                _logger.LogError(ex, "ProcesoResultado (Num_Reg:" + j + ")");
                return new GenericResponse()
                {
                    Success = false,
                    Mensaje = ex.Message
                };
            }
        }


        ///-------------------------------------------------------------------
        /// <resumen>
        /// Función para escribir un valor de una fila en formato CSV.
        /// </resumen>
        /// <paramname="sb">StringBuilder que se usará para escribir la fila.</param>
        /// <paramname="value">Texto a escribir.</param>
        /// <paramname="first">Si es la primera columna.</param>
        /// <paramname="last">Si es la última columna.</param>
        /// -------------------------------------------------------------------
        private void writeProperty(StringBuilder sb, string value, bool first, bool last)
        {
            // Every value is quoted and embedded quotes are doubled, so He said "hi" becomes "He
            // said ""hi""". Only the first column omits the leading comma, and only the last
            // closes the line. Replace is called on value, so a null value throws.
            if (!first)
                sb.Append(",\"");
            else
                sb.Append('"');

            sb.Append(value.Replace("\"", "\"\""));

            if (last)
                sb.AppendLine("\"");
            else
                sb.Append('"');
        }

        ///-------------------------------------------------------------------
        /// <resumen>
        /// Función para escribir la fila en el CSV y guardar la información en la base de datos.
        /// </resumen>
        /// <paramname="sb">StringBuilder que se usará para escribir la fila.</param>
        /// <paramname="row">Fila del datatable a escribir.</param>
        /// -------------------------------------------------------------------
        private async Task writeItem(StringBuilder sb, DataRow row)
        {
            // Columns are written in header order. Columns 2 and 3 turn the markers "-" and "*"
            // into "0", so those markers never reach the CSV.
            writeProperty(sb, row[0] == null ? "0" : row[0].ToString(), true, false);
            writeProperty(sb, row[1] == null ? "" : row[1].ToString(), false, false);
            writeProperty(sb, row[2] == null || row[2].ToString() == "-" || row[2].ToString() == "*" ? "0" : row[2].ToString(), false, false);

            writeProperty(sb, row[3] == null || row[3].ToString() == "-" || row[3].ToString() == "*" ? "0" : row[3].ToString(), false, false);
            writeProperty(sb, row[4] == null ? "" : row[4].ToString(), false, false);
            writeProperty(sb, row[5] == null ? "" : row[5].ToString(), false, false);
            writeProperty(sb, row[6] == null ? "" : row[6].ToString(), false, false);
            writeProperty(sb, row[7] == null ? "" : row[7].ToString(), false, false);
            writeProperty(sb, row[8] == null ? "" : row[8].ToString(), false, false);
            writeProperty(sb, row[9] == null ? "" : row[9].ToString(), false, false);
            writeProperty(sb, row[10] == null ? "" : row[10].ToString(), false, false);
            writeProperty(sb, row[11] == null ? "" : row[11].ToString(), false, true);

            // The same row is stored as a TB_Localizacion with the fields written above, except
            // the ID in column 0. Latitude and longitude go through double.Parse after the same
            // marker check, so a non-numeric value throws. In that case the row's text is already
            // built but has not yet reached the file, because WriteResultado writes it only after
            // this method returns.
            TB_Localizacion localizacion_ = new TB_Localizacion()
            {
                Direccion = row[1] == null ? "" : row[1].ToString(),
                Latitud = row[2] == null || row[2].ToString() == "-" || row[2].ToString() == "*" ? 0 : double.Parse(row[2].ToString()),
                Longitud = row[3] == null || row[3].ToString() == "-" || row[3].ToString() == "*" ? 0 : double.Parse(row[3].ToString()),
                Calle = row[4] == null ? "" : row[4].ToString(),
                Numero = row[5] == null ? "" : row[5].ToString(),
                Colonia = row[6] == null ? "" : row[6].ToString(),
                CP = row[7] == null ? "" : row[7].ToString(),
                Localidad = row[8] == null ? "" : row[8].ToString(),
                Estado = row[9] == null ? "" : row[9].ToString(),
                Pais = row[10] == null ? "" : row[10].ToString(),
                Confiabilidad = row[11] == null ? "" : row[11].ToString(),
            };

            await _localizacionService.AgregaLocalizacion(localizacion_);
        }


        ///-------------------------------------------------------------------
        /// <resumen>
        /// Función para procesar la petición.
        /// </resumen>
        /// <paramname="request">Información de la petición.</param>
        /// <paramname="name">Nombre del usuario que esta actualmente en el sistema.</param>
        /// <paramname="resultados_">Indica si se regresan los resultados en la respuesta.</param>
        /// -------------------------------------------------------------------
        public async Task<ResponseGeoLoc> ProcesoResultado(RequestGeoLoc request, string name, bool resultados_ = false)
        {
            List<ItemResponseGeoLoc> list = new List<ItemResponseGeoLoc>();
            // The stored-location lookup uses only the address in the first request row. On a hit,
            // one stored item is returned with Estatus 1, with no API call, quota check or counter
            // change, however many rows were sent and whatever resultados_ is.
            TB_Localizacion localizacion = await _localizacionService.ExisteLocalizacion(request.Informacion[0, 1]);
            if (localizacion != null)
            {
                list.Add(new ItemResponseGeoLoc()
                {
                    ID = localizacion.LocalizacionId,
                    Direccion = localizacion.Direccion,
                    Latitud = localizacion.Latitud,
                    Longitud = localizacion.Longitud,
                    Calle = localizacion.Calle,
                    Numero = localizacion.Numero,
                    Colonia = localizacion.Colonia,
                    CP = localizacion.CP,
                    Localidad = localizacion.Localidad,
                    Estado = localizacion.Estado,
                    Pais = localizacion.Pais,
                    Confiabilidad = localizacion.Confiabilidad,
                });

                return new ResponseGeoLoc()
                {
                    TotalResultados = list.Count,
                    Resultados = list,
                    Estatus = 1,
                    Mensaje = "ok"
                };
            }

            GeoLocInformation geolocInformation = await _configuracionService.GetTotalInfoGeoloc();
            // This asks only whether any quota remains, not whether the whole request fits. For
            // example, ActualItems 999 of 1000 still lets a 5-row request through.
            if (geolocInformation.ActualItems >= geolocInformation.TotalItems)
            {
                return new ResponseGeoLoc()
                {
                    TotalResultados = 0,
                    Resultados = null,
                    Estatus = 0,
                    Mensaje = CultureHelper.GetValue("GeoLocLimiteRebasado")
                };
            }

            // j is the 1-based position of the result row being handled. It pairs each result with
            // request row j - 1 for DireccionQuery, and it is logged if a row fails.
            int j = 1;
            try
            {
                Geoloc geo = new Geoloc();
                //Se valida que no se haya llegado al limite de la API
                if (!geo.ObtenerStatusAPI())
                {
                    return new ResponseGeoLoc()
                    {
                        Estatus = 0,
                        Mensaje = "Se ha llegado al límite del peticiones por día."
                    };
                }

                //Informacion de busquedas
                _logger.LogInformation($"El usuario {name} esta buscando {request.Informacion.Length / 2}.");
                System.Data.DataTable resultados;
                if (request.Direccion)
                {
                    resultados = geo.FuncObtenerCoordenadasGoogle(request.Informacion, request.Mexico, ConfigManager.GetConfig().KEY_GEOLOC);
                }
                else
                {
                    resultados = geo.FuncObtenerDireccionGoogle(request.Informacion, ConfigManager.GetConfig().KEY_GEOLOC, request.Mexico);
                }

                // Result rows are paired with request rows by position, since DireccionQuery takes
                // the text from Informacion[j - 1, 1]. ID and the coordinates go through int.Parse
                // and double.Parse, so a non-numeric value throws and ends the loop. Earlier rows
                // stay stored and counted.
                foreach (DataRow row in resultados.Rows)
                {
                    if (request.Direccion)
                    {
                        list.Add(new ItemResponseGeoLoc()
                        {
                            ID = row[0] == null ? 0 : int.Parse(row[0].ToString()),
                            Direccion = row[1] == null ? "" : row[1].ToString(),
                            Latitud = row[2] == null || row[2].ToString() == "-" || row[2].ToString() == "*" ? 0 : double.Parse(row[2].ToString()),
                            Longitud = row[3] == null || row[3].ToString() == "-" || row[3].ToString() == "*" ? 0 : double.Parse(row[3].ToString()),
                            Calle = row[4] == null ? "" : row[4].ToString(),
                            Numero = row[5] == null ? "" : row[5].ToString(),
                            Colonia = row[6] == null ? "" : row[6].ToString(),
                            CP = row[7] == null ? "" : row[7].ToString(),
                            Localidad = row[8] == null ? "" : row[8].ToString(),
                            Estado = row[9] == null ? "" : row[9].ToString(),
                            Pais = row[10] == null ? "" : row[10].ToString(),
                            Confiabilidad = row[11] == null ? "" : row[11].ToString(),
                        });

                        TB_Localizacion localizacion_ = new TB_Localizacion()
                        {
                            DireccionQuery = request.Informacion[j - 1, 1],
                            Direccion = row[1] == null ? "" : row[1].ToString(),
                            Latitud = row[2] == null || row[2].ToString() == "-" || row[2].ToString() == "*" ? 0 : double.Parse(row[2].ToString()),
                            Longitud = row[3] == null || row[3].ToString() == "-" || row[3].ToString() == "*" ? 0 : double.Parse(row[3].ToString()),
                            Calle = row[4] == null ? "" : row[4].ToString(),
                            Numero = row[5] == null ? "" : row[5].ToString(),
                            Colonia = row[6] == null ? "" : row[6].ToString(),
                            CP = row[7] == null ? "" : row[7].ToString(),
                            Localidad = row[8] == null ? "" : row[8].ToString(),
                            Estado = row[9] == null ? "" : row[9].ToString(),
                            Pais = row[10] == null ? "" : row[10].ToString(),
                            Confiabilidad = row[11] == null ? "" : row[11].ToString(),
                        };

                        await _localizacionService.AgregaLocalizacion(localizacion_);
                    }
                    else
                    {
                        list.Add(new ItemResponseGeoLoc()
                        {
                            ID = row[0] == null ? 0 : int.Parse(row[0].ToString()),
                            Direccion = row[1] == null ? "" : row[1].ToString(),
                            Latitud = row[2] == null || row[2].ToString() == "-" || row[2].ToString() == "*" ? 0 : double.Parse(row[2].ToString()),
                            Longitud = row[3] == null || row[3].ToString() == "-" || row[3].ToString() == "*" ? 0 : double.Parse(row[3].ToString()),
                            Calle = row[4] == null ? "" : row[4].ToString(),
                            Numero = row[5] == null ? "" : row[5].ToString(),
                            Colonia = row[6] == null ? "" : row[6].ToString(),
                            CP = row[7] == null ? "" : row[7].ToString(),
                            Localidad = row[8] == null ? "" : row[8].ToString(),
                            Estado = row[9] == null ? "" : row[9].ToString(),
                            Pais = row[10] == null ? "" : row[10].ToString(),
                            Confiabilidad = row[11] == null ? "" : row[11].ToString(),
                        });

                        TB_Localizacion localizacion_ = new TB_Localizacion()
                        {
                            DireccionQuery = request.Informacion[j - 1, 1],
                            Direccion = row[1] == null ? "" : row[1].ToString(),
                            Latitud = row[2] == null || row[2].ToString() == "-" || row[2].ToString() == "*" ? 0 : double.Parse(row[2].ToString()),
                            Longitud = row[3] == null || row[3].ToString() == "-" || row[3].ToString() == "*" ? 0 : double.Parse(row[3].ToString()),
                            Calle = row[4] == null ? "" : row[4].ToString(),
                            Numero = row[5] == null ? "" : row[5].ToString(),
                            Colonia = row[6] == null ? "" : row[6].ToString(),
                            CP = row[7] == null ? "" : row[7].ToString(),
                            Localidad = row[8] == null ? "" : row[8].ToString(),
                            Estado = row[9] == null ? "" : row[9].ToString(),
                            Pais = row[10] == null ? "" : row[10].ToString(),
                            Confiabilidad = row[11] == null ? "" : row[11].ToString(),
                        };

                        await _localizacionService.AgregaLocalizacion(localizacion_);
                    }

                    // The counter rises by one per result row, right after that row is stored.
                    // WriteResultado instead adds the request row count once, before writing.
                    await _configuracionService.AddItemInfoGeoLoc();

                    j++;
                }

                int total_resultados = resultados.Rows.Count;

                //Nos traemos la información de la petición.
                string[] datos = geo.ObtenerDatos();
                // ObtenerDatos is read after the loop, and its slots 0 to 3 fill Resultados,
                // Nulos, Peticiones and PeticionesAPI, with null slots read as 0. When resultados_
                // is false, the list built above is dropped and only the totals are returned.
                return new ResponseGeoLoc()
                {
                    TotalResultados = total_resultados,
                    Resultados = resultados_ ? list : null,
                    Datos = new Datos()
                    {
                        Resultados = datos[0] == null ? 0 : int.Parse(datos[0]),
                        Nulos = datos[1] == null ? 0 : int.Parse(datos[1]),
                        Peticiones = datos[2] == null ? 0 : int.Parse(datos[2]),
                        PeticionesAPI = datos[3] == null ? 0 : int.Parse(datos[3]),
                    },
                    Estatus = 1,
                    Mensaje = "ok"
                };
            }
            catch (Exception ex)
            {
                // The error reply carries only the exception text and Estatus 0, with no totals.
                _logger.LogError(ex, "ProcesoResultado (Num_Reg:" + j + ")");
                return new ResponseGeoLoc()
                {
                    Estatus = 0,
                    Mensaje = ex.Message
                };
            }
        }

        ///-------------------------------------------------------------------
        /// <resumen>
        /// Función para verificar la existencia de resultados acutales.
        /// </resumen>
        /// <paramname="userName">Nombre de la carpeta Temporal.</param>
        /// -------------------------------------------------------------------
        public Object ExisteResultados(string userName)
        {
            // TEMP_DIR must already hold a value, as set by CrearCarpetaUsuarios, because
            // Path.Combine throws on a null part. The method only tests whether Resultado.csv
            // exists under the user's folder and answers Estatus 1 or 0 in an anonymous object.
            string file_path = Path.Combine(TEMP_DIR, userName, "Resultado", "Resultado.csv");
            if (File.Exists(file_path))
                return new { Estatus = 1, };
            else
                return new { Estatus = 0 };
        }
    }
}
