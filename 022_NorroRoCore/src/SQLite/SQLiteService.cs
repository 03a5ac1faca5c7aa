/*
 * Exports policies and their locations from the application database into SQLite files in a given
 * directory, one file for independent policies and one for collective ones. Each public method
 * counts the matching policies. For each non-empty group it deletes any old file, gets a writer
 * from GetWriterSQLite, opens a connection from the writerSQLite field and streams rows into the
 * file. Collective files get their general data and their layers, each in a single transaction,
 * before their locations. Locations are always written in batched transactions, with the batch
 * size capped per method. The methods differ in how they pick policies, how the line of business
 * filters locations and how they report failure.
 */
using NorroRo.Common;
using NorroRo.Common.Exceptions;
using NorroRo.Core.Services;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using System;
using System.Linq;
using System.Threading.Tasks;
using NorroRo.Core.CoreCommon;
using Microsoft.Data.Sqlite;
using System.IO;

namespace NorroRo.Core.SQLite
{
    /// <summary>
    /// Keeps the logger shared by every export and the low-level writer built most recently by
    /// GetWriterSQLite.
    /// </summary>
    public class SQLiteService : BaseService
    {
        /// <summary>
        /// Receives every error these methods log. It is also passed into each writer that
        /// GetWriterSQLite builds.
        /// </summary>
        private readonly ILogger logger;
        /// <summary>
        /// Low-level writer for the file being built. GetWriterSQLite replaces it on each call, and
        /// the export code then reads its Connection and calls its transaction and close methods on
        /// it, so it must be set for a file before that file's connection is opened.
        /// </summary>
        private WriterSQLite writerSQLite;

        /// <summary>
        /// The database context goes to BaseService. The logger is kept for the export methods and
        /// for the writers they create.
        /// </summary>
        public SQLiteService(ILogger _logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            this.logger = _logger;
        }

        /// <summary>
        /// Builds the low-level SQLite writer for pathFile and wraps it in the writer that matches
        /// the portfolio type. For REGULATORIA the line of business picks the writer: Sismo gets
        /// the Sismo writer, and any other value, including NA, gets the Hidro one. Any
        /// other portfolio type returns null.
        /// </summary>
        private IWriterData GetWriterSQLite(TIPO_CARTERA tipo, string pathFile, RAMO ramo = RAMO.NA)
        {
            // The field is set before the switch, so the calling export can reach the same
            // low-level writer that the returned wrapper writes through.
            this.writerSQLite = new WriterSQLite(tipo, pathFile, logger);
            switch (tipo)
            {
                case TIPO_CARTERA.ACTUALIZADA:
                    return new WriterActualizada(logger, writerSQLite);
                case TIPO_CARTERA.REGULATORIA:
                    return ramo == RAMO.SISMO ? new WriterRegulatoriaSismo(logger, writerSQLite) : new WriterRegulatoriaHidro(logger, writerSQLite);
                case TIPO_CARTERA.CUMULOS:
                    return new WriterCumulo(logger, writerSQLite);
                case TIPO_CARTERA.RNV:
                    return new WriterNoValuable(logger, writerSQLite);
            }
            // A null here makes the caller's next call, ConfiguraDataBase, throw a
            // NullReferenceException. Each export's catch blocks then decide whether that becomes
            // a null result or a thrown exception.
            return null;
        }

        /// <summary>
        /// Exports one portfolio for a single line of business. Policies of that line and AMBOS
        /// policies are included. It returns an empty ArchivosProceso when there is nothing to
        /// write, and null when any step throws.
        /// </summary>
        public async Task<ArchivosProceso> WriteCartera(TB_Cartera cartera, string pathDir, RAMO ramo = RAMO.NA, bool adicional = false)
        {
            // Next record number for the current file. It restarts at 1 for each file and goes
            // into the error log, so after a failure it is one more than the number of locations
            // already written to that file.
            int NumRegistro = 1;
            var archivos = new ArchivosProceso();
            try
            {
                // Both counts use the same portfolio, line and type filters as the policy queries
                // below, so a zero count means that file is not created at all.
                var totalI = await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && (i.Ramo == ramo || i.Ramo == RAMO.AMBOS) && i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE);
                var totalC = await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && (i.Ramo == ramo || i.Ramo == RAMO.AMBOS) && i.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE);
                if (totalI == 0 && totalC == 0)
                {
                    return archivos;
                }

