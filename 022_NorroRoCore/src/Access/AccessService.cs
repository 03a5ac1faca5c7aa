/*
 * Exports a portfolio's policies (TB_Poliza) and their incisos from the Entity Framework database
 * into Access .mdb files through OLE DB: independiente.mdb for INDEPENDIENTE policies and
 * colectiva.mdb for every other policy type. Each write path first counts matching policies, then
 * calls GetWriterAccess. That call builds the file's WriterAccess and stores it in a shared field,
 * whose connection string, transaction calls and close calls the method then drives while the
 * returned IWriterData writes the rows. Collective files get general data, then layers, then
 * incisos, while independent files get only incisos. TakeMDBFiles takes the other route: it unzips
 * prepared .mdb files from a temporary folder and moves them into place when their row counts
 * match the database. Error handling differs: some methods return null or an empty result, others
 * rethrow wrapped exceptions.
 */
using Microsoft.Extensions.Logging;
using Microsoft.EntityFrameworkCore.Storage;
using NorroRo.Core.CoreCommon;
using NorroRo.Core.Services;
using NorroRo.Database.Models;
using NorroRo.Common;
using System;
using System.IO;
using NorroRo.Database.Models.Entity;
using System.Text.Json;
using System.Linq;
using System.Data.OleDb;
using Microsoft.EntityFrameworkCore;
using System.Threading.Tasks;
using NorroRo.Common.Exceptions;
using System.IO.Compression;
using NorroRo.Common.MemoryShared;
using Microsoft.Extensions.Configuration;

namespace NorroRo.Core.Access
{
    /// <summary>
    /// Every count and query goes through _applicationDbContext, which is not declared here and is
    /// the context handed to the BaseService constructor.
    /// </summary>
    public class AccessService : BaseService
    {
        private readonly ILogger logger;
        private readonly IConfiguration configuration;
        /// <summary>
        /// Assigned only in GetWriterAccess, and read afterwards for the connection string and for
        /// the begin, commit and close calls. It therefore always refers to the file most recently
        /// prepared, and each write block calls GetWriterAccess before touching it.
        /// </summary>
        private WriterAccess writerAccess;

        /// <summary>
        /// Leaves configuration null, so an instance built this way can run the write methods, but
        /// TakeMDBFiles throws at its first check.
        /// </summary>
        public AccessService(ILogger _logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            this.logger = _logger;
        }

        /// <summary>
        /// Use this constructor when TakeMDBFiles is needed, because that method reads the
        /// TMP_SISTEMA setting from configuration.
        /// </summary>
        public AccessService(ILogger _logger, ApplicationDbContext applicationDbContext, IConfiguration configuration) : base(applicationDbContext)
        {
            this.logger = _logger;
            this.configuration = configuration;
        }

