/*
 * WriteCartera and WritePoliza each turn TB_Poliza into a query, either a portfolio's policies or
 * chosen policy ids, and pass it to Escribe. Escribe runs the query twice: once for independent
 * policies and once for every other kind. Each time it picks a writer by portfolio type and line.
 * The database is read only inside Escribe. WriteCartera and WritePoliza catch any failure there,
 * log it and rethrow it wrapped. The returned ArchivosProceso holds a path only for a file that
 * was written.
 */
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Common.Exceptions;
using NorroRo.Core.CoreCommon;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using NorroRo.Locale;

namespace NorroRo.Core.XML
{
    /// <summary>
    /// Writes a portfolio, or chosen policies, as the engine's XML input: independiente.xml with the
    /// locations of independent policies, colectiva.xml with the general data, layers and locations
    /// of the collective ones. Given a line of business, only its policies (and those of both
    /// lines) and its locations are written. A file is written only when it has policies.
    /// </summary>
    public class XMLService
    {
        private readonly ILogger _logger;
        private readonly ApplicationDbContext _applicationDbContext;

        public XMLService(ILogger logger, ApplicationDbContext applicationDbContext)
        {
            _logger = logger;
            _applicationDbContext = applicationDbContext;
        }

        public async Task<ArchivosProceso> WriteCartera(TB_Cartera cartera, string pathDir, RAMO ramo = RAMO.NA)
        {
            try
            {
                // The query is only built here and Escribe runs it. Database errors, an
                // unsupported portfolio type and write errors therefore all land in this catch. A
                // null cartera also fails inside the try and gets wrapped.
                return await Escribe(cartera.TipoCartera, _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == cartera.CarteraId), pathDir, ramo);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "XMLService.WriteCartera");
                throw new XmlServiceCarteraException("Error al preparar la estructura de la cartera. Por favor, contacte a WELTEZO.", ex);
            }
        }

        public async Task<ArchivosProceso> WriteCartera(int carteraId, RAMO ramo, string pathDir)
        {
            // Loaded without tracking, only to read its id and type. A missing row is thrown
            // unwrapped and unlogged; the call below wraps its own failures.
            TB_Cartera cartera = await _applicationDbContext.TB_Cartera.AsNoTracking().FirstOrDefaultAsync(i => i.CarteraId == carteraId);
            if (cartera == null)
                throw new XmlServiceCarteraException("La cartera no existe.", null);
            return await WriteCartera(cartera, pathDir, ramo);
        }

        public async Task<ArchivosProceso> WritePoliza(TIPO_CARTERA tipoCartera, int[] polizasId, string pathDir, RAMO ramo)
        {
            try
            {
                // Policies are picked by id alone, whatever their portfolio, and the writer
                // follows tipoCartera as the caller gives it. An empty id list yields no policies,
                // so no file is written and both paths stay null.
                return await Escribe(tipoCartera, _applicationDbContext.TB_Poliza.Where(i => polizasId.Contains(i.PolizaId)), pathDir, ramo);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "XMLService.WritePoliza");
                throw new XmlServicePolizaException("Error al preparar la estructura de la póliza. Por favor, contacte a WELTEZO.", ex);
            }
        }

        /// <summary>
        /// ACTUALIZADA ignores the line. REGULATORIA gets the hydro writer only for HIDRO, so
        /// SISMO, AMBOS and NA all get the seismic one. Any other type throws.
        /// </summary>
        private static IWriterData GetWriterXML(TIPO_CARTERA tipo, WriterXML writerXML, RAMO ramo, ILogger logger)
        {
            switch (tipo)
            {
                case TIPO_CARTERA.ACTUALIZADA:
                    return new WriterActualizada(writerXML, logger);
                case TIPO_CARTERA.REGULATORIA:
                    if (ramo == RAMO.HIDRO)
                        return new WriterRegulatoriaHidro(writerXML, logger);
                    return new WriterRegulatoriaSismo(writerXML, logger);
                default:
                    throw new NotSupportedException(CultureHelper.GetValue("Tipo de cartera no soportada."));
            }
        }

        private async Task<ArchivosProceso> Escribe(TIPO_CARTERA tipo, IQueryable<TB_Poliza> polizas, string pathDir, RAMO ramo)
        {
            var archivos = new ArchivosProceso();
            // The folder is created even when neither query returns a policy.
            Directory.CreateDirectory(pathDir);
            // Example: SISMO keeps SISMO and AMBOS policies and drops HIDRO ones; NA keeps every
            // policy.
            if (ramo != RAMO.NA)
                polizas = polizas.Where(i => i.Ramo == ramo || i.Ramo == RAMO.AMBOS);

            var independientes = await polizas.Where(i => i.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE).Include(i => i.Incisos).AsNoTracking().ToListAsync();
            if (independientes.Count > 0)
            {
                archivos.Path_Independiente = Path.Combine(pathDir, Constants.File_Independiente);
                var writerXML = new WriterXML(_logger, archivos.Path_Independiente);
                IWriterData writer = GetWriterXML(tipo, writerXML, ramo, _logger);
                EscribeIncisos(writer, independientes, ramo);
                writerXML.CloseWriter();
            }

            // Every type other than INDEPENDIENTE counts as collective, and only these load their
            // layers.
            var colectivas = await polizas.Where(i => i.TipoPoliza != TIPO_POLIZA.INDEPENDIENTE).Include(i => i.Incisos).Include(i => i.Capas).AsNoTracking().ToListAsync();
            if (colectivas.Count > 0)
            {
                archivos.Path_Colectiva = Path.Combine(pathDir, Constants.File_Colectiva);
                var writerXML = new WriterXML(_logger, archivos.Path_Colectiva);
                IWriterData writer = GetWriterXML(tipo, writerXML, ramo, _logger);
                // The calls are grouped by kind: the general data of every policy, then the layers
                // of every policy, then the locations.
                foreach (var poliza in colectivas)
                    writer.WriteTB_DatosGenerales(poliza);
                foreach (var poliza in colectivas)
                    writer.WriteTB_Capas(poliza, poliza.Capas);
                EscribeIncisos(writer, colectivas, ramo);
                writerXML.CloseWriter();
            }
            return archivos;
        }

        /// <summary>
        /// Locations numbered from 1 in each file; those of a policy of both lines carry its number
        /// with "_S" or "_H", as its general data and layers do.
        /// </summary>
        private static void EscribeIncisos(IWriterData writer, List<TB_Poliza> polizas, RAMO ramo)
        {
            // One counter serves the whole file, so numbers run on across policies. A policy with
            // two locations followed by one with a single location gives 1, 2, 3. The next file
            // starts again at 1.
            int numRegistro = 1;
            foreach (var poliza in polizas)
            {
                foreach (var inciso in poliza.Incisos)
                {
                    // A skipped location takes no number. Example: with HIDRO, an AMBOS policy
                    // holding a SISMO location and a HIDRO location writes only the HIDRO one, as
                    // number 1 with the suffix _H. With NA both are written, and any line other
                    // than SISMO gets _H.
                    if (ramo != RAMO.NA && inciso.RAMO != ramo)
                        continue;
                    if (poliza.Ramo == RAMO.AMBOS)
                        writer.WriteTB_Incisos(poliza, inciso, numRegistro++, poliza.NumPoliza + (inciso.RAMO == RAMO.SISMO ? "_S" : "_H"));
                    else
                        writer.WriteTB_Incisos(poliza, inciso, numRegistro++, poliza.NumPoliza);
                }
            }
        }
    }
}