                IWriterData writer;
                if (totalI > 0)
                {
                    NumRegistro = 1;
                    // The _add names let an additional export sit beside the main files in the
                    // same directory instead of replacing them.
                    archivos.Path_Independiente = adicional ? Path.Combine(pathDir, "independiente_add.db") : Path.Combine(pathDir, "independiente.db");

                    // Removing an earlier file at this path keeps rows from a previous run out of
                    // the new file.
                    if (File.Exists(archivos.Path_Independiente))
                        File.Delete(archivos.Path_Independiente);

                    // This call also sets writerSQLite, whose connection string is read a few
                    // lines below, so it must come before the connection is built.
                    writer = GetWriterSQLite(cartera.TipoCartera, archivos.Path_Independiente, ramo);
                    // The argument is false for every independent file and true for every
                    // collective file in this class.
                    writer.ConfiguraDataBase(false);
                    // The query does not run here. It runs when the foreach below enumerates it,
                    // loading each policy with its locations and without change tracking.
                    var polizas = _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == cartera.CarteraId && (i.Ramo == ramo || i.Ramo == RAMO.AMBOS) && i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE).Include(i => i.Incisos).AsNoTracking();
                    // Counts only the locations of the requested line in this portfolio's
                    // independent policies. The batch sizes below are derived from this number.
                    var total_incisos = await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == cartera.CarteraId && i.RAMO == ramo && i.Poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE).AsNoTracking().CountAsync();
                    // Batch size is the location count capped at 100000. Example: 250000 locations
                    // give batches of 100000, 100000 and 50000, while 40 locations give a single
                    // batch of 40.
                    int steps = total_incisos < 100000 ? total_incisos : 100000;
                    // inicio is the 1-based position inside the current batch, fin is the size of
                    // that batch and ac is the number of locations in batches already finished.
                    int inicio = 1, fin = steps, ac = 0;
                    bool transaction_started = false;
                    // The connection string comes from the low-level writer just built for this
                    // file, so every write in this block goes to that file.
                    using (var sqliteConnection = new SqliteConnection(writerSQLite.Connection))
                    {
                        sqliteConnection.Open();
                        // Runs on the open connection before any location is written, so whatever
                        // it prepares is in place before the first row.
                        writer.ConfigureAdditionalFields(sqliteConnection);
                        foreach (var poliza in polizas)
                        {
                            foreach (var inciso in poliza.Incisos)
                            {
                                //Handle AMBOS 
                                if (poliza.Ramo == RAMO.AMBOS && inciso.RAMO != ramo) continue;

                                // Starts the next batch once the previous one has been committed.
                                // Tracing 250000 locations: after the first batch ac becomes
                                // 100000 and fin stays 100000; after the second batch ac is
                                // 200000, and 200000 plus 100000 exceeds 250000, so fin drops to
                                // 50000.
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if ((ac + steps) > total_incisos) fin = total_incisos - ac;
                                    transaction_started = false;
                                }
                                // The flag stops a second BeginTransaction while inicio is still 1.
                                // Locations skipped by the AMBOS filter above open none, so a batch
                                // is opened only for a location that is written.
                                if (inicio == 1 && !transaction_started)
                                {
                                    writerSQLite.BeginTransaction(sqliteConnection);
                                    transaction_started = true;
                                }
                                // Locations of an AMBOS policy get "_S" for Sismo or "_H"
                                // otherwise appended to the policy number. This keeps the two
                                // lines of the same policy apart in the output.
                                if (poliza.Ramo == RAMO.AMBOS)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza + (inciso.RAMO == RAMO.SISMO ? "_S" : "_H"), sqliteConnection);
                                else
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, sqliteConnection);