        /// <summary>
        /// Gathers Access files already produced elsewhere into pathDir and accepts each one only
        /// when its row count equals the database count. Paths come back only when both kinds are
        /// satisfied; otherwise the result is an empty ArchivosProceso, and errors inside the try
        /// block are logged rather than thrown.
        /// </summary>
        public async Task<ArchivosProceso> TakeMDBFiles(TB_Cartera cartera, string pathDir)
        {
            // Each flag becomes true when its kind needs no file (zero rows in the database) or
            // when its file passed the count check and was moved. Both flags must be true for the
            // paths to be returned.
            bool existIndependiente = false;
            bool existColectiva = false;
            ArchivosProceso archivos = new ArchivosProceso();
            // This check sits before the try block, so its exception reaches the caller instead of
            // being logged.
            if (configuration == null) throw new Exception("Configuration no inicializado");
            string tmp_dir = configuration["TMP_SISTEMA"];
            Guid carteraid = NorroRo.Common.MemoryShared.MemoryHelper.ToGuid(cartera.CarteraId);
            // The source folder is TMP_SISTEMA/tmp_mdb_h/<portfolio Guid>. If the folder is
            // missing, nothing was prepared, so an empty result returns before any database query.
            string path_files_dir = Path.Combine(tmp_dir, "tmp_mdb_h", carteraid.ToString());
            if (!Directory.Exists(path_files_dir)) return new ArchivosProceso();
            try
            {
                string fileIndependiente_zip = Path.Combine(path_files_dir, "independiente.zip");
                // The count is taken for the Hidro ramo. When it is zero, the independent part is
                // satisfied even without a zip.
                int total_incisos_ind = await CheckTotalIndpendientes(cartera, RAMO.HIDRO);
                if (total_incisos_ind == 0)
                    existIndependiente = true;
                if (File.Exists(fileIndependiente_zip))
                {
                    string fileIndependiente = Path.Combine(path_files_dir, "independiente.mdb");
                    // Extracts into the temporary folder and overwrites an earlier extraction of
                    // the same name.
                    UnzipAccess(fileIndependiente_zip, fileIndependiente);
                    int total_incisos_access = GetIncisosOleDBAccess(fileIndependiente, TIPO_POLIZA.INDEPENDIENTE);
                    // Example: a database count of 120 with 120 rows in the file moves the file.
                    // With 119 rows the file stays in the temporary folder and Path_Independiente
                    // stays unset, so the final check fails and an empty result is returned.
                    if (total_incisos_ind == total_incisos_access)
                    {
                        archivos.Path_Independiente = Path.Combine(pathDir, "independiente.mdb");
                        // File.Move with two arguments throws when the target exists, so any
                        // earlier file in pathDir is deleted first.
                        if (File.Exists(archivos.Path_Independiente))
                            File.Delete(archivos.Path_Independiente);
                        File.Move(fileIndependiente, archivos.Path_Independiente);
                        existIndependiente = true;
                    }
                }
                string fileColectiva_zip = Path.Combine(path_files_dir, "colectiva.zip");
                // Follows the same steps as the independent part, using the collective count and
                // the AGRUPADA table query on the extracted file.
                int total_incisos_col = await CheckTotalColectivas(cartera, RAMO.HIDRO);
                if (total_incisos_col == 0)
                    existColectiva = true;
                if (File.Exists(fileColectiva_zip))
                {
                    string fileColectiva = Path.Combine(path_files_dir, "colectiva.mdb");
                    UnzipAccess(fileColectiva_zip, fileColectiva);
                    int total_incisos_access = GetIncisosOleDBAccess(fileColectiva, TIPO_POLIZA.AGRUPADA);
                    if (total_incisos_col == total_incisos_access)
                    {
                        archivos.Path_Colectiva = Path.Combine(pathDir, "colectiva.mdb");
                        if (File.Exists(archivos.Path_Colectiva))
                            File.Delete(archivos.Path_Colectiva);
                        File.Move(fileColectiva, archivos.Path_Colectiva);
                        existColectiva = true;
                    }
                }
                // Example: with no independent policies (count 0, flag true) and a matching
                // colectiva.zip, archivos returns with only Path_Colectiva set. If the independent
                // file was moved but the collective check failed, the moved file stays in pathDir
                // while an empty result is returned.
                if (existIndependiente & existColectiva)
                    return archivos;
                return new ArchivosProceso();
            }
            catch (Exception ex)
            {
                // Any failure in the try block ends here with an empty result, such as an
                // unreadable zip or an OLE DB error. Files already moved into pathDir stay there.
                logger.LogError(ex, nameof(TakeMDBFiles));
                return new ArchivosProceso();
            }
        }

        /// <summary>
        /// Opens the zip read-only and extracts the first entry whose full name contains .mdb to
        /// destFile, overwriting it. It returns false only for an archive with no entries, and any
        /// exception propagates to the caller.
        /// </summary>
        bool UnzipAccess(string pathFile, string destFile)
        {
            using (ZipArchive archive = ZipFile.Open(pathFile, ZipArchiveMode.Read))
            {
                if (archive.Entries.Count == 0)
                    return false;
                // Matching is a substring test on the entry's full path, so an .mdb inside a
                // subfolder of the zip also matches, and the first match in entry order is taken.
                var file = archive.Entries.FirstOrDefault(i => i.FullName.Contains(".mdb"));
                file.ExtractToFile(destFile, true);
            }
            return true;
        }

        /// <summary>
        /// Opens the Access file through the ACE OLE DB 12.0 provider and returns the row count of
        /// the table chosen by tipo. The result stays 0 when the reader yields no row.
        /// </summary>
        public int GetIncisosOleDBAccess(string pathFile, TIPO_POLIZA tipo)
        {
            int total = 0;
            string strConnection = "Provider=Microsoft.ACE.OLEDB.12.0;data source=" + pathFile + ";";
            using (OleDbConnection conn = new OleDbConnection(strConnection))
            {
                conn.Open();
                // INDEPENDIENTE counts rrc1. Every other tipo, including the AGRUPADA passed by
                // TakeMDBFiles, counts TB_DatosGeneralesCartera.
                string query = tipo == TIPO_POLIZA.INDEPENDIENTE ?
                    "SELECT Count(*) as Total FROM rrc1" :
                    "SELECT Count(*) as Total FROM TB_DatosGeneralesCartera";
                var command = new System.Data.OleDb.OleDbCommand(query, conn);
                using (var dr = command.ExecuteReader())
                {
                    if (dr.Read())
                        total = dr.GetInt32(0);
                }
                conn.Dispose();
            }
            return total;
        }

