/*
 * Manages insurance portfolio records (TB_Cartera) in the application database: importing policy
 * files into a new or existing portfolio, merging portfolios, listing, deleting and restoring
 * them, and running pre-evaluation checks on their policies. An import writes the uploaded bytes
 * to a temp file and unwraps a ZIP holding one file. It then reads Access, Excel or SQLite data
 * through ProcessFile to learn the portfolio type and line of business, applies licence checks,
 * validates rows with the ValidaAccess subclass from GetValidateService and writes them with the
 * IInsertFile from GetInsertService. Each temp path an import creates is recorded in a list that
 * the public ImportaCartera overloads delete in a finally block; the validation error report is
 * never added to that list, and its encoded name is returned instead. All members share the one
 * ApplicationDbContext from BaseService, while the SignalR hub context and IConfiguration exist
 * only when a constructor that takes them was used.
 */
using CsvHelper;
using CsvHelper.Configuration;

using DocumentFormat.OpenXml.Spreadsheet;

using WELTEZO.WebAuth.Models.Entities;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Common.Tarifas;
using NorroRo.Common.ViewsModels;
using NorroRo.Config;
using NorroRo.Core.ServicesHub;
using NorroRo.Database.Data;
using NorroRo.Database.Models.Entity;
using NorroRo.Input;
using NorroRo.Input.Convert;
using NorroRo.Input.Validation;
using NorroRo.Locale;

using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading.Tasks;

using GenericResponse = NorroRo.Common.GenericResponse;
using Polizas = NorroRo.Database.Models.Entity.TB_Poliza;


namespace NorroRo.Core.Services;

/// <summary>
/// The constructor used decides what is available: configuration is set only by the four-argument
/// constructor, and hub progress messages in CombinaCarteras are sent only when a hub context was
/// supplied.
/// </summary>
public class CarteraService : BaseService
{
    private readonly Microsoft.Extensions.Logging.ILogger _logger;
    /// <summary>
    /// Null unless the constructor taking IConfiguration was used; read for the TMP_SISTEMA
    /// directory by the delete helpers and passed on to InsertRegulatorioHidro.
    /// </summary>
    private readonly Microsoft.Extensions.Configuration.IConfiguration configuration;
    /// <summary>
    /// Null for the logger-and-context constructor; CombinaCarteras checks it for null before every
    /// progress report.
    /// </summary>
    private readonly Microsoft.AspNetCore.SignalR.IHubContext<NotificationHub> _hubContext;

    /// <summary>
    /// Leaves configuration and _hubContext null, so members that read TMP_SISTEMA or report hub
    /// progress run without those dependencies.
    /// </summary>
    public CarteraService( Microsoft.Extensions.Logging.ILogger logger, Database.Models.ApplicationDbContext applicationDbContext) :
        base(applicationDbContext)
    {
        _logger = logger;
    }

    /// <summary>
    /// Adds the hub context for progress reporting but still leaves configuration null.
    /// </summary>
    public CarteraService(
        Microsoft.AspNetCore.SignalR.IHubContext<NotificationHub> hubContext,
        Microsoft.Extensions.Logging.ILogger logger,
        Database.Models.ApplicationDbContext applicationDbContext) : base(applicationDbContext)
    {
        _hubContext = hubContext;
        _logger = logger;
    }

    /// <summary>
    /// The only constructor that sets every field.
    /// </summary>
    public CarteraService(Microsoft.Extensions.Configuration.IConfiguration configuration,
        Microsoft.AspNetCore.SignalR.IHubContext<NotificationHub> hubContext,
        Microsoft.Extensions.Logging.ILogger logger,
        Database.Models.ApplicationDbContext applicationDbContext) : base(applicationDbContext)
    {
        this.configuration = configuration;
        _hubContext = hubContext;
        _logger = logger;
    }

    /// <summary>
    /// Picks the inserter from the portfolio type read from the file, not from the cartera entity.
    /// REGULATORIA splits by line of business: SISMO gets the Sismo inserter and every other Ramo
    /// (HIDRO, AMBOS or anything else) gets the Hidro inserter, the only one that also receives
    /// configuration. Each inserter gets the same logger, target cartera, file metadata and
    /// context, plus the optional notification and tariff services unchanged.
    /// </summary>
    private IInsertFile GetInsertService(TypeImportDB typeAccess, Database.Models.Entity.TB_Cartera cartera, IHubService noticationService = null, ITarifaService tarifaService = null)
    {
        if (typeAccess.TipoCartera == TIPO_CARTERA.ACTUALIZADA)
        {
            return new InsertActualizado(_logger, cartera, typeAccess, _applicationDbContext, noticationService, tarifaService);
        }
        else if (typeAccess.TipoCartera == TIPO_CARTERA.REGULATORIA)
        {
            if (typeAccess.Ramo == RAMO.SISMO)
                return new InsertRegulatorioSismo(_logger, cartera, typeAccess, _applicationDbContext, noticationService, tarifaService);
            else
                return new InsertRegulatorioHidro(_logger, cartera, typeAccess, _applicationDbContext, configuration, noticationService, tarifaService);
        }
        else if (typeAccess.TipoCartera == TIPO_CARTERA.CUMULOS)
        {
            return new InsertCumulo(_logger, cartera, typeAccess, _applicationDbContext, noticationService, tarifaService);
        }
        else if (typeAccess.TipoCartera == TIPO_CARTERA.RNV)
        {
            return new InsertRNV(_logger, cartera, typeAccess, _applicationDbContext, noticationService, tarifaService);
        }

        // Reached for any other TipoCartera value; the message formats the entity's type, which by
        // this point equals the file's type in both import paths.
        throw new NotImplementedException(string.Format("Inserción de tipo de cartera {0}, no implementanda.", cartera.TipoCartera));
    }

    /// <summary>
    /// Mirrors the branches of GetInsertService, so the validator and inserter of one import come
    /// from the same type and Ramo branch; that matters because the validator's CamposDinamicos are
    /// handed to the inserter afterwards. toleranciaErrores is passed through unchanged.
    /// </summary>
    private ValidaAccess GetValidateService(TypeImportDB typeAccess, bool toleranciaErrores, IHubService noticationService = null)
    {
        if (typeAccess.TipoCartera == TIPO_CARTERA.ACTUALIZADA)
        {
            return new ValidaAccessActualizada(_logger, typeAccess, toleranciaErrores, noticationService);
        }
        else if (typeAccess.TipoCartera == TIPO_CARTERA.REGULATORIA)
        {
            if (typeAccess.Ramo == RAMO.SISMO)
                return new ValidaAccessRegulatoriaSismo(_logger, typeAccess, toleranciaErrores, noticationService);
            else
                return new ValidaAccessRegulatoriaHidro(_logger, typeAccess, toleranciaErrores, noticationService);
        }
        else if (typeAccess.TipoCartera == TIPO_CARTERA.CUMULOS)
        {
            return new ValidaAccessCumulo(_logger, typeAccess, toleranciaErrores, noticationService);
        }
        else if (typeAccess.TipoCartera == TIPO_CARTERA.RNV)
        {
            return new ValidaAccessNoValuable(_logger, typeAccess, toleranciaErrores, noticationService);
        }

        throw new NotImplementedException("No existe el tipo de implementación");
    }

    /// <summary>
    /// Entry point for loading a file into a portfolio that already exists. ImportaCarteraExistente
    /// fills the list as it creates temp files, and the finally block deletes them whether the
    /// import returns normally or throws, including the NotImplementedException for an unknown file
    /// type.
    /// </summary>
    public async Task<DataBaseResponse> ImportaCartera(Database.Models.Entity.TB_Cartera cartera,
        Guid AppUserId, byte[] streamedFileContent, TYPE_FILE typeFile,
        IHubService noticationService = null,
        ITarifaService tarifaService = null)
    {
        List<string> tempFiles = new List<string>();
        try
        {
            return await ImportaCarteraExistente(tempFiles, cartera, AppUserId, streamedFileContent, typeFile, noticationService, tarifaService);
        }
        finally
        {
            DeleteTempFiles(tempFiles);
        }
    }

    /// <summary>
    /// Returns ERROR when the temp write fails, the archive or file cannot be read, a licence check
    /// fails or the file's type differs from the portfolio's. It returns VALIDATION_ERROR with an
    /// encoded report name when row validation fails. Otherwise it inserts the rows, merges dynamic
    /// fields into CustomFields and returns OK with the portfolio id.
    /// </summary>
    private async Task<DataBaseResponse> ImportaCarteraExistente(List<string> tempFiles, Database.Models.Entity.TB_Cartera cartera,
        Guid AppUserId, byte[] streamedFileContent, TYPE_FILE typeFile,
        IHubService noticationService,
        ITarifaService tarifaService)
    {
        // Path.GetTempFileName creates an empty file on disk, so the path is registered for
        // cleanup before anything else can fail.
        string file_tmp = Path.GetTempFileName();
        tempFiles.Add(file_tmp);

        try
        {
            // write buffer
            using (var fs = new FileStream(file_tmp, FileMode.Create, FileAccess.Write))
            {
                // The whole upload is held in memory and written in one call; an empty array
                // leaves an empty file for the readers below.
                fs.Write(streamedFileContent, 0, streamedFileContent.Length);
            }
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al escribir archivo temporal.");
            return new DataBaseResponse { dataBaseState = DataBaseState.ERROR };
        }

        GenericResponse response;

        if (typeFile == TYPE_FILE.ZIP)
        {
            // On success the extracted entry replaces the ZIP as the working file and its detected
            // type replaces typeFile, so the branches below see a plain Access, Excel or SQLite
            // file; the ZIP path itself is still in tempFiles.
            response = ProcessZipFile(file_tmp);
            if (response.Success)
            {
                InfoFileImportZip info = response.RawData as InfoFileImportZip;
                file_tmp = info.pathFile;
                tempFiles.Add(file_tmp);
                typeFile = info.type;
            }
            else
            {
                return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, Mensaje = response.Mensaje };
            }
        }