                                // The commit happens when the last position of the batch is
                                // written, so each full batch is one transaction. The final,
                                // shorter batch commits when inicio reaches the reduced fin.
                                if (inicio == fin) writerSQLite.CommitTransaction();
                                inicio++;
                            }
                        }

                        // Regulatory Hidro files get the extra CloseWriterRHMex step before the
                        // common close. Other combinations of portfolio type and line skip it.
                        if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA && ramo == RAMO.HIDRO)
                            writerSQLite.CloseWriterRHMex(sqliteConnection);

                        // The last step for the file runs while the connection is still open. The
                        // using block closes the connection right after it.
                        writerSQLite.CloseWriter(sqliteConnection);
                    }
                }

                // Collective here means any policy type other than INDEPENDIENTE. These policies
                // go to a separate file with its own record numbering.
                if (totalC > 0)
                {
                    NumRegistro = 1;
                    // Uses the same naming rule as the independent file, with _add for an
                    // additional export.
                    archivos.Path_Colectiva = adicional ? Path.Combine(pathDir, "colectiva_add.db") : Path.Combine(pathDir, "colectiva.db");

                    if (File.Exists(archivos.Path_Colectiva))
                        File.Delete(archivos.Path_Colectiva);

                    writer = GetWriterSQLite(cartera.TipoCartera, archivos.Path_Colectiva, ramo);
                    writer.ConfiguraDataBase(true);
                    // Each of the three foreach loops below enumerates this query again, so the
                    // policies, their locations and their layers are read from the database once
                    // per loop.
                    var polizas = _applicationDbContext.TB_Poliza.AsNoTracking().Include(i => i.Incisos).Include(i => i.Capas)
                        .Where(i => i.CarteraId == cartera.CarteraId && (i.Ramo == ramo || i.Ramo == RAMO.AMBOS) && i.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE);
                    // Counts only locations of the requested line, as in the independent block,
                    // and the location batches are sized from it.
                    var total_incisos = await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == cartera.CarteraId && i.RAMO == ramo && i.Poliza.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE).AsNoTracking().CountAsync();
                    using (var sqliteConnection = new SqliteConnection(writerSQLite.Connection))
                    {
                        sqliteConnection.Open();
                        writer.ConfigureAdditionalFields(sqliteConnection);

                        // General data for every policy is written in one transaction, layers in a
                        // second, and only then the locations in batches. So all general rows are
                        // in the file before any layer row, and all layers before any location.
                        writerSQLite.BeginTransaction(sqliteConnection);
                        foreach (var poliza in polizas)
                        {
                            writer.WriteTB_DatosGenerales(poliza, sqliteConnection);
                        }
                        writerSQLite.CommitTransaction();

                        writerSQLite.BeginTransaction(sqliteConnection);
                        foreach (var poliza in polizas)
                        {
                            // Passes the layers loaded by Include on this same policy.
                            writer.WriteTB_Capas(poliza, poliza.Capas, sqliteConnection);
                        }
                        writerSQLite.CommitTransaction();

                        // Same batch scheme as the independent file, with fresh counters and a
                        // fresh flag for this file.
                        int steps = total_incisos < 100000 ? total_incisos : 100000;
                        int inicio = 1, fin = steps, ac = 0;
                        bool transaction_started = false;
                        foreach (var poliza in polizas)
                        {
                            foreach (var inciso in poliza.Incisos)
                            {
                                //Handle AMBOS 
                                if (poliza.Ramo == RAMO.AMBOS && inciso.RAMO != ramo) continue;

                                // Moves to the next batch exactly as in the independent block; ac
                                // carries the locations already committed in this file.
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if ((ac + steps) > total_incisos) fin = total_incisos - ac;
                                    transaction_started = false;
                                }
                                // Skipped AMBOS locations take the continue above, so they neither
                                // open a batch nor move inicio.
                                if (inicio == 1 && !transaction_started)
                                {
                                    writerSQLite.BeginTransaction(sqliteConnection);
                                    transaction_started = true;
                                }
                                if (poliza.Ramo == RAMO.AMBOS)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza + (inciso.RAMO == RAMO.SISMO ? "_S" : "_H"), sqliteConnection);
                                else
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, sqliteConnection);

                                // Closes the batch on its last position, as in the independent
                                // block.
                                if (inicio == fin) writerSQLite.CommitTransaction();
                                inicio++;
                            }
                        }

                        // The same regulatory Hidro step as the independent file, placed before
                        // the common close.
                        if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA && ramo == RAMO.HIDRO)
                            writerSQLite.CloseWriterRHMex(sqliteConnection);

                        writerSQLite.CloseWriter(sqliteConnection);
                    }
                }

                // Paths are set only for files that were written. A group with no policies leaves
                // its path unset.
                return archivos;
            }
            catch (Exception ex)
            {
                // Any failure, including one from the SQLite writer or a portfolio type with no
                // writer, is logged with the record number and turned into a null result, so
                // callers must check for null instead of catching.
                this.logger.LogError(ex, $"Error al escribir SQLite: {NumRegistro}");
                return null;
            }
        }

        /// <summary>
        /// Exports a whole portfolio with no filter on line of business. INDEPENDIENTE and
        /// RNV policies go to the independent file. AGRUPADA and SEMIAGRUPADA policies go to
        /// the collective file.
        /// </summary>
        public async Task<ArchivosProceso> WriteCartera(TB_Cartera cartera, string pathDir, bool adicional = false)
        {
            // Record numbering restarts at 1 in each file, and an ArchivosProceso with no paths is
            // returned when neither group has policies.
            int NumRegistro = 1;
            var archivos = new ArchivosProceso();

            try
            {
                IWriterData writer;
                // Only INDEPENDIENTE and RNV count as independent here, and only AGRUPADA and
                // SEMIAGRUPADA as collective. A policy of any other type goes to neither file.
                // There is no early return, so with both counts at zero the method falls through
                // and returns an ArchivosProceso with no paths.
                var totalI = await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && (i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE || i.TipoPoliza == TIPO_POLIZA.RNV));
                var totalC = await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && (i.TipoPoliza == TIPO_POLIZA.AGRUPADA || i.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA));
                if (totalI > 0)
                {
                    NumRegistro = 1;
                    archivos.Path_Independiente = adicional ? Path.Combine(pathDir, "independiente_add.db") : Path.Combine(pathDir, "independiente.db");

                    if (File.Exists(archivos.Path_Independiente))
                        File.Delete(archivos.Path_Independiente);

                    // No line of business is passed, so the default NA applies and a REGULATORIA
                    // portfolio gets the Hidro writer.
                    writer = GetWriterSQLite(cartera.TipoCartera, archivos.Path_Independiente);
                    writer.ConfiguraDataBase(false);
                    var polizas = _applicationDbContext.TB_Poliza.AsNoTracking().Include(i => i.Incisos).Where(i => i.CarteraId == cartera.CarteraId && (i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE || i.TipoPoliza == TIPO_POLIZA.RNV));
                    var total_incisos = await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == cartera.CarteraId && (i.Poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE || i.Poliza.TipoPoliza == TIPO_POLIZA.RNV)).AsNoTracking().CountAsync();
                    // Batches here hold up to 1000000 locations. For example, 2500000 locations
                    // give batches of 1000000, 1000000 and 500000.
                    int steps = total_incisos < 1_000_000 ? total_incisos : 1_000_000;
                    int inicio = 1, fin = steps, ac = 0;
                    using (var sqliteConnection = new SqliteConnection(writerSQLite.Connection))
                    {
                        sqliteConnection.Open();
                        writer.ConfigureAdditionalFields(sqliteConnection);
                        foreach (var poliza in polizas)
                        {
                            foreach (var inciso in poliza.Incisos)
                            {
                                // Batch rollover follows the same arithmetic as in the
                                // line-filtered export.
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if ((ac + steps) > total_incisos) fin = total_incisos - ac;
                                }
                                // No flag is needed here, because no location is skipped and
                                // inicio is 1 only once per batch.
                                if (inicio == 1) writerSQLite.BeginTransaction(sqliteConnection);

                                // The line of business is not filtered here. Both lines of a
                                // AMBOS policy are written, told apart by the suffix.
                                if (poliza.Ramo == RAMO.AMBOS)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza + (inciso.RAMO == RAMO.SISMO ? "_S" : "_H"), sqliteConnection);
                                else
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, sqliteConnection);

                                if (inicio == fin) writerSQLite.CommitTransaction();
                                inicio++;
                            }
                        }

                        // This export has no CloseWriterRHMex step, whatever the portfolio type.
                        writerSQLite.CloseWriter(sqliteConnection);
                    }
                }

                // The collective group here covers only AGRUPADA and SEMIAGRUPADA policies.
                if (totalC > 0)
                {
                    NumRegistro = 1;
                    archivos.Path_Colectiva = adicional ? Path.Combine(pathDir, "colectiva_add.db") : Path.Combine(pathDir, "colectiva.db");

                    if (File.Exists(archivos.Path_Colectiva))
                        File.Delete(archivos.Path_Colectiva);

                    // Again no line is passed, so regulatory portfolios get the Hidro writer here
                    // too.
                    writer = GetWriterSQLite(cartera.TipoCartera, archivos.Path_Colectiva);
                    writer.ConfiguraDataBase(true);
                    var polizas = _applicationDbContext.TB_Poliza.AsNoTracking().Include(i => i.Incisos).Include(i => i.Capas)
                        .Where(i => i.CarteraId == cartera.CarteraId && (i.TipoPoliza == TIPO_POLIZA.AGRUPADA || i.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA));
                    var total_incisos = await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == cartera.CarteraId && (i.Poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA || i.Poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)).AsNoTracking().CountAsync();
                    using (var sqliteConnection = new SqliteConnection(writerSQLite.Connection))
                    {
                        sqliteConnection.Open();
                        writer.ConfigureAdditionalFields(sqliteConnection);

                        // The order is general data, then layers, then batched locations, as in
                        // the other collective exports. The policy query is read again for each
                        // loop.
                        writerSQLite.BeginTransaction(sqliteConnection);
                        foreach (var poliza in polizas)
                        {
                            writer.WriteTB_DatosGenerales(poliza, sqliteConnection);
                        }
                        writerSQLite.CommitTransaction();

                        writerSQLite.BeginTransaction(sqliteConnection);
                        foreach (var poliza in polizas)
                        {
                            writer.WriteTB_Capas(poliza, poliza.Capas, sqliteConnection);
                        }
                        writerSQLite.CommitTransaction();

                        // Uses the same 1000000 cap as this method's independent file.
                        int steps = total_incisos < 1_000_000 ? total_incisos : 1_000_000;
                        int inicio = 1, fin = steps, ac = 0;
                        foreach (var poliza in polizas)
                        {
                            foreach (var inciso in poliza.Incisos)
                            {
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if ((ac + steps) > total_incisos) fin = total_incisos - ac;
                                }
                                // Opens each batch on its first position. Every location of every
                                // collective policy is written, and AMBOS policies get their
                                // suffix.
                                if (inicio == 1) writerSQLite.BeginTransaction(sqliteConnection);

                                if (poliza.Ramo == RAMO.AMBOS)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza + (inciso.RAMO == RAMO.SISMO ? "_S" : "_H"), sqliteConnection);
                                else
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, sqliteConnection);

                                if (inicio == fin) writerSQLite.CommitTransaction();
                                inicio++;
                            }
                        }

                        // The file is closed while the connection is open. The using block then
                        // releases the connection.
                        writerSQLite.CloseWriter(sqliteConnection);
                    }
                }

                // Only the paths of the files actually written are set.
                return archivos;
            }
            catch (SqliteException ex)
            {
                // SQLite errors are rethrown inside a general exception, while any other failure
                // is logged and gives null, so callers see two different kinds of failure.
                throw new Exception("Error al realizar operaciones de SQLite", ex);
            }
            catch (Exception ex)
            {
                // Failures other than SQLite errors, including a missing writer, end here and
                // become a null result.
                logger.LogError(ex, "Error al escribir SQLITE");
                return null;
            }
        }

        /// <summary>
        /// Exports a portfolio found by its id for one line of business. It writes only the
        /// locations whose own line matches, always under the main file names, and reports failures
        /// by throwing, never by returning null.
        /// </summary>
        public async Task<ArchivosProceso> WriteCartera(int carteraId, RAMO ramo, string pathDir)
        {
            int NumRegistro = 1;
            var archivos = new ArchivosProceso();

            try
            {
                // Both main files are removed first, even for a group that turns out empty, so no
                // file from an earlier run stays in pathDir.
                if (File.Exists(Path.Combine(pathDir, "independiente.db")))
                    File.Delete(Path.Combine(pathDir, "independiente.db"));

                if (File.Exists(Path.Combine(pathDir, "colectiva.db")))
                    File.Delete(Path.Combine(pathDir, "colectiva.db"));

                // An unknown id gives null, and the property access in the next query then throws.
                // The last catch rethrows that with the same message.
                var c = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync(i => i.CarteraId == carteraId);
                var cartera = c;
                // These counts include AMBOS policies and policies of the requested line.
                var totalI = await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE && (i.Ramo == RAMO.AMBOS || i.Ramo == ramo));
                var totalC = await _applicationDbContext.TB_Poliza.CountAsync(i => i.CarteraId == cartera.CarteraId && i.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE && (i.Ramo == RAMO.AMBOS || i.Ramo == ramo));

                IWriterData writer;
                if (totalI > 0)
                {
                    NumRegistro = 1;
                    archivos.Path_Independiente = Path.Combine(pathDir, "independiente.db");

                    if (File.Exists(archivos.Path_Independiente))
                        File.Delete(archivos.Path_Independiente);

                    writer = GetWriterSQLite(cartera.TipoCartera, archivos.Path_Independiente, ramo);
                    writer.ConfiguraDataBase(false);
                    // Unlike the counts above, this query does not filter by line of business.
                    // Every independent policy of the portfolio is read, and the line is checked
                    // for each location below.
                    var polizas = _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == cartera.CarteraId && i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE).Include(i => i.Incisos).AsNoTracking();
                    // This count also covers locations of every line, so the batch counters follow
                    // every location the loop visits, whether it is written or not.
                    var total_incisos = await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == cartera.CarteraId && i.Poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE).AsNoTracking().CountAsync();
                    int steps = total_incisos < 1_000_000 ? total_incisos : 1_000_000;
                    int inicio = 1, fin = steps, ac = 0;
                    using (var sqliteConnection = new SqliteConnection(writerSQLite.Connection))
                    {
                        sqliteConnection.Open();
                        writer.ConfigureAdditionalFields(sqliteConnection);
                        foreach (var poliza in polizas)
                        {
                            foreach (var inciso in poliza.Incisos)
                            {
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if ((ac + steps) > total_incisos) fin = total_incisos - ac;
                                }
                                // A batch whose locations all belong to another line still opens
                                // and commits a transaction, with no rows in it.
                                if (inicio == 1) writerSQLite.BeginTransaction(sqliteConnection);
                                
                                // No suffix is added for AMBOS policies here, since only one line
                                // is ever written to the file.
                                if (inciso.RAMO == ramo)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, sqliteConnection);

                                if (inicio == fin) writerSQLite.CommitTransaction();
                                inicio++;
                            }
                        }

                        // The regulatory Hidro step follows the same rule as in the other
                        // line-filtered export.
                        if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA && ramo == RAMO.HIDRO)
                            writerSQLite.CloseWriterRHMex(sqliteConnection);

                        writerSQLite.CloseWriter(sqliteConnection);
                    }
                }

                if (totalC > 0)
                {
                    NumRegistro = 1;
                    // This method always uses the main collective name and has no _add variant.
                    archivos.Path_Colectiva = Path.Combine(pathDir, "colectiva.db");

                    if (File.Exists(archivos.Path_Colectiva))
                        File.Delete(archivos.Path_Colectiva);

                    writer = GetWriterSQLite(cartera.TipoCartera, archivos.Path_Colectiva, ramo);
                    writer.ConfiguraDataBase(true);
                    // Reads every non-independent policy of the portfolio, whatever its line. Each
                    // of the three loops below runs this query again.
                    var polizas = _applicationDbContext.TB_Poliza.AsNoTracking().Include(i => i.Incisos).Include(i => i.Capas).Where(i => i.CarteraId == cartera.CarteraId && i.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE);
                    // Counts the locations of every line, so the batch counters match the loop,
                    // which visits all of them.
                    var total_incisos = await _applicationDbContext.TB_Inciso.Where(i => i.Poliza.CarteraId == cartera.CarteraId && i.Poliza.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE).AsNoTracking().CountAsync();
                    using (var sqliteConnection = new SqliteConnection(writerSQLite.Connection))
                    {
                        sqliteConnection.Open();
                        writer.ConfigureAdditionalFields(sqliteConnection);

                        // General data goes first in one transaction, then layers in a second,
                        // then the locations in batches.
                        writerSQLite.BeginTransaction(sqliteConnection);
                        foreach (var poliza in polizas)
                        {
                            // This overload also takes the line of business, unlike the calls in
                            // the other exports.
                            writer.WriteTB_DatosGenerales(poliza, ramo, sqliteConnection);
                        }
                        writerSQLite.CommitTransaction();

                        writerSQLite.BeginTransaction(sqliteConnection);
                        foreach (var poliza in polizas)
                        {
                            writer.WriteTB_Capas(poliza, poliza.Capas, sqliteConnection);
                        }
                        writerSQLite.CommitTransaction();

                        // Batches hold up to 1000000 locations, counted over every line.
                        int steps = total_incisos < 1_000_000 ? total_incisos : 1_000_000;
                        int inicio = 1, fin = steps, ac = 0;
                        foreach (var poliza in polizas)
                        {
                            foreach (var inciso in poliza.Incisos)
                            {
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if ((ac + steps) > total_incisos) fin = total_incisos - ac;
                                }
                                // Each batch opens on its first position, whether or not that
                                // location is written.
                                if (inicio == 1) writerSQLite.BeginTransaction(sqliteConnection);
                                // Only locations of the requested line are written, and
                                // NumRegistro moves only when one is written.
                                if (inciso.RAMO == ramo)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, sqliteConnection);

                                if (inicio == fin) writerSQLite.CommitTransaction();
                                inicio++;
                            }
                        }

                        if (cartera.TipoCartera == TIPO_CARTERA.REGULATORIA && ramo == RAMO.HIDRO)
                            writerSQLite.CloseWriterRHMex(sqliteConnection);

                        // Common close for the collective file, while the connection is still
                        // open.
                        writerSQLite.CloseWriter(sqliteConnection);
                    }
                }

                // Paths are set only for the groups that had policies of the requested line or
                // AMBOS policies.
                return archivos;
            }
            catch (SqliteException ex)
            {
                // SQLite errors are wrapped in a general exception that keeps the original as
                // inner exception.
                throw new Exception("Error al realizar operaciones de SQLite", ex);
            }
            catch (InvalidOperationException ioex)
            {
                // An InvalidOperationException from any step is turned into this method's own
                // portfolio exception.
                throw new SQLiteServiceCarteraException("Error al preparar la estructura de la cartera. Por favor, contacte a WELTEZO.", ioex);
            }
            catch (Exception ex)
            {
                // Any other failure, including a portfolio id that was not found, is rethrown with
                // the same message and the original as inner exception.
                throw new Exception(ex.Message, ex);
            }
        }

        /// <summary>
        /// Exports an explicit set of policy ids, with the portfolio type supplied by the caller
        /// instead of read from a portfolio. An empty id array gives zero counts and an
        /// ArchivosProceso with no paths.
        /// </summary>
        public async Task<ArchivosProceso> WritePoliza(TIPO_CARTERA tipoCartera, int[] polizasId, string pathDir, RAMO ramo = RAMO.NA)
        {
            int NumRegistro = 1;
            var archivos = new ArchivosProceso();

            try
            {
                // INDEPENDIENTE and RNV policies go to the independent file. SEMIAGRUPADA and
                // AGRUPADA policies go to the collective file. Other types are written to
                // neither.
                var totalI = await _applicationDbContext.TB_Poliza.CountAsync(i => (i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE || i.TipoPoliza == TIPO_POLIZA.RNV) && polizasId.Contains(i.PolizaId));
                var totalC = await _applicationDbContext.TB_Poliza.CountAsync(i => (i.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA || i.TipoPoliza == TIPO_POLIZA.AGRUPADA) && polizasId.Contains(i.PolizaId));

                IWriterData writer;
                if (totalI > 0)
                {
                    NumRegistro = 1;
                    archivos.Path_Independiente = Path.Combine(pathDir, "independiente.db");

                    if (File.Exists(archivos.Path_Independiente))
                        File.Delete(archivos.Path_Independiente);

                    writer = GetWriterSQLite(tipoCartera, archivos.Path_Independiente, ramo);
                    writer.ConfiguraDataBase(false);
                    // Ids with no matching policy, or whose policy is of another type, return
                    // nothing. Duplicate ids do not repeat a policy, since each row can match only
                    // once.
                    var polizas = _applicationDbContext.TB_Poliza.Where(i => polizasId.Contains(i.PolizaId) && (i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE || i.TipoPoliza == TIPO_POLIZA.RNV)).Include(i => i.Incisos).AsNoTracking();
                    // Locations are matched on their own PolizaId, while the type check goes
                    // through their policy.
                    var total_incisos = await _applicationDbContext.TB_Inciso.Where(i => polizasId.Contains(i.PolizaId) && (i.Poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE || i.Poliza.TipoPoliza == TIPO_POLIZA.RNV)).AsNoTracking().CountAsync();
                    int steps = total_incisos < 1_000_000 ? total_incisos : 1_000_000;
                    int inicio = 1, fin = steps, ac = 0;
                    // The connection is opened on the file of the writer just built for this
                    // group.
                    using (var sqliteConnection = new SqliteConnection(writerSQLite.Connection))
                    {
                        sqliteConnection.Open();
                        writer.ConfigureAdditionalFields(sqliteConnection);
                        foreach (var poliza in polizas)
                        {
                            foreach (var inciso in poliza.Incisos)
                            {
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if ((ac + steps) > total_incisos) fin = total_incisos - ac;
                                }
                                if (inicio == 1) writerSQLite.BeginTransaction(sqliteConnection);

                                if (poliza.Ramo == RAMO.AMBOS)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza + (inciso.RAMO == RAMO.SISMO ? "_S" : "_H"), sqliteConnection);
                                else
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, sqliteConnection);

                                if (inicio == fin) writerSQLite.CommitTransaction();
                                inicio++;
                            }
                        }

                        writerSQLite.CloseWriter(sqliteConnection);
                    }
                }

                if (totalC > 0)
                {
                    NumRegistro = 1;
                    // The main collective name is used, so an earlier file with that name in
                    // pathDir is replaced.
                    archivos.Path_Colectiva = Path.Combine(pathDir, "colectiva.db");

                    if (File.Exists(archivos.Path_Colectiva))
                        File.Delete(archivos.Path_Colectiva);

                    writer = GetWriterSQLite(tipoCartera, archivos.Path_Colectiva, ramo);
                    writer.ConfiguraDataBase(true);
                    // Layers are loaded along with locations, because the collective file also
                    // gets layer rows. Each of the three loops below runs this query again.
                    var polizas = _applicationDbContext.TB_Poliza.AsNoTracking().Include(i => i.Incisos).Include(i => i.Capas).Where(i => polizasId.Contains(i.PolizaId) && (i.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA || i.TipoPoliza == TIPO_POLIZA.AGRUPADA));
                    var total_incisos = await _applicationDbContext.TB_Inciso.Where(i => polizasId.Contains(i.PolizaId) && (i.Poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA || i.Poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)).AsNoTracking().CountAsync();
                    using (var sqliteConnection = new SqliteConnection(writerSQLite.Connection))
                    {
                        sqliteConnection.Open();
                        writer.ConfigureAdditionalFields(sqliteConnection);

                        // General data first, then layers, each in one transaction, then the
                        // locations in batches.
                        writerSQLite.BeginTransaction(sqliteConnection);
                        foreach (var poliza in polizas)
                        {
                            writer.WriteTB_DatosGenerales(poliza, sqliteConnection);
                        }
                        writerSQLite.CommitTransaction();

                        writerSQLite.BeginTransaction(sqliteConnection);
                        foreach (var poliza in polizas)
                        {
                            writer.WriteTB_Capas(poliza, poliza.Capas, sqliteConnection);
                        }
                        writerSQLite.CommitTransaction();

                        // The collective file batches at 100000 locations, while the independent
                        // file above uses 1000000.
                        int steps = total_incisos < 100_000 ? total_incisos : 100_000;
                        int inicio = 1, fin = steps, ac = 0;
                        foreach (var poliza in polizas)
                        {
                            foreach (var inciso in poliza.Incisos)
                            {
                                if (inicio > fin)
                                {
                                    ac += fin;
                                    inicio = 1;
                                    if ((ac + steps) > total_incisos) fin = total_incisos - ac;
                                }
                                // Every location is written, so inicio is 1 only at the start of
                                // each batch.
                                if (inicio == 1) writerSQLite.BeginTransaction(sqliteConnection);

                                if (poliza.Ramo == RAMO.AMBOS)
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza + (inciso.RAMO == RAMO.SISMO ? "_S" : "_H"), sqliteConnection);
                                else
                                    writer.WriteTB_Incisos(poliza, inciso, NumRegistro++, poliza.NumPoliza, sqliteConnection);

                                if (inicio == fin) writerSQLite.CommitTransaction();
                                inicio++;
                            }
                        }
                        // The common close runs for every portfolio type. This method never calls
                        // CloseWriterRHMex.
                        writerSQLite.CloseWriter(sqliteConnection);
                    }
                }

                // Paths are set only for the groups that had matching ids.
                return archivos;
            }
            catch (SqliteException ex)
            {
                // SQLite errors are wrapped in a general exception that keeps the original as
                // inner exception.
                throw new Exception("Error al realizar operaciones de SQLite", ex);
            }
            catch (InvalidOperationException ioex)
            {
                // An InvalidOperationException becomes this method's own policy exception.
                throw new SQLiteServicePolizaException("Error al preparar la estructura de la póliza. Por favor, contacte a WELTEZO.", ioex);
            }
            catch (Exception ex)
            {
                // Any other failure, such as a portfolio type with no writer, is rethrown with the
                // same message and the original as inner exception.
                throw new Exception(ex.Message, ex);
            }
        }
    }
}
