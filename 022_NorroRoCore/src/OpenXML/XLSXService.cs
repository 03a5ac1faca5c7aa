/*
 * Loads the policies of a portfolio, or of given ids, optionally narrowed to one line of business,
 * together with their locations and layers. A writer chosen by portfolio type then fills a fresh
 * OpenXML workbook with them. Escribe splits the policies into independent and collective sets and
 * calls Libro once for each set that is not empty. Libro deletes any old file, writes general data
 * and layers (collective only) and then the location rows. The returned ArchivosProceso holds only
 * the paths of workbooks actually written; a set with no policies leaves its path unassigned.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Core.CoreCommon;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using NorroRo.Locale;

namespace NorroRo.Core.OpenXML
{
    /// <summary>
    /// Writes a portfolio, or chosen policies, as the import workbooks: independiente.xlsx (the
    /// locations of independent policies) and colectiva.xlsx (general data, layers and locations
    /// of the collective ones); cumulo.xlsx for accumulation portfolios and RNV.xlsx for
    /// non-valued risks. Given a line of business, only its policies (and those of both lines) and
    /// its locations are written.
    /// </summary>
    public class XLSXService
    {
        private readonly ILogger _logger;
        private readonly ApplicationDbContext _applicationDbContext;

        public XLSXService(ILogger logger, ApplicationDbContext applicationDbContext)
        {
            _logger = logger;
            _applicationDbContext = applicationDbContext;
        }

        /// <summary>
        /// The default RAMO.NA writes every policy and every location of the portfolio.
        /// </summary>
        public Task<ArchivosProceso> WriteCartera(TB_Cartera cartera, string pathDir, RAMO ramo = RAMO.NA) =>
            Escribe(cartera.TipoCartera, _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == cartera.CarteraId), pathDir, ramo);

        /// <summary>
        /// The portfolio only supplies the type that picks the writer; the policies come from
        /// polizasId.
        /// </summary>
        public Task<ArchivosProceso> WritePoliza(TB_Cartera cartera, int[] polizasId, string pathDir, RAMO ramo) =>
            Escribe(cartera.TipoCartera, _applicationDbContext.TB_Poliza.Where(i => polizasId.Contains(i.PolizaId)), pathDir, ramo);

        public Task<ArchivosProceso> WritePoliza(int polizaId, string pathDir, RAMO ramo, TIPO_CARTERA tipoCartera) =>
            Escribe(tipoCartera, _applicationDbContext.TB_Poliza.Where(i => i.PolizaId == polizaId), pathDir, ramo);

        /// <summary>
        /// Regulatory portfolios need one writer per line: HIDRO gets the storm writer, and any
        /// other ramo, including NA and AMBOS, gets the earthquake one. Any unlisted type throws
        /// NotSupportedException with a localized message.
        /// </summary>
        private IWriterData GetWriterXlsx(TIPO_CARTERA tipo, string pathFile, RAMO ramo)
        {
            var writerXlsx = new WriterXlsx(tipo, pathFile, _logger);
            switch (tipo)
            {
                case TIPO_CARTERA.ACTUALIZADA:
                    return new WriterActualizada(_logger, writerXlsx);
                case TIPO_CARTERA.REGULATORIA:
                    if (ramo == RAMO.HIDRO)
                        return new WriterRegulatoriaHidro(_logger, writerXlsx);
                    return new WriterRegulatoriaSismo(_logger, writerXlsx);
                case TIPO_CARTERA.CUMULOS:
                    return new WriterCumulo(_logger, writerXlsx);
                case TIPO_CARTERA.RNV:
                    return new WriterNoValuables(_logger, writerXlsx);
                default:
                    throw new NotSupportedException(CultureHelper.GetValue("Tipo de cartera no soportada."));
            }
        }

        private async Task<ArchivosProceso> Escribe(TIPO_CARTERA tipo, IQueryable<TB_Poliza> polizas, string pathDir, RAMO ramo)
        {
            var archivos = new ArchivosProceso();
            // Creates the folder if it is missing and does nothing if it already exists.
            Directory.CreateDirectory(pathDir);
            // Policies of both lines are kept for either line because they hold locations of each;
            // Libro then filters those locations one by one.
            if (ramo != RAMO.NA)
                polizas = polizas.Where(i => i.Ramo == ramo || i.Ramo == RAMO.AMBOS);

            // RNV portfolios are not split by policy type: every policy goes into one workbook,
            // recorded as Path_Independiente, and layers are not loaded.
            if (tipo == TIPO_CARTERA.RNV)
            {
                // Non-valued risks carry everything on the location row.
                var riesgos = await polizas.Include(i => i.Incisos).AsNoTracking().ToListAsync();
                if (riesgos.Count > 0)
                {
                    archivos.Path_Independiente = Path.Combine(pathDir, Constants.File_RNV_XLSX);
                    Libro(tipo, archivos.Path_Independiente, ramo, false, riesgos);
                }
                return archivos;
            }

            // Independent policies only need their locations; the collective query below also
            // loads their layers for the layers table.
            var independientes = await polizas.Where(i => i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE).Include(i => i.Incisos).AsNoTracking().ToListAsync();
            if (independientes.Count > 0)
            {
                archivos.Path_Independiente = Path.Combine(pathDir, Constants.File_Independiente_XLSX);
                Libro(tipo, archivos.Path_Independiente, ramo, false, independientes);
            }

            var colectivas = await polizas.Where(i => i.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE).Include(i => i.Incisos).Include(i => i.Capas).AsNoTracking().ToListAsync();
            if (colectivas.Count > 0)
            {
                // Accumulation portfolios name their collective workbook cumulo.xlsx instead of
                // colectiva.xlsx.
                archivos.Path_Colectiva = Path.Combine(pathDir, tipo == TIPO_CARTERA.CUMULOS ? Constants.File_Cumulo_XLSX : Constants.File_Colectiva_XLSX);
                Libro(tipo, archivos.Path_Colectiva, ramo, true, colectivas);
            }
            return archivos;
        }

        private void Libro(TIPO_CARTERA tipo, string pathFile, RAMO ramo, bool colectiva, List<TB_Poliza> polizas)
        {
            // The old workbook is removed first, so SpreadsheetDocument.Create always starts from
            // an empty file.
            if (File.Exists(pathFile))
                File.Delete(pathFile);
            IWriterData writer = GetWriterXlsx(tipo, pathFile, ramo);
            using (SpreadsheetDocument document = SpreadsheetDocument.Create(pathFile, SpreadsheetDocumentType.Workbook))
            {
                // ConfiguraDataBase is called first on the open document, with the colectiva flag.
                // The Write calls follow it, and Close ends them, all inside the using block.
                writer.ConfiguraDataBase(colectiva, document);
                if (colectiva)
                {
                    // All general-data rows are written before any layer rows, one pass per table,
                    // rather than policy by policy.
                    foreach (var poliza in polizas)
                        writer.WriteTB_DatosGenerales(poliza);
                    foreach (var poliza in polizas)
                        writer.WriteTB_Capas(poliza, poliza.Capas);
                }
                // numRegistro runs across every policy of the workbook, not per policy. For
                // example, two policies with 3 and 2 kept locations get numbers 1 to 5.
                int numRegistro = 1;
                foreach (var poliza in polizas)
                {
                    foreach (var inciso in poliza.Incisos)
                    {
                        // A skipped location takes no number, so the numbering has no gaps.
                        if (ramo != RAMO.NA && inciso.RAMO != ramo)
                            continue;
                        // A policy of both lines gets a suffix by the location's line. Policy P1
                        // gives P1_S for earthquake locations and P1_H for any other line,
                        // including AMBOS or NA.
                        if (poliza.Ramo == RAMO.AMBOS)
                            writer.WriteTB_Incisos(poliza, inciso, numRegistro++, poliza.NumPoliza + (inciso.RAMO == RAMO.SISMO ? "_S" : "_H"));
                        else
                            writer.WriteTB_Incisos(poliza, inciso, numRegistro++, poliza.NumPoliza);
                    }
                }
                // Close is called before the using block disposes the document.
                writer.Close();
            }
        }
    }
}