        ProcessFile process = new ProcessFile(_logger);

        // On success each reader returns a GenericResponse whose RawData is the TypeImportDB
        // metadata (portfolio type, Ramo) that drives the rest of the import.
        if (typeFile == TYPE_FILE.ACCESS)
            response = process.ProcesaAccess(file_tmp);
        else if (typeFile == TYPE_FILE.EXCEL)
        {
            // In this overload Excel always goes through OpenXML and is then converted to a SQLite
            // file on every platform, so validation and insert read the SQLite copy; the
            // new-portfolio overload uses ProcesaExcel on Windows instead.
            response = process.ProcesaOpenXML(file_tmp);

            if (response.Success)
            {
                TypeImportDB typeImportDB = response.RawData as TypeImportDB;

                ExcelToSqlite excelToSqlite = new ExcelToSqlite(_logger);

                try
                {
                    string sqlite_tmp = Path.GetTempFileName();
                    tempFiles.Add(sqlite_tmp);
                    // Convert writes into the pre-created temp path and returns the path to use,
                    // or null on failure; the path is listed before the call so it is removed even
                    // if Convert throws.
                    file_tmp = excelToSqlite.Convert(file_tmp, typeImportDB, sqlite_tmp);
                    if (file_tmp == null)
                        return new DataBaseResponse
                        {
                            dataBaseState = DataBaseState.ERROR,
                            Mensaje = "Ha ocurrido un error al procesar el archivo Excel."
                        };
                }
                catch (Exception ex)
                {
                    return new DataBaseResponse
                    {
                        dataBaseState = DataBaseState.ERROR,
                        Mensaje = string.Format("Ha ocurrido un error al procesar el archivo Excel. {0}", ex.Message)
                    };
                }

                // The converted file is read again, and this SQLite response, not the OpenXML one,
                // is what typeAccess is taken from below.
                response = process.ProcesaSQLITE(file_tmp);
            }
        }
        else if (typeFile == TYPE_FILE.SQLITE)
            response = process.ProcesaSQLITE(file_tmp);
        else
            throw new NotImplementedException("Archivo no implementado");

        TypeImportDB typeAccess;