        /// <summary>
        /// Builds a new WriterAccess for pathFile, stores it in the writerAccess field and wraps it
        /// in the IWriterData chosen by portfolio type and ramo. Callers send rows through the
        /// returned writer and control transactions through the field.
        /// </summary>
        IWriterData GetWriterAccess(TIPO_CARTERA tipo, string pathFile, RAMO ramo = default)
        {
            writerAccess = new WriterAccess(tipo, pathFile, logger);
            switch (tipo)
            {
                // ACTUALIZADA portfolios get WriterActualizada whatever the ramo.
                case TIPO_CARTERA.ACTUALIZADA:
                    {
                        return new WriterActualizada(writerAccess, logger);
                    }
                case TIPO_CARTERA.REGULATORIA:
                    {
                        // REGULATORIA with Sismo uses the same WriterActualizada as ACTUALIZADA
                        // portfolios. Every other ramo, including the default, gets
                        // WriterRegulatoriaHidro.
                        if (ramo == RAMO.SISMO)
                            return new WriterActualizada(writerAccess, logger);
                        return new WriterRegulatoriaHidro(writerAccess, logger);
                    }
                // Any other TIPO_CARTERA returns null after writerAccess has already been
                // replaced.
                default:
                    return null;
            }
        }

        /// <summary>
        /// Writes one portfolio's policies whose Ramo equals ramo exactly, creating each file only
        /// when it has at least one policy. Incisos go in transactions of at most 100,000. On error
        /// the method logs and returns null, so callers must tell null (failure) apart from a
        /// result with no paths (no policies).
        /// </summary>
        public async Task<ArchivosProceso> WriteCartera(TB_Cartera cartera, string pathDir, RAMO ramo = default)
        {
            // Restarts at 1 for each file and increases by one per written inciso, so the numbers
            // follow the order in which policies and their incisos are enumerated.
            int NumRegistro = 1;
            ArchivosProceso archivos = new ArchivosProceso();
            try
            {
                // Every TipoPoliza other than INDEPENDIENTE is counted here, and those policies
                // all go to the collective file.
                int totalI = await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && i.Ramo == ramo && i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE);
                int totalC = await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && i.Ramo == ramo && i.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE);
                IWriterData writer;
                if (totalI > 0)
                {
                    NumRegistro = 1;
                    archivos.Path_Independiente = Path.Combine(pathDir, "independiente.mdb");
                    if (File.Exists(archivos.Path_Independiente))
                        File.Delete(archivos.Path_Independiente);
                    // Must run before writerAccess.Connection is read below, because it replaces
                    // the field with the writer for this file.
                    writer = GetWriterAccess(cartera.TipoCartera, archivos.Path_Independiente, ramo);
                    // Called with false for the independent file and true for the collective one,
                    // always before the OLE DB connection is opened.
                    writer.ConfiguraDataBase(false);
                    // The query is deferred and runs when the foreach below enumerates it, loading
                    // each policy with its incisos. AsNoTracking keeps these entities out of the
                    // change tracker.
                    var polizas = _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == cartera.CarteraId && i.Ramo == ramo && i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE).Include(i => i.Incisos).AsNoTracking();
                    int total_incisos = await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == cartera.CarteraId && i.Poliza.Ramo == ramo && i.Poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE).AsNoTracking().CountAsync();
                    // The batch size is the inciso total capped at 100,000. With zero incisos fin
                    // is 0, the loop body never runs and no transaction is opened.
                    int steps = total_incisos < 100000 ? total_incisos : 100000;
                    int inicio = 1;
                    int fin = steps;
                    int ac = 0;
                    using (OleDbConnection oleDbConnection = new OleDbConnection(writerAccess.Connection))
                    {
                        oleDbConnection.Open();
                        foreach (var poliza in polizas)
                        {
                            // polizas holds only policies whose Ramo equals ramo, so the AMBOS
                            // suffix branch below is reached only when ramo itself is AMBOS.
                            foreach (var inciso in poliza.Incisos)
                            {
                                // Example with 250,000 incisos: the first 100,000 form one batch.
                                // At inciso 100,001, ac becomes 100,000 and inicio restarts at 1.
                                // At inciso 200,001, ac becomes 200,000, and because 300,000
                                // exceeds the total, fin shrinks to 50,000, so the last batch
                                // commits on the final inciso.
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if (ac + steps > total_incisos)
                                        fin = total_incisos - ac;
                                }
                                // A transaction opens on the first inciso of each batch and
                                // commits when inicio reaches fin, so each batch is written under
                                // one commit.
                                if (inicio == 1)
                                    writerAccess.BeginTransaction(oleDbConnection);
                                // In AMBOS policies each inciso goes under a suffixed policy
                                // number: "_S" for Sismo and "_H" for any other ramo. Policy
                                // "1234" thus appears as "1234_S" and "1234_H" in the file.
                                if (poliza.Ramo == RAMO.AMBOS)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza + (inciso.RAMO == RAMO.SISMO ? "_S" : "_H"), oleDbConnection);
                                else
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, oleDbConnection);
                                if (inicio == fin)
                                    writerAccess.CommitTransaction(oleDbConnection);
                                inicio++;
                            }
                        }
                        // This extra close step applies only to REGULATORIA exports of the
                        // Hidro ramo. It runs on the still-open connection before CloseWriter.
                        if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA && ramo == RAMO.HIDRO)
                            writerAccess.CloseWriterRHMex(oleDbConnection);
                        // CloseWriter is the last call made on this file's connection, and the
                        // using block then disposes the connection.
                        writerAccess.CloseWriter(oleDbConnection);
                    }
                }
                // This block does not depend on the first: the collective file is written even
                // when there were no independent policies, and record numbering restarts at 1.
                if (totalC > 0)
                {
                    NumRegistro = 1;
                    archivos.Path_Colectiva = Path.Combine(pathDir, "colectiva.mdb");
                    if (File.Exists(archivos.Path_Colectiva))
                        File.Delete(archivos.Path_Colectiva);
                    writer = GetWriterAccess(cartera.TipoCartera, archivos.Path_Colectiva, ramo);
                    writer.ConfiguraDataBase(true);
                    // Layers (Capas) are loaded as well as incisos. polizas is enumerated three
                    // times below, and each foreach over this query runs it against the database
                    // again.
                    var polizas = _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == cartera.CarteraId && i.Ramo == ramo && i.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE).Include(i => i.Capas).Include(i => i.Incisos).AsNoTracking();
                    int total_incisos = await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == cartera.CarteraId && i.Poliza.Ramo == ramo && i.Poliza.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE).AsNoTracking().CountAsync();
                    int steps = total_incisos < 100000 ? total_incisos : 100000;
                    int inicio = 1;
                    int fin = steps;
                    int ac = 0;
                    using (OleDbConnection oleDbConnection = new OleDbConnection(writerAccess.Connection))
                    {
                        oleDbConnection.Open();
                        // The collective file is filled in three passes: every DatosGenerales row
                        // in one transaction, then every Capas row in one, then incisos in
                        // batches. General data for all policies is written before any layer or
                        // inciso.
                        writerAccess.BeginTransaction(oleDbConnection);
                        foreach (var poliza in polizas)
                        {
                            writer.WriteTB_DatosGenerales(poliza, oleDbConnection);
                        }
                        writerAccess.CommitTransaction(oleDbConnection);
                        writerAccess.BeginTransaction(oleDbConnection);
                        foreach (var poliza in polizas)
                        {
                            writer.WriteTB_Capas(poliza, poliza.Capas, oleDbConnection);
                        }
                        writerAccess.CommitTransaction(oleDbConnection);
                        foreach (var poliza in polizas)
                        {
                            foreach (var inciso in poliza.Incisos)
                            {
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if (ac + steps > total_incisos)
                                        fin = total_incisos - ac;
                                }
                                if (inicio == 1)
                                    writerAccess.BeginTransaction(oleDbConnection);
                                if (poliza.Ramo == RAMO.AMBOS)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza + (inciso.RAMO == RAMO.SISMO ? "_S" : "_H"), oleDbConnection);
                                else
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, oleDbConnection);
                                if (inicio == fin)
                                    writerAccess.CommitTransaction(oleDbConnection);
                                inicio++;
                            }
                        }
                        if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA && ramo == RAMO.HIDRO)
                            writerAccess.CloseWriterRHMex(oleDbConnection);
                        writerAccess.CloseWriter(oleDbConnection);
                    }
                }

                return archivos;
            }
            catch (Exception ex)
            {
                // NumRegistro++ is evaluated before WriteTB_Incisos runs, so when the writer
                // throws, the logged value is one past the number of the record being written.
                // Errors before the first inciso log 1.
                logger.LogError(ex, "Error al escribir Access - Registro {NumRegistro}", NumRegistro);
                // Returns null, whereas TakeMDBFiles returns an empty ArchivosProceso on failure.
                return null;
            }
        }

        /// <summary>
        /// Performs the same export without a ramo filter, with batches of at most 1,000,000 and no
        /// CloseWriterRHMex step. A call that passes only cartera and pathDir binds to this
        /// overload, because C# prefers a candidate that needs no default arguments. The ramo
        /// overload above therefore runs only when ramo is passed explicitly.
        /// </summary>
        public async Task<ArchivosProceso> WriteCartera(TB_Cartera cartera, string pathDir)
        {
            int NumRegistro = 1;
            ArchivosProceso archivos = new ArchivosProceso();
            try
            {
                // Counts every policy of the portfolio regardless of ramo.
                int totalI = await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE);
                int totalC = await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && i.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE);
                IWriterData writer;
                if (totalI > 0)
                {
                    NumRegistro = 1;
                    archivos.Path_Independiente = Path.Combine(pathDir, "independiente.mdb");
                    if (File.Exists(archivos.Path_Independiente))
                        File.Delete(archivos.Path_Independiente);
                    // No ramo is passed, so GetWriterAccess receives the default RAMO value when
                    // choosing the writer for REGULATORIA portfolios.
                    writer = GetWriterAccess(cartera.TipoCartera, archivos.Path_Independiente);
                    writer.ConfiguraDataBase(false);
                    var polizas = _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == cartera.CarteraId && i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE).Include(i => i.Incisos).AsNoTracking();
                    int total_incisos = await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == cartera.CarteraId && i.Poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE).AsNoTracking().CountAsync();
                    // The cap here is 1,000,000, ten times the ramo overload's. A file with fewer
                    // incisos is written in a single batch transaction.
                    int steps = total_incisos < 1000000 ? total_incisos : 1000000;
                    int inicio = 1;
                    int fin = steps;
                    int ac = 0;
                    using (OleDbConnection oleDbConnection = new OleDbConnection(writerAccess.Connection))
                    {
                        oleDbConnection.Open();
                        foreach (var poliza in polizas)
                        {
                            foreach (var inciso in poliza.Incisos)
                            {
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if (ac + steps > total_incisos)
                                        fin = total_incisos - ac;
                                }
                                if (inicio == 1)
                                    writerAccess.BeginTransaction(oleDbConnection);
                                // Without a ramo filter, every AMBOS policy takes this branch, so
                                // its Sismo incisos and its other incisos appear under two
                                // different policy numbers in the same file.
                                if (poliza.Ramo == RAMO.AMBOS)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza + (inciso.RAMO == RAMO.SISMO ? "_S" : "_H"), oleDbConnection);
                                else
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, oleDbConnection);
                                if (inicio == fin)
                                    writerAccess.CommitTransaction(oleDbConnection);
                                inicio++;
                            }
                        }
                        // This overload closes with CloseWriter only, even for REGULATORIA Hidro
                        // portfolios.
                        writerAccess.CloseWriter(oleDbConnection);
                    }
                }
                if (totalC > 0)
                {
                    NumRegistro = 1;
                    archivos.Path_Colectiva = Path.Combine(pathDir, "colectiva.mdb");
                    if (File.Exists(archivos.Path_Colectiva))
                        File.Delete(archivos.Path_Colectiva);
                    writer = GetWriterAccess(cartera.TipoCartera, archivos.Path_Colectiva);
                    writer.ConfiguraDataBase(true);
                    var polizas = _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == cartera.CarteraId && i.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE).Include(i => i.Capas).Include(i => i.Incisos).AsNoTracking();
                    int total_incisos = await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == cartera.CarteraId && i.Poliza.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE).AsNoTracking().CountAsync();
                    int steps = total_incisos < 1000000 ? total_incisos : 1000000;
                    int inicio = 1;
                    int fin = steps;
                    int ac = 0;
                    using (OleDbConnection oleDbConnection = new OleDbConnection(writerAccess.Connection))
                    {
                        oleDbConnection.Open();
                        // Uses the same three-pass order as the ramo overload: general data, then
                        // layers, then batched incisos.
                        writerAccess.BeginTransaction(oleDbConnection);
                        foreach (var poliza in polizas)
                        {
                            writer.WriteTB_DatosGenerales(poliza, oleDbConnection);
                        }
                        writerAccess.CommitTransaction(oleDbConnection);
                        writerAccess.BeginTransaction(oleDbConnection);
                        foreach (var poliza in polizas)
                        {
                            writer.WriteTB_Capas(poliza, poliza.Capas, oleDbConnection);
                        }
                        writerAccess.CommitTransaction(oleDbConnection);
                        foreach (var poliza in polizas)
                        {
                            foreach (var inciso in poliza.Incisos)
                            {
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if (ac + steps > total_incisos)
                                        fin = total_incisos - ac;
                                }
                                if (inicio == 1)
                                    writerAccess.BeginTransaction(oleDbConnection);
                                if (poliza.Ramo == RAMO.AMBOS)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza + (inciso.RAMO == RAMO.SISMO ? "_S" : "_H"), oleDbConnection);
                                else
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, oleDbConnection);
                                if (inicio == fin)
                                    writerAccess.CommitTransaction(oleDbConnection);
                                inicio++;
                            }
                        }
                        writerAccess.CloseWriter(oleDbConnection);
                    }
                }

                return archivos;
            }
            catch (OleDbException odbcex)
            {
                throw new Exception("Error al realizar operaciones de Access", odbcex);
            }
            catch (Exception ex)
            {
                logger.LogError(ex, "Error al escribir XML");
                return null;
            }
        }

        /// <summary>
        /// Loads the portfolio by id and writes only the incisos of ramo, including those in AMBOS
        /// policies. No suffix is added to NumPoliza here. Every error reaches the caller; an
        /// InvalidOperationException becomes AccessServiceCarteraException.
        /// </summary>
        public async Task<ArchivosProceso> WriteCartera(int carteraId, RAMO ramo, string pathDir)
        {
            int NumRegistro = 1;
            ArchivosProceso archivos = new ArchivosProceso();
            try
            {
                // Both output files are removed up front. A file left by an earlier run therefore
                // cannot stay in pathDir when its kind has no matching policies and its path stays
                // unset.
                if (File.Exists(Path.Combine(pathDir, "independiente.mdb")))
                    File.Delete(Path.Combine(pathDir, "independiente.mdb"));
                if (File.Exists(Path.Combine(pathDir, "colectiva.mdb")))
                    File.Delete(Path.Combine(pathDir, "colectiva.mdb"));
                // Only CarteraId and TipoCartera are read from the loaded portfolio.
                TB_Cartera cartera = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync(i => i.CarteraId == carteraId);
                // AMBOS policies are counted too, so a block runs even when its only policies are
                // AMBOS policies whose incisos are all of another ramo. That file then receives no
                // inciso rows from this method.
                int totalI = await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE && (i.Ramo == RAMO.AMBOS || i.Ramo == ramo));
                int totalC = await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && i.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE && (i.Ramo == RAMO.AMBOS || i.Ramo == ramo));
                IWriterData writer;
                if (totalI > 0)
                {
                    NumRegistro = 1;
                    archivos.Path_Independiente = Path.Combine(pathDir, "independiente.mdb");
                    if (File.Exists(archivos.Path_Independiente))
                        File.Delete(archivos.Path_Independiente);
                    // For REGULATORIA portfolios, ramo also decides between WriterActualizada and
                    // WriterRegulatoriaHidro.
                    writer = GetWriterAccess(cartera.TipoCartera, archivos.Path_Independiente, ramo);
                    writer.ConfiguraDataBase(false);
                    var polizas = _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == cartera.CarteraId && i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE).Include(i => i.Incisos).AsNoTracking();
                    int total_incisos = await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == cartera.CarteraId && i.Poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE).AsNoTracking().CountAsync();
                    // Batches here cap at 1,000,000 and follow the unfiltered inciso total.
                    int steps = total_incisos < 1000000 ? total_incisos : 1000000;
                    int inicio = 1;
                    int fin = steps;
                    int ac = 0;
                    using (OleDbConnection oleDbConnection = new OleDbConnection(writerAccess.Connection))
                    {
                        oleDbConnection.Open();
                        foreach (var poliza in polizas)
                        {
                            foreach (var inciso in poliza.Incisos)
                            {
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if (ac + steps > total_incisos)
                                        fin = total_incisos - ac;
                                }
                                if (inicio == 1)
                                    writerAccess.BeginTransaction(oleDbConnection);
                                // Only incisos of the requested ramo are written, but inicio still
                                // advances for skipped ones. Batch boundaries therefore follow
                                // total_incisos, which counts every inciso of the selected
                                // policies regardless of ramo. The policy query above has no ramo
                                // filter, while totalI and totalC count only AMBOS policies and
                                // those of ramo.
                                if (inciso.RAMO == ramo)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, oleDbConnection);
                                if (inicio == fin)
                                    writerAccess.CommitTransaction(oleDbConnection);
                                inicio++;
                            }
                        }
                        // The extra Hidro close step applies here as in the overload that takes a
                        // TB_Cartera and a ramo.
                        if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA && ramo == RAMO.HIDRO)
                            writerAccess.CloseWriterRHMex(oleDbConnection);
                        writerAccess.CloseWriter(oleDbConnection);
                    }
                }
                if (totalC > 0)
                {
                    NumRegistro = 1;
                    archivos.Path_Colectiva = Path.Combine(pathDir, "colectiva.mdb");
                    if (File.Exists(archivos.Path_Colectiva))
                        File.Delete(archivos.Path_Colectiva);
                    writer = GetWriterAccess(cartera.TipoCartera, archivos.Path_Colectiva, ramo);
                    writer.ConfiguraDataBase(true);
                    var polizas = _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == cartera.CarteraId && i.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE).Include(i => i.Capas).Include(i => i.Incisos).AsNoTracking();
                    int total_incisos = await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == cartera.CarteraId && i.Poliza.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE).AsNoTracking().CountAsync();
                    int steps = total_incisos < 1000000 ? total_incisos : 1000000;
                    int inicio = 1;
                    int fin = steps;
                    int ac = 0;
                    using (OleDbConnection oleDbConnection = new OleDbConnection(writerAccess.Connection))
                    {
                        oleDbConnection.Open();
                        writerAccess.BeginTransaction(oleDbConnection);
                        foreach (var poliza in polizas)
                        {
                            // Unlike the other write methods, this one passes ramo to
                            // WriteTB_DatosGenerales together with the policy.
                            writer.WriteTB_DatosGenerales(poliza, ramo, oleDbConnection);
                        }
                        writerAccess.CommitTransaction(oleDbConnection);
                        writerAccess.BeginTransaction(oleDbConnection);
                        foreach (var poliza in polizas)
                        {
                            writer.WriteTB_Capas(poliza, poliza.Capas, oleDbConnection);
                        }
                        writerAccess.CommitTransaction(oleDbConnection);
                        foreach (var poliza in polizas)
                        {
                            foreach (var inciso in poliza.Incisos)
                            {
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if (ac + steps > total_incisos)
                                        fin = total_incisos - ac;
                                }
                                if (inicio == 1)
                                    writerAccess.BeginTransaction(oleDbConnection);
                                // As in the independent block, incisos of other ramos are skipped
                                // but still advance inicio, and no _S/_H suffix is added. When
                                // ramo is AMBOS, only incisos whose own RAMO is AMBOS are written.
                                if (inciso.RAMO == ramo)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, oleDbConnection);
                                if (inicio == fin)
                                    writerAccess.CommitTransaction(oleDbConnection);
                                inicio++;
                            }
                        }
                        if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA && ramo == RAMO.HIDRO)
                            writerAccess.CloseWriterRHMex(oleDbConnection);
                        writerAccess.CloseWriter(oleDbConnection);
                    }
                }
                return archivos;
            }
            catch (OleDbException odbcex)
            {
                throw new Exception("Error al realizar operaciones de Access", odbcex);
            }
            catch (InvalidOperationException inops)
            {
                throw new AccessServiceCarteraException("Error al preparar la estructura de la cartera. Por favor, contacte a WELTEZO.", inops);
            }
            catch (Exception ex)
            {
                // Any other exception is rethrown as a plain Exception with the same message and
                // the original as the inner exception.
                throw new Exception(ex.Message, ex);
            }
        }

        /// <summary>
        /// Exports a chosen set of policies, selected by PolizaId, into the same two files.
        /// tipoCartera and ramo only choose the writer and do not filter which policies are
        /// written. Ids with no match are ignored and duplicate ids change nothing; an array
        /// matching no policy returns an ArchivosProceso with no paths set.
        /// </summary>
        public async Task<ArchivosProceso> WritePoliza(TIPO_CARTERA tipoCartera, int[] polizasId, string pathDir, RAMO ramo = default)
        {
            int NumRegistro = 1;
            ArchivosProceso archivos = new ArchivosProceso();
            try
            {
                // EF Core translates Contains on the array into an SQL IN over the given ids.
                int totalI = await _applicationDbContext.TB_Poliza.CountAsync(i => i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE && polizasId.Contains(i.PolizaId));
                int totalC = await _applicationDbContext.TB_Poliza.CountAsync(i => i.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE && polizasId.Contains(i.PolizaId));
                IWriterData writer;
                if (totalI > 0)
                {
                    NumRegistro = 1;
                    archivos.Path_Independiente = Path.Combine(pathDir, "independiente.mdb");
                    if (File.Exists(archivos.Path_Independiente))
                        File.Delete(archivos.Path_Independiente);
                    writer = GetWriterAccess(tipoCartera, archivos.Path_Independiente, ramo);
                    writer.ConfiguraDataBase(false);
                    var polizas = _applicationDbContext.TB_Poliza.Where(i => polizasId.Contains(i.PolizaId) && i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE).Include(i => i.Incisos).AsNoTracking();
                    // Incisos are matched by their own PolizaId, and the policy type is read
                    // through the Poliza navigation.
                    int total_incisos = await _applicationDbContext.TB_Inciso.Where(i => polizasId.Contains(i.PolizaId) && i.Poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE).AsNoTracking().CountAsync();
                    // Independent batches here cap at 1,000,000, while the collective block below
                    // caps at 100,000.
                    int steps = total_incisos < 1000000 ? total_incisos : 1000000;
                    int inicio = 1;
                    int fin = steps;
                    int ac = 0;
                    using (OleDbConnection oleDbConnection = new OleDbConnection(writerAccess.Connection))
                    {
                        oleDbConnection.Open();
                        foreach (var poliza in polizas)
                        {
                            foreach (var inciso in poliza.Incisos)
                            {
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if (ac + steps > total_incisos)
                                        fin = total_incisos - ac;
                                }
                                if (inicio == 1)
                                    writerAccess.BeginTransaction(oleDbConnection);
                                if (poliza.Ramo == RAMO.AMBOS)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza + (inciso.RAMO == RAMO.SISMO ? "_S" : "_H"), oleDbConnection);
                                else
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, oleDbConnection);
                                if (inicio == fin)
                                    writerAccess.CommitTransaction(oleDbConnection);
                                inicio++;
                            }
                        }
                        // This method has no CloseWriterRHMex step for any portfolio type or ramo.
                        writerAccess.CloseWriter(oleDbConnection);
                    }
                }
                if (totalC > 0)
                {
                    NumRegistro = 1;
                    archivos.Path_Colectiva = Path.Combine(pathDir, "colectiva.mdb");
                    if (File.Exists(archivos.Path_Colectiva))
                        File.Delete(archivos.Path_Colectiva);
                    writer = GetWriterAccess(tipoCartera, archivos.Path_Colectiva, ramo);
                    writer.ConfiguraDataBase(true);
                    var polizas = _applicationDbContext.TB_Poliza.Where(i => polizasId.Contains(i.PolizaId) && i.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE).Include(i => i.Capas).Include(i => i.Incisos).AsNoTracking();
                    int total_incisos = await _applicationDbContext.TB_Inciso.Where(i => polizasId.Contains(i.PolizaId) && i.Poliza.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE).AsNoTracking().CountAsync();
                    // With 250,000 collective incisos this gives batches of 100,000, 100,000 and
                    // 50,000.
                    int steps = total_incisos < 100000 ? total_incisos : 100000;
                    int inicio = 1;
                    int fin = steps;
                    int ac = 0;
                    using (OleDbConnection oleDbConnection = new OleDbConnection(writerAccess.Connection))
                    {
                        oleDbConnection.Open();
                        writerAccess.BeginTransaction(oleDbConnection);
                        foreach (var poliza in polizas)
                        {
                            // Every selected collective policy gets its general data written
                            // before any layers, all within one transaction.
                            writer.WriteTB_DatosGenerales(poliza, oleDbConnection);
                        }
                        writerAccess.CommitTransaction(oleDbConnection);
                        writerAccess.BeginTransaction(oleDbConnection);
                        foreach (var poliza in polizas)
                        {
                            writer.WriteTB_Capas(poliza, poliza.Capas, oleDbConnection);
                        }
                        writerAccess.CommitTransaction(oleDbConnection);
                        foreach (var poliza in polizas)
                        {
                            foreach (var inciso in poliza.Incisos)
                            {
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if (ac + steps > total_incisos)
                                        fin = total_incisos - ac;
                                }
                                if (inicio == 1)
                                    writerAccess.BeginTransaction(oleDbConnection);
                                if (poliza.Ramo == RAMO.AMBOS)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza + (inciso.RAMO == RAMO.SISMO ? "_S" : "_H"), oleDbConnection);
                                else
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, oleDbConnection);
                                if (inicio == fin)
                                    writerAccess.CommitTransaction(oleDbConnection);
                                inicio++;
                            }
                        }
                        writerAccess.CloseWriter(oleDbConnection);
                    }
                }
                return archivos;
            }
            catch (OleDbException odbcex)
            {
                // OLE DB errors are wrapped in a plain Exception with the original kept as the
                // inner exception.
                throw new Exception("Error al realizar operaciones de SQLite", odbcex);
            }
            catch (InvalidOperationException inops)
            {
                // An InvalidOperationException becomes an AccessServicePolizaException, which
                // keeps the original as its inner exception.
                throw new AccessServicePolizaException("Error al preparar la estructura de la póliza. Por favor, contacte a WELTEZO.", inops);
            }
            catch (Exception ex)
            {
                // Other failures are rethrown with their message unchanged and the original as the
                // inner exception, so nothing is logged here.
                throw new Exception(ex.Message, ex);
            }
        }
    }
}