        if (response.Success)
        {
            // A successful response is expected to carry TypeImportDB; the hard cast throws if
            // RawData holds anything else.
            typeAccess = (TypeImportDB)response.RawData;
        }
        else
        {
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.ERROR,
                Mensaje = response.Mensaje,
            };
        }

        #region "Validar Permisos"

        // Licence checks run after the file is read because the portfolio type and line of
        // business come from the file itself. Regulatory portfolios and the HIDRO or AMBOS
        // lines need region 52 enabled.
        if (!ConfigManager.GetConfig().ACTUALIZADAS && typeAccess.TipoCartera == TIPO_CARTERA.ACTUALIZADA)
        {
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.ERROR,
                Mensaje = CultureHelper.GetValue("ERROR_NO_AUTORIZADO_TIPO_EVALUACION"),
            };
        }

        if (!ConfigManager.GetConfig().REGULATORIAS && typeAccess.TipoCartera == TIPO_CARTERA.REGULATORIA)
        {
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.ERROR,
                Mensaje = CultureHelper.GetValue("ERROR_NO_AUTORIZADO_TIPO_EVALUACION"),
            };
        }

        if (!ConfigManager.GetConfig().REGION.Contains(52) && typeAccess.TipoCartera == TIPO_CARTERA.REGULATORIA)
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.ERROR,
                Mensaje = CultureHelper.GetValue("ERROR_NO_AUTORIZADO_TIPO_EVALUACION"),
            };

        if (!ConfigManager.GetConfig().REGION.Contains(52) && (typeAccess.Ramo == RAMO.HIDRO || typeAccess.Ramo == RAMO.AMBOS))
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.ERROR,
                Mensaje = CultureHelper.GetValue("ERROR_NO_AUTORIZADO_TIPO_EVALUACION"),
            };

        #endregion

        // The target portfolio keeps its type: a file of another type is refused, and the message
        // is formatted with the file's type first and the portfolio's second.
        if (cartera.TipoCartera != typeAccess.TipoCartera)
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.ERROR,
                Mensaje = string.Format(CultureHelper.GetValue("ERROR_TIPO_POLIZA_NO_COINCIDE"), typeAccess.TipoCartera.ToString(), cartera.TipoCartera.ToString())
            };

        // Reads the exhaustive-validation setting from stored configuration and passes it to the
        // validator as toleranciaErrores.
        bool toleranciaErrores = await new ConfigurationService(_logger, _applicationDbContext).GetConfigValidateExhaustive();
        ValidaAccess valida = this.GetValidateService(typeAccess, toleranciaErrores, noticationService);
        // Validation reads the same working file the inserter reads next; on failure its RawData
        // holds the List<FieldValidator> written to the report below.
        response = valida.ValidaFile(file_tmp, typeAccess);

        if (response.Success)
        {
            #region "Insertar" 

            IInsertFile insert = this.GetInsertService(typeAccess, cartera, noticationService, tarifaService);
            // Dynamic columns found during validation are handed to the inserter, so validation
            // must run first, on this same file.
            insert.CamposDinamicos = valida.CamposDinamicos;
            response = insert.InsertaFile(file_tmp);

            if (response.Success)
            {
                string dynamicIndexFields = null;

                // Dynamic fields are saved only when validation found some. With no stored
                // CustomFields the new set is serialized as is. Otherwise the stored set is
                // deserialized, combined with the new one by Union, which keeps each element once
                // under its default equality, and serialized back.
                if (valida.CamposDinamicos != null)
                {
                    if (cartera.CustomFields == null)
                    {
                        dynamicIndexFields = DynamicFields.SerializeIndexDynamicFields(valida.CamposDinamicos);
                        cartera.CustomFields = dynamicIndexFields;
                    }
                    else
                    {
                        cartera.CustomFields = DynamicFields.SerializeIndexDynamicFields(DynamicFields.DeserializeIndexDynamicFields(cartera.CustomFields).Union(valida.CamposDinamicos).ToList());
                    }

                    // The entity comes from the caller and may not be tracked by this context, so
                    // its state is forced to Modified, which makes SaveChangesAsync write all its
                    // columns.
                    _applicationDbContext.Entry(cartera).State = EntityState.Modified;

                    await _applicationDbContext.SaveChangesAsync();
                }

                return new DataBaseResponse(DataBaseState.OK) { Mensaje = "Cartera Importada", RawData = cartera.CarteraId, };
            }
            else
            {
                // Insert failures pass the inserter's own message through; the new-portfolio path
                // returns a fixed message instead.
                return new DataBaseResponse(DataBaseState.ERROR) { Mensaje = response.Mensaje };
            }

            #endregion
        }
        else
        {
            #region "Errores de validación"

            // The report file is never added to tempFiles, so it stays on disk after the import
            // returns, unlike the other temp files.
            string path_Errores_tmp = Path.GetTempFileName();

            using (TextWriter tw = new StreamWriter(path_Errores_tmp))
            {
                List<FieldValidator> realresponse = (List<FieldValidator>)response.RawData;

                // Lines are ordered by FieldValidator.Tipo in ascending enum order; OrderBy is
                // stable, so entries with the same Tipo keep the validator's order. Each line
                // reads "Registro <record> | <Tipo> | <field> | <message> ".
                foreach (var s in realresponse.OrderBy(i => i.Tipo))
                {
                    tw.WriteLine(string.Format("Registro {0} | {1} | {2} | {3} ", s.Registro, s.Tipo.ToString(), s.Campo, s.Mensaje));
                }
            }

            // Se recupera el nombre del archivo de comprobación de errores
            string NameFile = Path.GetFileName(path_Errores_tmp);

            // Se codifica en base64 para que no salga la ruta del archivo
            byte[] plainTextBytes = System.Text.Encoding.UTF8.GetBytes(NameFile);
            string encodedText = System.Convert.ToBase64String(plainTextBytes);

            #endregion

            // VALIDATION_ERROR, not ERROR, marks the one outcome whose RawData holds the encoded
            // report name.
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.VALIDATION_ERROR,
                Mensaje = response.Mensaje,
                RawData = encodedText
            };

        }
    }

    /// <summary>
    /// Creates a new portfolio named portfolios.NamePortfolio and copies into it every policy, with
    /// its capas and incisos, from each portfolio listed in PortfoliosId. The name must be unused,
    /// compared case-insensitively through ToLower. All sources must share one TipoCartera and one
    /// Moneda, and the new portfolio inherits both. Source portfolios are read without tracking and
    /// are not modified.
    /// </summary>
    public async Task<DataBaseResponse> CombinaCarteras(CombinePortfolioViewModel portfolios, Guid appUserId)
    {
        var existente = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync(i => i.Cartera.ToLower().Equals(portfolios.NamePortfolio.ToLower()));

        if (existente != null)
        {
            return new DataBaseResponse(DataBaseState.DUPLICATED);
        }

        // Grouping the selected portfolios by type gives one row per distinct TipoCartera; for
        // example two ACTUALIZADA portfolios and one RNV give two rows and the merge is refused.
        // Ids that match no portfolio add nothing to the groups.
        var tipos_cartera = await _applicationDbContext.TB_Cartera
            .Where(i => portfolios.PortfoliosId.Contains(i.CarteraId))
            .GroupBy(i => i.TipoCartera)
            .Select(i => new ItemTipoCartera
            {
                Tipo_Cartera = i.Key,
                Total = i.Count()
            })
            .ToListAsync();

        if (tipos_cartera.Count > 1)
        {
            return new DataBaseResponse(DataBaseState.ERROR) { Mensaje = "Diferentes tipos de carteras" };
        }

        var tipo_cartera = tipos_cartera.First().Tipo_Cartera;

        // Same check on currency, reusing ItemTipoCartera with only Tipo_Moneda filled in.
        var moneda_cartera = await _applicationDbContext.TB_Cartera
            .Where(i => portfolios.PortfoliosId.Contains(i.CarteraId))
            .GroupBy(i => i.Moneda)
            .Select(i => new ItemTipoCartera
            {
                Tipo_Moneda = i.Key,
                Total = i.Count()
            })
            .ToListAsync();

        if (moneda_cartera.Count > 1)
        {
            return new DataBaseResponse(DataBaseState.ERROR) { Mensaje = "Diferentes tipos de monedas" };
        }

        var tipo_monedas = moneda_cartera.First().Tipo_Moneda;

        // Polizas starts as an empty list so the copied policies can be added to this navigation
        // collection in the loop below.
        var cartera = new NorroRo.Database.Models.Entity.TB_Cartera
        {
            Estatus = ESTATUS.ACTIVO,
            AppUserId = appUserId,
            FechaCreacion = DateTime.Now,
            TipoCartera = tipo_cartera,
            Moneda = tipo_monedas,
            Cartera = portfolios.NamePortfolio,
            Polizas = new List<Database.Models.Entity.TB_Poliza>(),
        };

        // The new portfolio is saved on its own first, so its row exists before any policy is
        // attached, and a failure here leaves nothing copied.
        _applicationDbContext.Entry(cartera).State = EntityState.Added;
        int save_result = await _applicationDbContext.SaveChangesAsync();

        if (save_result == 0)
            return new DataBaseResponse(DataBaseState.ERROR) { Mensaje = "Error al guardar la cartera" };

        if (_hubContext != null) NotificationHub.ReportAnalysisCopyProgress(_hubContext, $"Combinación para cartera {portfolios.NamePortfolio} iniciada", portfolios.GuidProcess.ToString());

        foreach (var carteraId in portfolios.PortfoliosId)
        {
            // AsNoTracking returns detached copies, so changing their keys below leaves the source
            // rows untouched; the Include/ThenInclude chain is what brings in the capas and
            // incisos that get copied.
            var selectedCartera = await _applicationDbContext.TB_Cartera
                .Include(i => i.Polizas)
                .ThenInclude(i => i.Incisos)
                .Include(i => i.Polizas)
                .ThenInclude(i => i.Capas)
                .AsNoTracking()
                .FirstOrDefaultAsync(i => i.CarteraId == carteraId);

            if (_hubContext != null) NotificationHub.ReportAnalysisCopyProgress(_hubContext, $"Combinando cartera {selectedCartera.Cartera} con un total de {selectedCartera.Polizas.Count} pólizas", portfolios.GuidProcess.ToString());

            // obtenemos las polizas de la cartera seleccionada
            foreach (var poliza in selectedCartera.Polizas)
            {
                // colocamos automático el Id para que se haga el insert de datos
                poliza.PolizaId = 0;

                // Colocamos los Id en 0 de cada capa
                foreach (var capa in poliza.Capas)
                {
                    capa.CapaId = 0;
                }

                // Colocamos Id en los incisos
                foreach (var poliza_inciso in poliza.Incisos)
                {
                    poliza_inciso.Id = 0;
                }

                // A detached policy whose key is 0, the default for an int key, is treated by EF
                // Core as a new row, and so are its zero-keyed capas and incisos; relationship
                // fix-up points it at the new portfolio when changes are detected.
                cartera.Polizas.Add(poliza);
            }

            _applicationDbContext.Entry(cartera).State = EntityState.Modified;
            // Saving after each source portfolio commits its policies before the next one is
            // loaded; a failed save returns ERROR, and policies from earlier sources stay in the
            // new portfolio.
            save_result = await _applicationDbContext.SaveChangesAsync();

            if (save_result == 0)
                return new DataBaseResponse(DataBaseState.ERROR) { Mensaje = "Error al guardar la cartera" };
        }

        // Every progress message of one merge carries portfolios.GuidProcess as its process key.
        if (_hubContext != null) NotificationHub.ReportAnalysisCopyProgress(_hubContext, "Tarea Terminada", portfolios.GuidProcess.ToString());

        return new DataBaseResponse(DataBaseState.OK);
    }

    /// <summary>
    /// Projection target shared by the two grouping queries in CombinaCarteras; each query fills
    /// only one of the two type fields, plus Total.
    /// </summary>
    private class ItemTipoCartera
    {
        public TIPO_MONEDA Tipo_Moneda { get; set; }
        public TIPO_CARTERA Tipo_Cartera { get; set; }

        public int Total { get; set; }
    }

    /// <summary>
    /// Entry point for creating a new portfolio from a file; like the other overload, it owns the
    /// temp-file list and deletes the files in finally.
    /// </summary>
    public async Task<DataBaseResponse> ImportaCartera(CarteraCreateViewModel modelRequest,
        Guid AppUserId, byte[] streamedFileContent, TYPE_FILE typeFile,
        IHubService noticationService = null,
        ITarifaService tarifaService = null)
    {
        List<string> tempFiles = new List<string>();
        try
        {
            return await ImportaCarteraNueva(tempFiles, modelRequest, AppUserId, streamedFileContent, typeFile, noticationService, tarifaService);
        }
        finally
        {
            DeleteTempFiles(tempFiles);
        }
    }

    /// <summary>
    /// Unlike ImportaCarteraExistente, the portfolio row is created only after the file passes
    /// validation, its type comes from the file, and its name must be unused. A result from
    /// AddCartera other than OK or DUPLICATED falls through to the final ERROR return.
    /// </summary>
    private async Task<DataBaseResponse> ImportaCarteraNueva(List<string> tempFiles, CarteraCreateViewModel modelRequest,
        Guid AppUserId, byte[] streamedFileContent, TYPE_FILE typeFile,
        IHubService noticationService,
        ITarifaService tarifaService)
    {
        string file_tmp = Path.GetTempFileName();
        tempFiles.Add(file_tmp);

        try
        {
            // write buffer
            using (var fs = new FileStream(file_tmp, FileMode.Create, FileAccess.Write))
            {
                fs.Write(streamedFileContent, 0, streamedFileContent.Length);
            }
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al escribir archivo temporal.");
            return new DataBaseResponse { dataBaseState = DataBaseState.ERROR };
        }

        GenericResponse response;

        if (typeFile == TYPE_FILE.ZIP)
        {
            response = ProcessZipFile(file_tmp);
            if (response.Success)
            {
                InfoFileImportZip info = response.RawData as InfoFileImportZip;
                file_tmp = info.pathFile;
                tempFiles.Add(file_tmp);
                typeFile = info.type;
            }
            else
            {
                return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, Mensaje = response.Mensaje };
            }
        }

        ProcessFile process = new ProcessFile(_logger);

        if (typeFile == TYPE_FILE.ACCESS)
            response = process.ProcesaAccess(file_tmp);
        else if (typeFile == TYPE_FILE.EXCEL)
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                // On Windows, Excel is read directly by ProcesaExcel and that response is used as
                // is; other platforms take the OpenXML-plus-SQLite route below.
                response = process.ProcesaExcel(file_tmp);
            }
            else
            {
                response = process.ProcesaOpenXML(file_tmp);

                if (response.Success)
                {
                    TypeImportDB typeImportDB = response.RawData as TypeImportDB;

                    ExcelToSqlite excelToSqlite = new ExcelToSqlite(_logger);

                    try
                    {
                        string sqlite_tmp = Path.GetTempFileName();
                        tempFiles.Add(sqlite_tmp);
                        // A conversion failure or a null result ends the import with ERROR; the
                        // temp files registered so far are still removed by the caller's finally.
                        file_tmp = excelToSqlite.Convert(file_tmp, typeImportDB, sqlite_tmp);
                        if (file_tmp == null)
                            return new DataBaseResponse
                            {
                                dataBaseState = DataBaseState.ERROR,
                                Mensaje = "Ha ocurrido un error al procesar el archivo Excel."
                            };
                    }
                    catch (Exception ex)
                    {
                        return new DataBaseResponse
                        {
                            dataBaseState = DataBaseState.ERROR,
                            Mensaje = string.Format("Ha ocurrido un error al procesar el archivo Excel. {0}", ex.Message)
                        };
                    }

                    response = process.ProcesaSQLITE(file_tmp);
                }
            }
        else if (typeFile == TYPE_FILE.SQLITE)
            response = process.ProcesaSQLITE(file_tmp);
        else
            throw new NotImplementedException("Archivo no implementado");

        TypeImportDB typeAccess;

        if (response.Success)
        {
            // There is no portfolio-type equality check here, because the new portfolio takes its
            // type from this value.
            typeAccess = (TypeImportDB)response.RawData;

            // This overload checks only the region rules, not the ACTUALIZADAS or REGULATORIA
            // configuration flags.
            if (
                !ConfigManager.GetConfig().REGION.Contains(52)
                && typeAccess.TipoCartera == TIPO_CARTERA.REGULATORIA)
                return
                    new DataBaseResponse
                    {
                        dataBaseState = DataBaseState.ERROR,
                        Mensaje = CultureHelper.GetValue("ERROR_NO_AUTORIZADO_TIPO_EVALUACION"),
                    };

            if (
                !ConfigManager.GetConfig().REGION.Contains(52)
                && (typeAccess.Ramo == RAMO.HIDRO || typeAccess.Ramo == RAMO.AMBOS))
                return
                    new DataBaseResponse
                    {
                        dataBaseState = DataBaseState.ERROR,
                        Mensaje = CultureHelper.GetValue("ERROR_NO_AUTORIZADO_TIPO_EVALUACION"),
                    };
        }
        else
        {
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.ERROR,
                Mensaje = response.Mensaje,
            };
        }

        // The same setting steers the validator and also decides, after insertion, whether
        // ValidacionService re-checks the newly inserted portfolio.
        bool toleranciaErrores = await new ConfigurationService(_logger, _applicationDbContext).GetConfigValidateExhaustive();
        ValidaAccess valida = this.GetValidateService(typeAccess, toleranciaErrores, noticationService);
        response = valida.ValidaFile(file_tmp, typeAccess);

        if (response.Success)
        {
            #region "Insertar"

            // Dynamic index fields are serialized before the portfolio exists so they are stored
            // with it in its first save; the value stays null when validation found none.
            string dynamicIndexFields = null;

            if (valida.CamposDinamicos != null)
                dynamicIndexFields = DynamicFields.SerializeIndexDynamicFields(valida.CamposDinamicos);

            // TipoCartera comes from the file metadata, while name, client and currency come from
            // the request; Moneda is not compared with anything in the file.
            Database.Models.Entity.TB_Cartera cartera = new Database.Models.Entity.TB_Cartera
            {
                Cartera = modelRequest.Cartera,
                Cliente = modelRequest.Cliente,
                Estatus = ESTATUS.ACTIVO,
                FechaCreacion = DateTime.Now,
                Moneda = modelRequest.Moneda,
                AppUserId = AppUserId,
                TipoCartera = typeAccess.TipoCartera,
                CustomFields = dynamicIndexFields,
            };

            // AddCartera saves the row first, giving the inserter a persisted portfolio to attach
            // policies to; a name already in use stops the import before any policy row is
            // written.
            DataBaseResponse DBresponse = await this.AddCartera(cartera);

            if (DBresponse.dataBaseState == DataBaseState.OK)
            {
                IInsertFile insert = this.GetInsertService(typeAccess, cartera, noticationService, tarifaService);
                insert.CamposDinamicos = valida.CamposDinamicos;
                response = insert.InsertaFile(file_tmp);

                if (response.Success)
                {
                    if (toleranciaErrores)
                    {
                        // Reloads the portfolio with its policies, capas and incisos so
                        // ValidacionService works on the inserted data rather than on the bare
                        // entity created above.
                        cartera = await GetAllCartera(cartera.CarteraId);

                        ValidacionService validacionService = new(_logger, _applicationDbContext);
                        await validacionService.ValidaCartera(cartera, noticationService);

                        return new DataBaseResponse(DataBaseState.OK) { Mensaje = "Cartera Importada", RawData = cartera.CarteraId, };
                    }

                    return new DataBaseResponse(DataBaseState.OK) { Mensaje = "Cartera Importada", RawData = cartera.CarteraId, };
                }
                else
                {
                    // Insert failures are reported with a fixed message; the inserter's own
                    // message is not passed on in this path.
                    return new DataBaseResponse(DataBaseState.ERROR) { Mensaje = "Ha ocurrido un error al importar la cartera." };
                }
            }
            else if (DBresponse.dataBaseState == DataBaseState.DUPLICATED)
            {
                // DUPLICATED is returned unchanged, without a message of its own.
                return DBresponse;
            }

            #endregion
        }
        else
        {
            #region "Errores de validación"

            string path_Errores_tmp = Path.GetTempFileName();

            using (TextWriter tw = new StreamWriter(path_Errores_tmp))
            {
                List<FieldValidator> realresponse = (List<FieldValidator>)response.RawData;

                foreach (var s in realresponse.OrderBy(i => i.Tipo))
                {
                    tw.WriteLine(string.Format("Registro {0} | {1} | {2} | {3} ", s.Registro, s.Tipo.ToString(), s.Campo, s.Mensaje));
                }
            }

            // Se recupera el nombre del archivo de comprobación de errores
            string NameFile = Path.GetFileName(path_Errores_tmp);

            // Se codifica en base64 para que no salga la ruta del archivo
            byte[] plainTextBytes = System.Text.Encoding.UTF8.GetBytes(NameFile);
            string encodedText = System.Convert.ToBase64String(plainTextBytes);

            #endregion

            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.VALIDATION_ERROR,
                Mensaje = response.Mensaje,
                RawData = encodedText
            };

        }

        // Reached only when AddCartera returned a state other than OK or DUPLICATED, such as ERROR
        // from a save that wrote no rows.
        return new DataBaseResponse(DataBaseState.ERROR);
    }

    #region Aux

    /// <summary>
    /// Proceso para extraer y evaluar un archivo Zip
    /// Solo debe de existir un archivo dentro.
    /// </summary>
    /// <param name="pathFile">Ruta de archivo ZIP</param>
    /// <returns></returns>
    private GenericResponse ProcessZipFile(string pathFile)
    {
        try
        {
            InfoFileImportZip datofinal = new InfoFileImportZip();
            using (var archive = ZipFile.Open(pathFile, ZipArchiveMode.Read))
            {
                // The archive must hold exactly one entry: zero entries give ERROR_ZIP_VACIO and
                // two or more give ERROR_ZIP_MULTIPLE_ARCHIVO, even when only one of them has a
                // supported extension.
                if (archive.Entries.Count == 0)
                    return new GenericResponse { Success = false, Mensaje = CultureHelper.GetValue("ERROR_ZIP_VACIO") };

                if (archive.Entries.Count > 1)
                    return new GenericResponse { Success = false, Mensaje = CultureHelper.GetValue("ERROR_ZIP_MULTIPLE_ARCHIVO") };

                // Extensions are matched as case-sensitive substrings of the full entry name, so
                // "cartera.xlsx" matches ".xls", while an upper-case "CARTERA.XLSX" matches
                // nothing and gets ERROR_ZIP_NO_ARCHIVOS_VALIDO.
                var fileToProcess =
                    archive.Entries.FirstOrDefault(
                    i =>
                        i.FullName.Contains(".xls") ||
                        i.FullName.Contains(".accdb") ||
                        i.FullName.Contains(".mdb") ||
                        i.FullName.Contains(".sqlite") ||
                        i.FullName.Contains(".db"));

                if (fileToProcess == null)
                    return new GenericResponse { Success = false, Mensaje = CultureHelper.GetValue("ERROR_ZIP_NO_ARCHIVOS_VALIDO") };

                // The three checks all run and none stops at a match, so a name that fits several
                // takes the type of the last matching one; for example "datos.db.xlsx" ends up as
                // SQLITE. A ".xlsx" name is already caught by ".xls".
                if (fileToProcess.FullName.Contains(".xls") || fileToProcess.FullName.Contains(".xlsx")) datofinal.type = TYPE_FILE.EXCEL;
                if (fileToProcess.FullName.Contains(".mdb") || fileToProcess.FullName.Contains(".accdb")) datofinal.type = TYPE_FILE.ACCESS;
                if (fileToProcess.FullName.Contains(".db") || fileToProcess.FullName.Contains(".sqlite")) datofinal.type = TYPE_FILE.SQLITE;

                var file = new FileInfo(fileToProcess.FullName);

                var extension = file.Extension;

                // Outside Windows, legacy Excel (an extension exactly ".xls") and Access files are
                // refused here; ".xlsx" passes because Extension returns only the text from the
                // last dot.
                if (!RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
                {
                    if (extension.Equals(".xls") || datofinal.type == TYPE_FILE.ACCESS)
                    {
                        return new GenericResponse { Success = false, Mensaje = "El archivo no es soportado por la plataforma." };
                    }
                }

                // The entry is extracted over the empty file that GetTempFileName created; the
                // caller adds this path to its cleanup list.
                string path_tmp = Path.GetTempFileName();
                fileToProcess.ExtractToFile(path_tmp, overwrite: true);

                datofinal.pathFile = path_tmp;
            }

            return new GenericResponse { Success = true, RawData = datofinal };
        }
        catch (Exception ex)
        {
            // Any failure while opening or extracting the archive is logged and reported as
            // ERROR_PROCESS_ZIP_FILE, without setting Success.
            _logger.LogError("ProcessZipFile", ex);
            return new GenericResponse { Mensaje = CultureHelper.GetValue("ERROR_PROCESS_ZIP_FILE") };
        }
    }
    /// <summary>
    /// Loads a tracked portfolio with all its policies and both child collections, or null for an
    /// unknown id; ImportaCarteraNueva uses it to pass a complete graph to ValidacionService.
    /// </summary>
    public async Task<TB_Cartera> GetAllCartera(int CarteraId)
    {
        return await _applicationDbContext.TB_Cartera
            .Include(i => i.Polizas)
            .ThenInclude(i => i.Capas)
            .Include(i => i.Polizas)
            .ThenInclude(i => i.Incisos)
            .FirstOrDefaultAsync(i => i.CarteraId == CarteraId);
    }

    /// <summary>
    /// Best-effort cleanup: null or missing paths are skipped and a failed delete is only logged,
    /// so one locked file does not stop the others from being removed or replace the import's
    /// result.
    /// </summary>
    private void DeleteTempFiles(List<string> paths)
    {
        foreach (var path in paths)
        {
            try
            {
                if (path != null && File.Exists(path))
                    File.Delete(path);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "No se pudo eliminar el archivo temporal.");
            }
        }
    }

    #endregion

    #region "CRUD Operations"

    #region "CREATE"

    /// <summary>
    /// Name uniqueness is checked case-insensitively by comparing lowercased names, so "Norte" and
    /// "NORTE" collide. Returns OK after a save that wrote rows, ERROR when the save wrote none,
    /// and DUPLICATED without saving when the name already exists.
    /// </summary>
    public async Task<DataBaseResponse> AddCartera(TB_Cartera cartera)
    {
        var carteraExistente = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync<TB_Cartera>(i => i.Cartera.ToLower().Equals(cartera.Cartera.ToLower()));

        if (carteraExistente == null)
        {
            _applicationDbContext.Add(cartera);

            if (await _applicationDbContext.SaveChangesAsync() <= 0)
                return new DataBaseResponse
                {
                    dataBaseState = DataBaseState.ERROR
                };
            else
                return new DataBaseResponse
                {
                    dataBaseState = DataBaseState.OK
                };
        }
        return new DataBaseResponse
        {
            dataBaseState = DataBaseState.DUPLICATED
        };
    }

    /// <summary>
    /// Same case-insensitive lookup as AddCartera, without saving; DUPLICATED here comes with a
    /// user-facing message, which ValidaCartera's does not.
    /// </summary>
    public async Task<DataBaseResponse> CheckCartera(string cartera)
    {
        var carteraExistente = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync<TB_Cartera>(i => i.Cartera.ToLower().Equals(cartera.ToLower()));

        if (carteraExistente != null)
        {
            return new DataBaseResponse
            {
                Mensaje = "Ya existe una cartera con el mismo identificador.",
                dataBaseState = DataBaseState.DUPLICATED
            };
        }
        return new DataBaseResponse
        {
            dataBaseState = DataBaseState.OK
        };
    }
    #endregion

    #region "READ"

    /// <summary>
    /// Builds the same filter chain as GetAllCarteras, so the total matches the rows that listing
    /// draws from, and a change to one filter set belongs in both. Quotes (IsAQuote) are always
    /// excluded and non-admins see only active portfolios. An empty Guid means every owner, and the
    /// name filter is a substring match.
    /// </summary>
    public async Task<DataBaseResponse> CountCarteras(Guid guid, string cartera = null, bool admin = false, DataTableModel dataTable = null)
    {
        int total = 0;

        IQueryable<Database.Models.Entity.TB_Cartera> carteras = _applicationDbContext.TB_Cartera;

        carteras = carteras.Where(i => i.IsAQuote == false);

        if (!admin)
            carteras = carteras.Where(i => i.Estatus == ESTATUS.ACTIVO);

        if (!String.IsNullOrEmpty(cartera))
            carteras = carteras.Where(i => i.Cartera.Contains(cartera));

        if (!guid.Equals(Guid.Empty))
            carteras = carteras.Where(i => i.AppUserId.Equals(guid));

        // NA means no type filter; the exclusion flags can further remove RNV and CUMULOS.
        if (dataTable != null && dataTable.TIPO_CARTERA != TIPO_CARTERA.NA)
            carteras = carteras.Where(i => i.TipoCartera == dataTable.TIPO_CARTERA);

        if (dataTable != null && dataTable.ExcludeRNV)
            carteras = carteras.Where(i => i.TipoCartera != TIPO_CARTERA.RNV);

        if (dataTable != null && dataTable.ExcludeCUMULOS)
            carteras = carteras.Where(i => i.TipoCartera != TIPO_CARTERA.CUMULOS);

        // The count runs in the database; no rows are materialized.
        total = await carteras.CountAsync();

        return new ProcedureResponse()
        {
            dataBaseState = DataBaseState.OK,
            RawData = total
        };
    }

    /// <summary>
    /// Returns a list of CarteraViewModel rows ordered newest first by FechaCreacion, with the
    /// owner's Nombre taken from the included AppUser and the creation date formatted as
    /// day/month/year with a 24-hour time.
    /// </summary>
    public async Task<DataBaseResponse> GetAllCarteras(Guid appUserId, int pageNo = 1, int pageSize = 5, string cartera = null, bool admin = false, DataTableModel dataTable = null)
    {
        // AppUser is included because each row's owner name is read after the rows are
        // materialized.
        IQueryable<Database.Models.Entity.TB_Cartera> carteras = _applicationDbContext.TB_Cartera.Include(i => i.AppUser);

        carteras = carteras.Where(i => i.IsAQuote == false);

        if (!admin)
            carteras = carteras.Where(i => i.Estatus == ESTATUS.ACTIVO);

        if (!String.IsNullOrEmpty(cartera))
            carteras = carteras.Where(i => i.Cartera.Contains(cartera));

        if (!appUserId.Equals(Guid.Empty))
            carteras = carteras.Where(i => i.AppUserId.Equals(appUserId));

        if (dataTable != null && dataTable.TIPO_CARTERA != TIPO_CARTERA.NA)
            carteras = carteras.Where(i => i.TipoCartera == dataTable.TIPO_CARTERA);

        if (dataTable != null && dataTable.ExcludeRNV)
            carteras = carteras.Where(i => i.TipoCartera != TIPO_CARTERA.RNV);

        if (dataTable != null && dataTable.ExcludeCUMULOS)
            carteras = carteras.Where(i => i.TipoCartera != TIPO_CARTERA.CUMULOS);

        carteras = carteras.OrderByDescending(p => p.FechaCreacion).Skip(pageNo).Take(pageSize);

        var carterasItems = new List<CarteraViewModel>();
        // Rows are materialized first and projected in memory, so the date formatting runs on the
        // application side.
        foreach (var item in await carteras.ToListAsync())
        {
            carterasItems.Add(
                new CarteraViewModel()
                {
                    Propietario = item.AppUser.Nombre,
                    Cartera = item.Cartera,
                    Estatus = item.Estatus,
                    FechaCreacion = item.FechaCreacion.ToString("dd/MM/yyyy HH:mm:ss"),
                    Moneda = item.Moneda,
                    CarteraId = item.CarteraId,
                    TipoCartera = item.TipoCartera,
                }
                );
        }

        return new ProcedureResponse()
        {
            RawData = carterasItems,
            dataBaseState = DataBaseState.OK
        };
    }

    /// <summary>
    /// With an empty Guid the newest portfolio of any owner is returned; otherwise the newest of
    /// that owner, or NOT_EXIST. Quotes and inactive portfolios are not filtered out here.
    /// </summary>
    public async Task<DataBaseResponse> GetLastCartera(Guid _appUserId)
    {
        TB_Cartera cartera;
        if (_appUserId.Equals(Guid.Empty))
            cartera = await _applicationDbContext.TB_Cartera.OrderByDescending(i => i.FechaCreacion).FirstOrDefaultAsync();
        else
            cartera = await _applicationDbContext.TB_Cartera.Where(i => i.AppUserId == _appUserId).OrderByDescending(i => i.FechaCreacion).FirstOrDefaultAsync();

        if (cartera != null)
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.OK,
                RawData = cartera,
            };

        return new DataBaseResponse
        {
            dataBaseState = DataBaseState.NOT_EXIST,
        };
    }

    /// <summary>
    /// Same shape as GetLastCartera but with no ordering, so it returns whichever row the database
    /// yields first for the filter.
    /// </summary>
    public async Task<DataBaseResponse> GetFirstCartera(Guid _appUserId)
    {
        TB_Cartera cartera;
        if (_appUserId.Equals(Guid.Empty))
            cartera = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync();
        else
            cartera = await _applicationDbContext.TB_Cartera.Where(i => i.AppUserId == _appUserId).FirstOrDefaultAsync();

        if (cartera != null)
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.OK,
                RawData = cartera,
            };

        return new DataBaseResponse
        {
            dataBaseState = DataBaseState.NOT_EXIST,
        };
    }

    /// <summary>
    /// Reports existence and type in one query: on success RawData is the TipoCartera, not the
    /// entity.
    /// </summary>
    public async Task<DataBaseResponse> ExistCartera(int idCartera)
    {
        var cartera = await _applicationDbContext
            .TB_Cartera
            .AsNoTracking()
            .FirstOrDefaultAsync(i => i.CarteraId == idCartera);

        if (cartera != null)
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.OK,
                RawData = cartera.TipoCartera
            };

        return new DataBaseResponse
        {
            dataBaseState = DataBaseState.NOT_EXIST,
        };
    }

    /// <summary>
    /// Untracked lookup that includes AppUser; RawData is a detached entity, so changes made to it
    /// are not saved by this context.
    /// </summary>
    public async Task<DataBaseResponse> GetCarteraAsync(int idCartera)
    {
        var cartera = await _applicationDbContext
            .TB_Cartera
            .AsNoTracking()
            .Include(i => i.AppUser)
            .FirstOrDefaultAsync(i => i.CarteraId == idCartera);

        if (cartera != null)
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.OK,
                RawData = cartera,
            };

        return new DataBaseResponse
        {
            dataBaseState = DataBaseState.NOT_EXIST,
        };
    }

    /// <summary>
    /// Synchronous form of GetCarteraAsync with the same untracked query and responses.
    /// </summary>
    public DataBaseResponse GetCartera(int idCartera)
    {
        var cartera = _applicationDbContext.TB_Cartera
             .AsNoTracking()
             .Include(i => i.AppUser)
             .FirstOrDefault(i => i.CarteraId == idCartera);

        if (cartera != null)
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.OK,
                RawData = cartera,
            };

        return new DataBaseResponse
        {
            dataBaseState = DataBaseState.NOT_EXIST,
        };
    }



    #endregion

    #region "DELETE"

    /// <summary>
    /// A stored configuration flag chooses between physical deletion, which removes files and
    /// database rows, and soft deletion, which only marks the portfolio INACTIVO so RestoreCartera
    /// can reactivate it.
    /// </summary>
    public async Task<DataBaseResponse> DeleteCartera(int idCartera, AppUser user)
    {
        ConfigurationService _configuracionService = new ConfigurationService(_logger, _applicationDbContext);
        bool physical_delete = await _configuracionService.GetConfigDeletePortfolio();

        if (physical_delete)
        {
            var cartera = await _applicationDbContext
            .TB_Cartera
            .AsNoTracking()
            .Include(i => i.AppUser)
            .FirstOrDefaultAsync(i => i.CarteraId == idCartera);

            if (cartera == null)
                return new DataBaseResponse
                {
                    dataBaseState = DataBaseState.NOT_EXIST
                };

            // The name is kept before deletion for the log line written after a successful delete.
            string identificadorCartera = cartera.Cartera;
            // File cleanup runs first and its return values are ignored; only the count from
            // DeleteCarteraDatabase decides OK or ERROR. DeleteCarteraFromStore reads the
            // portfolio's evaluation rows, so it runs while the portfolio still exists in the
            // database.
            DeleteCarteraFromStore(idCartera);
            // Only regulatory portfolios have a tmp_mdb_h directory removed, and that step
            // requires the constructor that sets configuration.
            if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA)
            {
                this.DeleteRHMexFilesAccess(idCartera);
            }
            int result = await this.DeleteCarteraDatabase(cartera.CarteraId);

            if (result > 0)
            {
                _logger.LogInformation($"ELIMINACION - La cartera {identificadorCartera} ha sido eliminada por el usuario {user.UserName}.");
                return new DataBaseResponse
                {
                    dataBaseState = DataBaseState.OK
                };
            }
            else
            {
                return new DataBaseResponse
                {
                    dataBaseState = DataBaseState.ERROR
                };
            }
        }
        else
        {
            #region Softdelete

            // Tracked query, with no AsNoTracking, so the status change below is picked up by
            // SaveChangesAsync.
            var cartera = await _applicationDbContext
                .TB_Cartera
                .Include(i => i.AppUser)
                .FirstOrDefaultAsync(i => i.CarteraId == idCartera);

            if (cartera == null)
                return new DataBaseResponse
                {
                    dataBaseState = DataBaseState.NOT_EXIST
                };

            cartera.Estatus = ESTATUS.INACTIVO;

            #endregion

            // EF Core writes only properties whose value changed, so soft-deleting a portfolio
            // that is already INACTIVO saves nothing and returns ERROR.
            int result = await _applicationDbContext.SaveChangesAsync();

            if (result > 0)
                return new DataBaseResponse
                {
                    dataBaseState = DataBaseState.OK
                };
            else
                return new DataBaseResponse
                {
                    dataBaseState = DataBaseState.ERROR
                };
        }
    }

    /// <summary>
    /// Reverses the soft delete. Restoring a portfolio that is already ACTIVO changes nothing,
    /// saves zero rows and returns ERROR.
    /// </summary>
    public async Task<DataBaseResponse> RestoreCartera(int idCartera)
    {
        var cartera = await _applicationDbContext
                .TB_Cartera
                .Include(i => i.AppUser)
                .FirstOrDefaultAsync(i => i.CarteraId == idCartera);

        if (cartera == null)
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.NOT_EXIST
            };

        cartera.Estatus = ESTATUS.ACTIVO;
        int result = await _applicationDbContext.SaveChangesAsync();

        if (result > 0)
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.OK
            };
        else
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.ERROR
            };
    }

    /// <summary>
    /// Wraps the context's DeleteCartera so that any exception becomes a logged 0, which
    /// DeleteCartera reports as ERROR.
    /// </summary>
    private async Task<int> DeleteCarteraDatabase(int carteraId)
    {
        try
        {
            return await _applicationDbContext.DeleteCartera(carteraId);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, $"{nameof(DeleteCarteraDatabase)}");
            return 0;
        }
    }

    /// <summary>
    /// Removes TMP_SISTEMA/tmp_mdb_h/&lt;guid&gt;, where &lt;guid&gt; is the value
    /// MemoryHelper.ToGuid returns for the portfolio id. Returns 1 after deleting and 0 when the
    /// directory is absent or deletion fails; a null configuration throws instead, because that
    /// check sits outside the try.
    /// </summary>
    private int DeleteRHMexFilesAccess(int carteraId)
    {
        if (configuration == null) throw new Exception("Configuration no inicializado");

        var tmpPath = configuration["TMP_SISTEMA"];
        var guid = Common.MemoryShared.MemoryHelper.ToGuid(carteraId);
        var tmpDir = Path.Combine(tmpPath, "tmp_mdb_h", guid.ToString());

        try
        {
            if (Directory.Exists(tmpDir))
            {
                Directory.Delete(tmpDir, true);
            }
            else { return 0; }

            return 1;
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, $"{nameof(DeleteRHMexFilesAccess)}");
            return 0;
        }
    }

    /// <summary>
    /// Borrar archivos de una cartera.
    /// </summary>
    /// <param name="carteraId">Identificador de cartera</param>
    /// <returns></returns>
    private int DeleteCarteraFromStore(int carteraId)
    {
        try
        {
            // Each evaluation of the portfolio has its own directory under TMP_SISTEMA/Store,
            // named by the MD5 of its EvaluacionId text.
            var evaluaciones = _applicationDbContext.TB_Evaluacion.Where(i => i.CarteraId == carteraId);

            foreach (var e in evaluaciones)
            {
                var md5 = NorroRo.Common.HashHelper.CreateMD5(e.EvaluacionId.ToString());

                string path_store = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, "Store", md5);

                // Any exception, such as the DirectoryNotFoundException thrown for a directory
                // that does not exist, ends the loop, is logged and makes the method return 0;
                // directories of later evaluations are left in place.
                Directory.Delete(path_store, recursive: true);
            }

            return 1;
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, $"{nameof(DeleteCarteraFromStore)}");
            return 0;
        }
    }
    /// <summary>
    /// Recursive delete that first clears file attributes such as read-only, which would otherwise
    /// make File.Delete fail, and empties subdirectories depth-first; the final non-recursive
    /// Directory.Delete succeeds only because the directory is empty by then.
    /// </summary>
    public static void DeleteDirectory(string target_dir)
    {
        string[] files = Directory.GetFiles(target_dir);
        string[] dirs = Directory.GetDirectories(target_dir);

        foreach (string file in files)
        {
            File.SetAttributes(file, FileAttributes.Normal);
            File.Delete(file);
        }

        foreach (string dir in dirs)
        {
            DeleteDirectory(dir);
        }

        Directory.Delete(target_dir, false);
    }

    #endregion

    /// <summary>
    /// Counts in the database; an unknown portfolio id gives OK with 0 rather than NOT_EXIST.
    /// </summary>
    public async Task<DataBaseResponse> GetTotalPolizas(int idCartera)
    {
        var total = await _applicationDbContext.TB_Poliza
            .CountAsync(i => i.CarteraId == idCartera);

        return new DataBaseResponse
        {
            dataBaseState = DataBaseState.OK,
            RawData = total,
        };
    }

    public async Task<DataBaseResponse> GetTotalIncisos(int idCartera)
    {
        var cartera = await _applicationDbContext
            .TB_Cartera
            .AsNoTracking()
            .Include(i => i.Polizas)
            .ThenInclude(i => i.Incisos)
            .FirstOrDefaultAsync(i => i.CarteraId == idCartera);

        if (cartera != null)
        {
            // Loads every policy with its incisos just to count them; returns NOT_EXIST when the
            // portfolio does not exist.
            int total = cartera.Polizas.Sum(i => i.Incisos.Count());
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.OK,
                RawData = total,
            };
        }
        return new DataBaseResponse
        {
            dataBaseState = DataBaseState.NOT_EXIST,
        };
    }

    /// <summary>
    /// Same case-insensitive name test as CheckCartera, reduced to OK or DUPLICATED with no
    /// message.
    /// </summary>
    public async Task<DataBaseResponse> ValidaCartera(string cartera)
    {
        var carteraExistente = await _applicationDbContext
            .TB_Cartera
            .FirstOrDefaultAsync<TB_Cartera>(i => i.Cartera.ToLower() == cartera.ToLower());

        if (carteraExistente == null)
            return new DataBaseResponse(DataBaseState.OK);

        return new DataBaseResponse(DataBaseState.DUPLICATED);
    }

    /// <summary>
    /// Does not filter by status or quote flag: an empty Guid returns every portfolio row,
    /// otherwise every row owned by that user. Always OK, with an empty list when nothing matches.
    /// </summary>
    public async Task<DataBaseResponse> GetCarteras(Guid appUserId)
    {
        DataBaseResponse response = new DataBaseResponse();
        response.dataBaseState = DataBaseState.OK;

        List<Database.Models.Entity.TB_Cartera> list;
        if (appUserId.Equals(Guid.Empty))
            list = await _applicationDbContext.TB_Cartera.ToListAsync();
        else
            list = await _applicationDbContext.TB_Cartera.Where(i => i.AppUserId.Equals(appUserId)).ToListAsync();

        response.RawData = list;
        return response;
    }

    /// <summary>
    /// Copies only Cliente, Estatus and Moneda from tb_Cartera; name, type, owner and custom fields
    /// stay as stored. A save that changes nothing, such as resubmitting the same values, returns
    /// ERROR. A database exception returns ERROR with its message, and an unknown id returns
    /// NOT_EXIST.
    /// </summary>
    public async Task<DataBaseResponse> UpdateCartera(int idCartera, TB_Cartera tb_Cartera)
    {
        var cartera = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync(i => i.CarteraId.Equals(idCartera));

        if (cartera != null)
        {
            cartera.Cliente = tb_Cartera.Cliente;
            cartera.Estatus = tb_Cartera.Estatus;
            cartera.Moneda = tb_Cartera.Moneda;

            try
            {
                if (await _applicationDbContext.SaveChangesAsync() > 0)
                    return new DataBaseResponse
                    {
                        dataBaseState = DataBaseState.OK
                    };
                else
                    return new DataBaseResponse
                    {
                        dataBaseState = DataBaseState.ERROR
                    };
            }
            catch (Exception ex)
            {
                return new DataBaseResponse
                {
                    dataBaseState = DataBaseState.ERROR,
                    Mensaje = ex.Message
                };
            }
        }
        return new DataBaseResponse
        {
            dataBaseState = DataBaseState.NOT_EXIST,
        };
    }

    public async Task<RAMO> GetRamosCartera(int CarteraId)
    {
        // The grouping runs in the database and yields one key per distinct Ramo among the
        // portfolio's policies.
        var ramos = _applicationDbContext.TB_Poliza
            .Where(i => i.CarteraId == CarteraId)
            .GroupBy(i => i.Ramo)
            .Select(i => i.Key);

        int total_Ramos = await ramos.CountAsync();

        // Distinct Ramo values decide the result: two or more give AMBOS, none gives NA,
        // otherwise the single value is returned. The last branch runs a second query to read it.
        if (total_Ramos > 1)
            return RAMO.AMBOS;
        else if (total_Ramos == 0)
            return RAMO.NA;
        else
            return ramos.First();
    }

    /// <summary>
    /// Same rule limited to the listed policy ids within the portfolio; an empty or unmatched id
    /// list yields NA.
    /// </summary>
    public async Task<RAMO> GetRamosCartera(int CarteraId, int[] polizas)
    {
        var ramos = _applicationDbContext.TB_Poliza
            .Where(i => i.CarteraId == CarteraId && polizas.Contains(i.PolizaId))
            .GroupBy(i => i.Ramo)
            .Select(i => i.Key);

        int total_Ramos = await ramos.CountAsync();

        if (total_Ramos > 1)
            return RAMO.AMBOS;
        else if (total_Ramos == 0)
            return RAMO.NA;
        else
            return ramos.First();
    }

    /// <summary>
    /// Counts the incisos of the portfolio's policies whose RESERVA is above 0, and returns true
    /// only when that count is greater than one; a count of exactly one gives false.
    /// </summary>
    public async Task<bool> GetReservaCartera(int CarteraId)
    {
        var totalReserva = await _applicationDbContext.TB_Inciso
            .CountAsync(i => i.Poliza.CarteraId == CarteraId && i.RESERVA != null && i.RESERVA.Value > 0);

        return totalReserva > 1;
    }

    /// <summary>
    /// Same count over the incisos of the listed policies, with no portfolio restriction.
    /// </summary>
    public async Task<bool> GetReservaCarteraPolizas(int[] polizas)
    {
        var totalReserva = await _applicationDbContext.TB_Inciso
            .CountAsync(i => polizas.Contains(i.PolizaId) && i.RESERVA != null && i.RESERVA.Value > 0);

        return totalReserva > 1;
    }

    /// <summary>
    /// Ramo summary over the listed policy ids regardless of portfolio, with the same AMBOS, NA or
    /// single-value rule as GetRamosCartera.
    /// </summary>
    public async Task<RAMO> GetRamosCarteraPolizas(int[] polizas)
    {
        var ramos = _applicationDbContext.TB_Poliza
            .Where(i => polizas.Contains(i.PolizaId))
            .GroupBy(i => i.Ramo)
            .Select(i => i.Key);

        int total_Ramos = await ramos.CountAsync();

        if (total_Ramos > 1)
            return RAMO.AMBOS;
        else if (total_Ramos == 0)
            return RAMO.NA;
        else
            return ramos.First();
    }

    /// <summary>
    /// Requires every INDEPENDIENTE policy to have at least one inciso with KeyPair 0 whose
    /// PORCENTAJE_RETENCION, CP, X1, X2 and FAC are all present and sum to exactly 100. Every
    /// AGRUPADA or SEMIAGRUPADA policy needs at least one capa meeting the same rule, with
    /// Retencion in place of PORCENTAJE_RETENCION. Each group passes when its count of matching
    /// policies equals its total.
    /// </summary>
    public async Task<DataBaseResponse> ValidaPorcentajeRetencion(int CarteraId)
    {
        bool indValida = true;
        bool colValida = true;

        var ts = _applicationDbContext.TB_Poliza
            .Where(i => i.CarteraId == CarteraId && i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE).AsQueryable();

        var totalInd = await ts.CountAsync();

        // A group with no policies stays valid. For example, 10 independent policies of which 9
        // match give 9 against 10, and the whole check fails.
        if (totalInd > 0)
        {
            // The sum is compared for exact equality in the database: 60 + 20 + 10 + 5 + 5 passes,
            // 60 + 20 + 10 + 5 + 4 does not, and a null in any of the five fields excludes that
            // inciso.
            ts = ts.Include(i => i.Incisos)
                .Where(i =>
                i.Incisos.Any(j =>
                    j.KeyPair == 0 &&
                    j.PORCENTAJE_RETENCION != null &&
                    j.CP != null &&
                    j.X1 != null &&
                    j.X2 != null &&
                    j.FAC != null &&
                    j.PORCENTAJE_RETENCION.Value +
                    j.CP.Value +
                    j.X1.Value +
                    j.X2.Value +
                    j.FAC.Value == 100));


            var totalIndValidas = await ts.CountAsync();

            indValida = totalIndValidas == totalInd;
        }

        ts = _applicationDbContext.TB_Poliza
            .Where(i => i.CarteraId == CarteraId && (i.TipoPoliza == TIPO_POLIZA.AGRUPADA || i.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)).AsQueryable();


        var totalCol = await ts.CountAsync();

        if (totalCol > 0)
        {
            ts = ts.Include(i => i.Capas)
            .Where(i =>
                i.Capas.Any(j =>
                    j.Retencion != null &&
                    j.CP != null &&
                    j.X1 != null &&
                    j.X2 != null &&
                    j.FAC != null &&
                    j.Retencion.Value +
                    j.CP.Value +
                    j.X1.Value +
                    j.X2.Value +
                    j.FAC.Value == 100));

            var totalValidas = await ts.CountAsync();

            colValida = totalValidas == totalCol;
        }


        // Mensaje carries the key ERROR_PORCENTAJES_POLIZAS as is, without going through
        // CultureHelper.
        if (!colValida || !indValida)
        {
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.ERROR,
                Mensaje = "ERROR_PORCENTAJES_POLIZAS"
            };
        }
        return new DataBaseResponse(DataBaseState.OK);
    }

    /// <summary>
    /// Counts the selected policies that have at least one inciso not marked as reserve, meaning
    /// RESERVA is null, NO or INVALIDO; when no policy has one there is nothing to evaluate, and
    /// ERROR is returned.
    /// </summary>
    public async Task<DataBaseResponse> ValidaReserva(int CarteraId, int[] polizas)
    {
        //Validar se encontrarán capas o incisos que se puedan colocar como reserva
        var ts = _applicationDbContext.TB_Poliza
            .Where(i => i.CarteraId == CarteraId && polizas.Contains(i.PolizaId))
            .AsQueryable();

        var total_no_reserva = await ts.Include(i => i.Incisos)
            .CountAsync(i => i.Incisos.Any(j =>
                j.RESERVA == null ||
                j.RESERVA.Value == (int)RESERVA_SINO.NO ||
                j.RESERVA.Value == (int)RESERVA_SINO.INVALIDO));

        if (total_no_reserva == 0)
            return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, Mensaje = "No existen incisos a evaluar. Coloque algún inciso fuera de reserva." };

        return new DataBaseResponse(DataBaseState.OK);
    }

    /// <summary>
    /// Same test over every policy of the portfolio; a portfolio with no policies also counts 0 and
    /// so returns ERROR.
    /// </summary>
    public async Task<DataBaseResponse> ValidaReserva(int CarteraId)
    {
        //Validar se encontrarán capas o incisos que se puedan colocar como reserva
        var ts = _applicationDbContext.TB_Poliza
            .Where(i => i.CarteraId == CarteraId)
            .AsQueryable();

        var total_no_reserva = await ts.Include(i => i.Incisos)
            .CountAsync(i => i.Incisos.Any(j =>
                j.RESERVA == null ||
                j.RESERVA.Value == (int)RESERVA_SINO.NO ||
                j.RESERVA.Value == (int)RESERVA_SINO.INVALIDO));

        if (total_no_reserva == 0)
            return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, Mensaje = "No existen incisos a evaluar. Coloque algún inciso fuera de reserva." };

        return new DataBaseResponse(DataBaseState.OK);
    }

    /// <summary>
    /// Same percentage rule as the portfolio-wide overload, applied only to the listed policy ids;
    /// an id list that matches nothing leaves both flags true and returns OK.
    /// </summary>
    public async Task<DataBaseResponse> ValidaPorcentajeRetencion(int CarteraId, int[] polizas)
    {
        bool indValida = true;
        bool colValida = true;

        var ts = _applicationDbContext.TB_Poliza
            .Where(i => i.CarteraId == CarteraId && i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE && polizas.Contains(i.PolizaId)).AsQueryable();

        var totalInd = await ts.CountAsync();

        if (totalInd > 0)
        {
            ts = ts.Include(i => i.Incisos)
                .Where(i =>
                i.Incisos.Any(j =>
                    j.KeyPair == 0 &&
                    j.PORCENTAJE_RETENCION != null &&
                    j.CP != null &&
                    j.X1 != null &&
                    j.X2 != null &&
                    j.FAC != null &&
                    j.PORCENTAJE_RETENCION.Value +
                    j.CP.Value +
                    j.X1.Value +
                    j.X2.Value +
                    j.FAC.Value == 100));


            var totalIndValidas = await ts.CountAsync();

            indValida = totalIndValidas == totalInd;
        }

        ts = _applicationDbContext.TB_Poliza
            .Where(i => i.CarteraId == CarteraId && (i.TipoPoliza == TIPO_POLIZA.AGRUPADA || i.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA) && polizas.Contains(i.PolizaId)).AsQueryable();


        var totalCol = await ts.CountAsync();

        if (totalCol > 0)
        {
            ts = ts.Include(i => i.Capas)
            .Where(i =>
                i.Capas.Any(j =>
                    j.Retencion != null &&
                    j.CP != null &&
                    j.X1 != null &&
                    j.X2 != null &&
                    j.FAC != null &&
                    j.Retencion.Value +
                    j.CP.Value +
                    j.X1.Value +
                    j.X2.Value +
                    j.FAC.Value == 100));

            var totalValidas = await ts.CountAsync();

            colValida = totalValidas == totalCol;
        }


        if (!colValida || !indValida)
        {
            return new DataBaseResponse
            {
                dataBaseState = DataBaseState.ERROR,
                Mensaje = "ERROR_PORCENTAJES_POLIZAS"
            };
        }
        return new DataBaseResponse(DataBaseState.OK);
    }

    /// <summary>
    /// Returns the database count task directly, without awaiting it. A null or empty id list
    /// counts every policy with IsValid false in the portfolio; otherwise only the listed ids
    /// inside the portfolio are counted.
    /// </summary>
    public Task<int> PolizasInvalidas(int CarteraId, int[] polizas)
    {
        IQueryable<TB_Poliza> ts = null;
        if (polizas == null || polizas.Length == 0)
        {
            ts = _applicationDbContext.TB_Poliza
            .Where(i => i.CarteraId == CarteraId && i.IsValid == false).AsQueryable();
        }
        else
        {
            ts = _applicationDbContext.TB_Poliza
            .Where(i => i.CarteraId == CarteraId && i.IsValid == false && polizas.Contains(i.PolizaId)).AsQueryable();
        }

        return ts.CountAsync();
    }

    /// <summary>
    /// Accepts the cut date when it falls between the earliest FechaInicio and the latest FechaFin
    /// of the valid policies, with both days included and times ignored. When policy ids are given,
    /// the CarteraId filter is not applied and the ids alone select the policies.
    /// </summary>
    public async Task<DataBaseResponse> CheckFechaCorte(DateTime fechaCorte, int CarteraId, int[] polizas)
    {

        IQueryable<TB_Poliza> ts;
        if (polizas == null || polizas.Length == 0)
            ts = _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == CarteraId && i.IsValid == true);
        else
            ts = _applicationDbContext.TB_Poliza.Where(i => i.IsValid == true && polizas.Contains(i.PolizaId));


        // The earliest start and the latest end may come from different policies; each is found by
        // its own ordered query.
        var Last_Poliza = await ts.OrderByDescending(i => i.FechaFin).FirstOrDefaultAsync();

        var First_Poliza = await ts.OrderBy(i => i.FechaInicio).FirstOrDefaultAsync();

        // Both queries run over the same filter, so when ts matches nothing First_Poliza and
        // Last_Poliza are null and an error response is returned. Equal dates mean the whole range
        // collapses to one day.
        if (First_Poliza == null || Last_Poliza == null)
        {
            // Failure responses set only Mensaje; success is signalled only by Success = true at
            // the end.
            return new DataBaseResponse
            {
                Mensaje = "No existen pólizas válidas para evaluar."
            };
        }

        if (First_Poliza.FechaInicio.Date == Last_Poliza.FechaFin.Date)
        {
            return new DataBaseResponse
            {
                Mensaje = string.Format(CultureHelper.GetValue("ERROR_FECHAS_IGUALES"), First_Poliza.FechaInicio.ToString("dd/MM/yyyy"), Last_Poliza.FechaFin.ToString("dd/MM/yyyy"))
            };
        }

        // Both bounds are inclusive: a cut date on the earliest start day or on the latest end day
        // passes, while one day before or after fails.
        if (fechaCorte.Date < First_Poliza.FechaInicio.Date || fechaCorte.Date > Last_Poliza.FechaFin.Date)
        {
            return new DataBaseResponse
            {
                Mensaje = string.Format(CultureHelper.GetValue("ERROR_FECHA_CORTE"), fechaCorte.ToString("dd/MM/yyyy"), First_Poliza.FechaInicio.ToString("dd/MM/yyyy"), Last_Poliza.FechaFin.ToString("dd/MM/yyyy"))
            };
        }

        return new DataBaseResponse { Success = true };
    }

    #endregion
}
