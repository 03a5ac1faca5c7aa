/*
 * Gives each inciso a zone, a property class and a rate by finding the shapefile polygon that
 * holds its coordinates, then looking that zone up in in-memory rate tables. Cartera, poliza or
 * single inciso entry points load rows through the EF Core context and route each inciso by RAMO.
 * SISMO picks a table by floor count, and every other RAMO picks one by the seafront flag and
 * construction type. The result is written to TARIFA_AMIS, ZONA_TARIFA_AMIS and
 * TIPO_INMUEBLE_AMIS, then saved. Both shapefile readers are static and shared under one lock, and
 * the lookups report OK, NOT_EXIST or ERROR through DataBaseResponse.
 */
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using System;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using NorroRo.Common;
using NorroRo.Locale;
using NetTopologySuite.Geometries;
using System.Runtime.Loader;
using NetTopologySuite.IO;
using NorroRo.Common.Tarifas;
using Microsoft.Extensions.Logging;
using Microsoft.EntityFrameworkCore;
using System.IO;

namespace NorroRo.Core.Services
{
    public class TarifaService : BaseService, ITarifaService
    {
        #region Atributes
        private readonly ILogger _logger;
        /// <summary>
        /// SISMO rates for buildings of 1 to 5 floors, keyed by the zone code read from the sismo
        /// shapefile; each row is {zone, rate}. CalculoTarifasSISMO reads the rate with
        /// Double.Parse, which uses the current culture, so these strings depend on '.' being that
        /// culture's decimal separator.
        /// </summary>
        protected string[][] EdificiosBajos = new string[][] {
            new[] { "A", "0.2800" },
            new[] { "B", "1.1500" },
            new[] { "B1", "0.9400" },
            new[] { "C", "1.1500" },
            new[] { "D", "1.2700" },
            new[] { "E", "0.9400" },
            new[] { "F", "1.9000" },
            new[] { "G", "5.6800" },
            new[] { "H1", "4.8100" },
            new[] { "H2", "4.1900" },
            new[] { "I", "1.3800" },
            new[] { "J", "7.2600" },
            new[] { "K", "1.3800" },
        };
        /// <summary>
        /// Same zone keys and string layout as EdificiosBajos, holding a rate for contents rather
        /// than buildings.
        /// </summary>
        protected string[][] ContenidosBajos = new string[][] {
            new[] { "A", "0.1400" },
            new[] { "B", "0.5800" },
            new[] { "B1", "0.4700" },
            new[] { "C", "0.5800" },
            new[] { "D", "0.6400" },
            new[] { "E", "0.4700" },
            new[] { "F", "0.9500" },
            new[] { "G", "2.8400" },
            new[] { "H1", "2.4000" },
            new[] { "H2", "2.1000" },
            new[] { "I", "0.6900" },
            new[] { "J", "3.6300" },
            new[] { "K", "0.6900" },
        };
        /// <summary>
        /// SISMO building rates used by CalculoTarifasSISMO for both the 6 to 11 floor ("Medios")
        /// and the over 11 floor ("Altos") classes, e.g. zone "G" gives 14.21 for either.
        /// </summary>
        protected string[][] EdificiosAltos = new string[][] {
            new[] { "A", "0.6900" },
            new[] { "B", "2.8800" },
            new[] { "B1", "2.3500" },
            new[] { "C", "2.8800" },
            new[] { "D", "3.1800" },
            new[] { "E", "2.3500" },
            new[] { "F", "4.7400" },
            new[] { "G", "14.2100" },
            new[] { "H1", "12.0200" },
            new[] { "H2", "10.4800" },
            new[] { "I", "3.4600" },
            new[] { "J", "18.5000" },
            new[] { "K", "3.4600" },
        };
        /// <summary>
        /// Same zone keys and string layout as EdificiosAltos, holding a rate for contents.
        /// </summary>
        protected string[][] ContenidosAltos = new string[][] {
            new[] { "A", "0.3500" },
            new[] { "B", "1.4400" },
            new[] { "B1", "1.1800" },
            new[] { "C", "1.4400" },
            new[] { "D", "1.5900" },
            new[] { "E", "1.1800" },
            new[] { "F", "2.3700" },
            new[] { "G", "7.1000" },
            new[] { "H1", "6.0100" },
            new[] { "H2", "5.2400" },
            new[] { "I", "1.7300" },
            new[] { "J", "9.0800" },
            new[] { "K", "1.7300" },
        };
        protected string[] Ded2Coas10 = new string[] { "A", "B", "C", "D" };
        protected string[] Ded2Coas25 = new string[] { "B1", "E", "F" };
        protected string[] Ded2Coas30 = new string[] { "I", "K" };
        protected string[] Ded3Coas30 = new string[] { "H1", "H2" };
        protected string[] Ded4Coas30 = new string[] { "G" };
        protected string[] Ded5Coas30 = new string[] { "J" };
        /// <summary>
        /// Passed to ShapefileDataReader only when a static reader is first opened; the reader then
        /// keeps that factory even though ObtenTarifaInciso(TB_Inciso) assigns a new one on every
        /// call.
        /// </summary>
        protected GeometryFactory Factory { get; private set; }
        /// <summary>
        /// Both readers are static and shared by every instance. Each is opened lazily on first use
        /// and rewound with Reset on later calls. A lookup holds lockReaders from the open or
        /// rewind to its match, so concurrent lookups do not move each other's cursor.
        /// </summary>
        public static ShapefileDataReader readerSismo;
        public static ShapefileDataReader readerHidro;
        private static readonly object lockReaders = new object();
        /// <summary>
        /// Rates for non-seafront locations, used by BuscaPrimaPura. Column 0 must equal the zone
        /// text read from column 1 of the hidro shapefile exactly, and columns 1, 2 and 3 are the
        /// Vivienda, Edificios and Industrias rates.
        /// </summary>
        protected string[][] hidroAMISInterior = new string[][]
        {
            new[] { "a1 Peninsula de Yucatan", "3.5000", "5.0000", "8.0000" },
            new[] { "a1 Pacifico Sur", "2.0000", "3.0000", "5.0000" },
            new[] { "a1 Golfo de Mexico", "2.0000", "3.0000", "5.0000" },
            new[] { "a1 Interior de la Republica", "0.8000", "1.2000", "1.4000" },
            new[] { "a2", "0.2000", "0.4000", "0.6000" },
            new[] { "a3", "0.2000", "0.4000", "0.6000" },
        };
        /// <summary>
        /// Seafront counterpart of hidroAMISInterior, with the same row keys and column order; only
        /// the a1 coastal rows differ from the interior table.
        /// </summary>
        protected string[][] hidroAMISFrenteMar = new string[][]
        {
            new[] { "a1 Peninsula de Yucatan", "6.0000", "14.0000", "16.0000" },
            new[] { "a1 Pacifico Sur", "3.0000", "5.0000", "8.0000" },
            new[] { "a1 Golfo de Mexico", "3.0000", "5.0000", "8.0000" },
            new[] { "a1 Interior de la Republica", "0.8000", "1.2000", "1.4000" },
            new[] { "a2", "0.2000", "0.4000", "0.6000" },
            new[] { "a3", "0.2000", "0.4000", "0.6000" },
        };
        #endregion
        #region Constructor
        public TarifaService(ILogger logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext) {
            _logger = logger;
        }
        #endregion

        #region Public
        /// <summary>
        /// Loads the poliza with its Incisos eagerly, since the overload below iterates them; a
        /// missing id gives NOT_EXIST without touching the database further.
        /// </summary>
        public async Task<DataBaseResponse> ObtenTarifasPoliza(Int32 polizaId){
            TB_Poliza poliza = await _applicationDbContext.TB_Poliza.Include(i => i.Incisos).FirstOrDefaultAsync(i => i.PolizaId == polizaId);
            if (poliza == null) return new DataBaseResponse() { dataBaseState = DataBaseState.NOT_EXIST };

            return await ObtenTarifasPoliza(poliza);
        }
        /// <summary>
        /// Computes every inciso in memory first, then commits them all with a single
        /// SaveChangesAsync.
        /// </summary>
        public async Task<DataBaseResponse> ObtenTarifasPoliza(TB_Poliza poliza)
        {
            foreach (TB_Inciso inciso in poliza.Incisos)
            {
                ObtenTarifaInciso(inciso);
            }

            // SaveChangesAsync returns the number of entries written, so ERROR also results when
            // nothing changed, for example a poliza with no incisos or recalculated values equal
            // to the stored ones.
            if (await _applicationDbContext.SaveChangesAsync() > 0) return new DataBaseResponse() { dataBaseState = DataBaseState.OK };

            return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR };
        }
        /// <summary>
        /// Builds a Localization from the entity's columns, computes the tariff and copies Tarifa,
        /// Zona and Inmueble back onto the tracked entity; callers must save the context
        /// afterwards.
        /// </summary>
        public void ObtenTarifaInciso(TB_Inciso inciso) {
            Factory = new GeometryFactory();
            InformacionTarifa informacionTarifa = null;
            if (inciso.RAMO == RAMO.SISMO)
            {
                // For SISMO a null LATITUD or LONGITUD becomes 0, so the point is looked up at (0,
                // 0) instead of failing; NUM_PISOS is still cast directly.
                Common.Tarifas.Localization localization = new Common.Tarifas.Localization {
                    Latitud = (inciso.LATITUD == null ? 0 : (Double)inciso.LATITUD),
                    Longitud = (inciso.LONGITUD == null ? 0 : (Double)inciso.LONGITUD),
                    NUM_PISOS = (Int32)inciso.NUM_PISOS
                };
                informacionTarifa = CalculoTarifasSISMO(localization);
            }
            else
            {
                // The non-SISMO path casts LATITUD, LONGITUD, NUM_PISOS and PRIMERA_LINEA_MAR with
                // no null default and also needs TIPO_CONSTRUCCION for BuscaPrimaPura.
                Common.Tarifas.Localization localization = new Common.Tarifas.Localization {
                    Latitud = (Double)inciso.LATITUD,
                    Longitud = (Double)inciso.LONGITUD,
                    NUM_PISOS = (Int32)inciso.NUM_PISOS,
                    PRIMERA_LINEA_MAR = (Int32)inciso.PRIMERA_LINEA_MAR,
                    TIPO_CONSTRUCCION = inciso.TIPO_CONSTRUCCION
                };
                informacionTarifa = CalculoTarifasHIDRO(localization);
            }

            // Both calculators always return an object, even on a failed lookup, so these
            // assignments run in every case and overwrite any earlier tariff with the new,
            // possibly empty, values.
            inciso.TARIFA_AMIS = informacionTarifa.Tarifa;
            inciso.ZONA_TARIFA_AMIS = informacionTarifa.Zona;
            inciso.TIPO_INMUEBLE_AMIS = informacionTarifa.Inmueble;
        }
        /// <summary>
        /// In-memory variant for callers that already hold a Localization: any RAMO other than
        /// SISMO goes to the HIDRO calculation, and nothing is saved.
        /// </summary>
        public InformacionTarifa ObtenTarifaInciso(Common.Tarifas.Localization localization) {
            InformacionTarifa informacionTarifa = null;
            if (localization.RAMO == RAMO.SISMO)
            {
                informacionTarifa = CalculoTarifasSISMO(localization);
            }
            else
            {
                informacionTarifa = CalculoTarifasHIDRO(localization);
            }
            return informacionTarifa;
        }
        public async Task<DataBaseResponse> ObtenTarifaInciso(Int32 incisoId)
        {
            // The inciso is loaded alone, without its poliza, because only its own columns are
            // needed.
            TB_Inciso inciso = await _applicationDbContext.TB_Inciso.FirstOrDefaultAsync(i => i.Id == incisoId);
            if (inciso == null) return new DataBaseResponse() { dataBaseState = DataBaseState.NOT_EXIST };

            ObtenTarifaInciso(inciso);

            // As in ObtenTarifasPoliza, ERROR here can just mean the recalculated values equalled
            // the stored ones.
            if (await _applicationDbContext.SaveChangesAsync() > 0) return new DataBaseResponse() { dataBaseState = DataBaseState.OK };

            return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR };
        }
        /// <summary>
        /// An inciso counts as rated only when it has a zone and a nonzero rate. A location found
        /// in no polygon gets the "Sin_Zona_AMIS" text as its zone but never has a rate set by the
        /// calculators.
        /// </summary>
        public Boolean HasTarifa(TB_Inciso inciso) {
            return !(inciso.ZONA_TARIFA_AMIS == null || inciso.TARIFA_AMIS == 0);
        }
        /// <summary>
        /// Finds the sismo zone for the point, then picks a building table by floor count and takes
        /// the rate of the matching zone row.
        /// </summary>
        public InformacionTarifa CalculoTarifasSISMO(Common.Tarifas.Localization localization) {
            DataBaseResponse dataBaseResponse;
            // The open-or-rewind and the full scan stay inside one lock because the reader is a
            // static forward-only cursor; a Reset from another thread mid-scan would skip or
            // repeat records.
            lock (lockReaders)
            {
                if (readerSismo == null)
                {
                    String dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tarifas");
                    readerSismo = new ShapefileDataReader(Path.Combine(dir, @"TB_TAGSismo.shp"), Factory);
                }
                else
                {
                    readerSismo.Reset();
                }

                // The scan must run right after Reset (or opening) so that it starts from the
                // first record.
                dataBaseResponse = GetZonaSismo(readerSismo, localization);
            }
            // No containing polygon: the zone becomes the localized "Sin_Zona_AMIS" text, with no
            // rate and no Inmueble.
            if (dataBaseResponse.dataBaseState == DataBaseState.NOT_EXIST)
                return new InformacionTarifa()
                {
                    Zona = CultureHelper.GetValue("Sin_Zona_AMIS")
                };
            else if (dataBaseResponse.dataBaseState == DataBaseState.ERROR)
                return new InformacionTarifa();
            else {
                // RawData holds an ITAGSismo only on the OK path, which GetZonaSismo fills from
                // columns 2 and 5 of the matching record.
                ITAGSismo iTAGSismo = dataBaseResponse.RawData as ITAGSismo;
                InformacionTarifa informacionTarifa = new InformacionTarifa() { Zona = iTAGSismo.ZONA_AMIS };
                String[][] datos = null;
                // The three ranges do not overlap, so at most one branch assigns. Example: 3
                // floors in zone "G" gives "Bajos" and 5.68, while 8 floors in the same zone gives
                // "Medios" and 14.21 from EdificiosAltos.
                if (localization.NUM_PISOS >= 1 && localization.NUM_PISOS <= 5)
                {
                    informacionTarifa.Inmueble = "Bajos";
                    datos = EdificiosBajos;
                }
                if (localization.NUM_PISOS >= 6 && localization.NUM_PISOS <= 11)
                {
                    informacionTarifa.Inmueble = "Medios";
                    datos = EdificiosAltos;
                }
                if (localization.NUM_PISOS > 11)
                {
                    informacionTarifa.Inmueble = "Altos";
                    datos = EdificiosAltos;
                }
                // Zero or negative floor counts match no range: the zone is kept but Inmueble is
                // empty and no rate is set.
                if (datos == null)
                {
                    informacionTarifa.Inmueble = "";
                    return informacionTarifa;
                }
                // Zone codes are unique in each table, so at most one row matches; a zone with no
                // row leaves Tarifa unset.
                foreach (string[] edificio in datos)
                {
                    if (edificio[0] == informacionTarifa.Zona) informacionTarifa.Tarifa = Double.Parse(edificio[1]);
                }
                return informacionTarifa;
            }
        }
        /// <summary>
        /// Same open-or-rewind pattern as the sismo path, on the zonas alfa shapefile, followed by
        /// a rate lookup that depends on the building type and seafront flag.
        /// </summary>
        public InformacionTarifa CalculoTarifasHIDRO(Common.Tarifas.Localization localization) {
            DataBaseResponse dataBaseResponse;
            lock (lockReaders)
            {
                if (readerHidro == null)
                {
                    String dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tarifas");
                    readerHidro = new ShapefileDataReader(Path.Combine(dir, @"TB_ZonasAlfa.shp"), Factory);
                }
                else
                {
                    readerHidro.Reset();
                }

                // Kept inside the lock for the same reason as the sismo scan: the static reader's
                // cursor must not move while this scan reads it.
                dataBaseResponse = GetZonasAlfa(readerHidro, localization);
            }
            if (dataBaseResponse.dataBaseState == DataBaseState.NOT_EXIST)
                return new InformacionTarifa()
                {
                    Zona = CultureHelper.GetValue("Sin_Zona_AMIS")
                };
            else if (dataBaseResponse.dataBaseState == DataBaseState.ERROR)
                return new InformacionTarifa();
            else
            {
                // Only the zone text from shapefile column 1 is carried forward, and
                // BuscaPrimaPura then fills Inmueble and Tarifa in place.
                IZonaAlfa iZonaAlfa = dataBaseResponse.RawData as IZonaAlfa;
                InformacionTarifa informacionTarifa = new InformacionTarifa() { Zona = iZonaAlfa.ZonasAlfa };
                BuscaPrimaPura(ref informacionTarifa, localization);
                return informacionTarifa;
            }
        }
        /// <summary>
        /// Picks the seafront or the interior table, finds the zone row, then picks the column by
        /// GetTipoEdificio. An unknown TIPO_CONSTRUCCION (null type) or an unmatched zone leaves
        /// Inmueble and Tarifa unset.
        /// </summary>
        private void BuscaPrimaPura(ref InformacionTarifa tarifa, Common.Tarifas.Localization localization)
        {
            // Example: "HMex_Fabrica_Nave" maps to "Ligero", so GetFrente is true even inland. In
            // "a1 Golfo de Mexico" it then gets 8.0 from the seafront table instead of the
            // interior 5.0, while "HMex_Oficina" inland ("Macizo", flag 0) stays on the interior
            // table at 3.0.
            Boolean frente = GetFrente(localization.PRIMERA_LINEA_MAR, GetTipoConstrutivoAMIS(localization.TIPO_CONSTRUCCION));
            String tipoEdificio = GetTipoEdificio(localization.TIPO_CONSTRUCCION);
            // The seafront table is used when PRIMERA_LINEA_MAR is 1 (seafront, as the import's
            // validator and the engines read it) or GetFrente is true; otherwise the interior
            // table is used. For the same zone the choice can change the rate a lot:
            // "a1 Peninsula de Yucatan" with Vivienda is 6.0 on the seafront and 3.5 inland.
            if (localization.PRIMERA_LINEA_MAR == 1 | frente)
            {
                foreach (string[] AMIS in hidroAMISFrenteMar)
                {
                    if (AMIS[0] == tarifa.Zona)
                    {
                        switch (tipoEdificio)
                        {
                            case "Vivienda":
                                tarifa.Inmueble = "Vivienda";
                                tarifa.Tarifa = Double.Parse(AMIS[1]);
                                break;
                            case "Edificios":
                                tarifa.Inmueble = "Edificios";
                                tarifa.Tarifa = Double.Parse(AMIS[2]);
                                break;
                            case "Nave_Industrial":
                                tarifa.Inmueble = "Industrias";
                                tarifa.Tarifa = Double.Parse(AMIS[3]);
                                break;
                            default:
                                break;
                        }
                    }
                }
            }
            else if (localization.PRIMERA_LINEA_MAR != 1 && !frente)
            {
                foreach (string[] AMIS in hidroAMISInterior)
                {
                    if (AMIS[0] == tarifa.Zona)
                    {
                        switch (tipoEdificio)
                        {
                            case "Vivienda":
                                tarifa.Inmueble = "Vivienda";
                                tarifa.Tarifa = Double.Parse(AMIS[1]);
                                break;
                            case "Edificios":
                                tarifa.Inmueble = "Edificios";
                                tarifa.Tarifa = Double.Parse(AMIS[2]);
                                break;
                            case "Nave_Industrial":
                                tarifa.Inmueble = "Industrias";
                                tarifa.Tarifa = Double.Parse(AMIS[3]);
                                break;
                            default:
                                break;
                        }
                    }
                }
            }
        }
        private Boolean GetFrente(Int32 PrimeraLineaMar, String TipoEdificioAMIS) {
            // True when the AMIS kind (GetTipoConstrutivoAMIS) is "Ligero", or when PrimeraLineaMar
            // is 1 and the kind is "Macizo"; every other combination gives false.
            return (PrimeraLineaMar != 1 || !(TipoEdificioAMIS == "Macizo")) && !(TipoEdificioAMIS == "Ligero") ? false : true;
        }
        /// <summary>
        /// Classifies the construction code for GetFrente: housing codes and unknown codes both
        /// return null, which GetFrente treats as neither "Macizo" nor "Ligero".
        /// </summary>
        private String GetTipoConstrutivoAMIS(String TipoConstructivo) {
            switch (TipoConstructivo)
            {
                case "HMex_Casa_Hab":
                case "HMex_Casa_Hab_Lujo":
                case "HMex_Depa_Hab":
                case "HMex_Depa_Hab_Lujo":
                case "HMex_Casa_Hab_Hipo":
                    return null;

                case "HMex_Oficina":
                case "HMex_Hotel":
                case "HMex_Escuela":
                case "HMex_Hospital":
                case "HMex_Tienda_Edif":
                case "HMex_Restau_Edif":
                case "HMex_BodegaNV_Edif":
                case "HMex_BodegaVM_Edif":
                case "HMex_BodegaSV_Edif":
                case "HMex_Fabrica_Edif":
                    return "Macizo";

                case "HMex_Tienda_Nave":
                case "HMex_Restau_Nave":
                case "HMex_BodegaNV_Nave":
                case "HMex_BodegaVM_Nave":
                case "HMex_BodegaSV_Nave":
                case "HMex_Fabrica_Nave":
                case "HMex_Gasolinera":
                    return "Ligero";
                default:
                    return null;
            }
        }
        /// <summary>
        /// Uses the same three code groups as GetTipoConstrutivoAMIS but returns the switch labels
        /// that BuscaPrimaPura uses to choose the rate column.
        /// </summary>
        private String GetTipoEdificio(String TipoConstructivo)
        {
            switch (TipoConstructivo)
            {
                case "HMex_Casa_Hab":
                case "HMex_Casa_Hab_Lujo":
                case "HMex_Depa_Hab":
                case "HMex_Depa_Hab_Lujo":
                case "HMex_Casa_Hab_Hipo":
                    return "Vivienda";

                case "HMex_Oficina":
                case "HMex_Hotel":
                case "HMex_Escuela":
                case "HMex_Hospital":
                case "HMex_Tienda_Edif":
                case "HMex_Restau_Edif":
                case "HMex_BodegaNV_Edif":
                case "HMex_BodegaVM_Edif":
                case "HMex_BodegaSV_Edif":
                case "HMex_Fabrica_Edif":
                    return "Edificios";

                case "HMex_Tienda_Nave":
                case "HMex_Restau_Nave":
                case "HMex_BodegaNV_Nave":
                case "HMex_BodegaVM_Nave":
                case "HMex_BodegaSV_Nave":
                case "HMex_Fabrica_Nave":
                case "HMex_Gasolinera":
                    return "Nave_Industrial";
                default:
                    return null;
            }
        }
        /// <summary>
        /// Walks the reader from its current position and returns the first record whose geometry
        /// contains the point, so with overlapping polygons file order decides the zone.
        /// </summary>
        private DataBaseResponse GetZonaSismo(ShapefileDataReader readerSismo, Common.Tarifas.Localization localization)
        {
            try
            {
                // Coordinate takes X then Y, so longitude goes first; swapping them would look up
                // a different place.
                Coordinate ubicacion = new Coordinate(localization.Longitud, localization.Latitud);
                while (readerSismo.Read())
                {
                    if (readerSismo.Geometry is Polygon polygon)
                    {
                        if (polygon.Contains(new Point(ubicacion)))
                        {
                            return new DataBaseResponse() {
                                dataBaseState = DataBaseState.OK,
                                RawData = new ITAGSismo {
                                    ZONA_AMIS = readerSismo.GetString(2),
                                    ZONA_SISMO = readerSismo.GetString(5)
                                }
                            };
                        }
                    }
                    else
                    {
                        // Any geometry that is not a Polygon is treated as a MultiPolygon; if the
                        // cast yields null, the resulting exception is caught below and reported
                        // as ERROR.
                        MultiPolygon multiPolygon = readerSismo.Geometry as MultiPolygon;

                        if (multiPolygon.Contains(new Point(ubicacion)))
                        {
                            return new DataBaseResponse()
                            {
                                dataBaseState = DataBaseState.OK,
                                RawData = new ITAGSismo
                                {
                                    ZONA_AMIS = readerSismo.GetString(2),
                                    ZONA_SISMO = readerSismo.GetString(5)
                                }
                            };
                        }
                    }
                }

                return new DataBaseResponse() { dataBaseState = DataBaseState.NOT_EXIST };
            }
            catch (Exception ex)
            {
                // Every exception during the scan, including a reader or geometry failure, is
                // logged and turned into ERROR, which the caller maps to an empty
                // InformacionTarifa.
                _logger.LogError("GetZonaSismo", ex.Message, ex);
                return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR };
            }
        }
        /// <summary>
        /// Mirror of GetZonaSismo for the hidro shapefile: first containing polygon wins and only
        /// its column 1 is kept, as the zone name compared against the hidro tables.
        /// </summary>
        private DataBaseResponse GetZonasAlfa(ShapefileDataReader readerHidro, Common.Tarifas.Localization localization)
        {
            try
            {
                Coordinate ubicacion = new Coordinate(localization.Longitud, localization.Latitud);
                while (readerHidro.Read())
                {
                    if (readerHidro.Geometry is Polygon polygon)
                    {
                        if (polygon.Contains(new Point(ubicacion)))
                        {
                            return new DataBaseResponse()
                            {
                                dataBaseState = DataBaseState.OK,
                                RawData = new IZonaAlfa
                                {
                                    ZonasAlfa = readerHidro.GetString(1)
                                }
                            };
                        }
                    }
                    else
                    {
                        MultiPolygon multiPolygon = readerHidro.Geometry as MultiPolygon;

                        if (multiPolygon.Contains(new Point(ubicacion)))
                        {
                            return new DataBaseResponse()
                            {
                                dataBaseState = DataBaseState.OK,
                                RawData = new IZonaAlfa
                                {
                                    ZonasAlfa = readerHidro.GetString(1)
                                }
                            };
                        }
                    }
                }

                return new DataBaseResponse() { dataBaseState = DataBaseState.NOT_EXIST };
            }
            catch (Exception ex)
            {
                _logger.LogError("GetZonasAlfa", ex.Message, ex);
                return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR };
            }
        }
        /// <summary>
        /// Recalculates every inciso of every poliza in the cartera. Each poliza is saved by
        /// ObtenTarifasPoliza, and the context is saved once more after the queue progress is
        /// updated.
        /// </summary>
        public async Task CalculaCarteraTarifas(Int32 CarteraId, TB_Queue tB_Queue) {
            // Polizas and their Incisos are loaded together so the loop runs without further
            // queries; Count is read right after, so the cartera must exist.
            TB_Cartera cartera = await _applicationDbContext.TB_Cartera.Include(i => i.Polizas).ThenInclude(i => i.Incisos).FirstOrDefaultAsync(i => i.CarteraId == CarteraId);
            Int32 total_polizas = cartera.Polizas.Count;
            Int32 poliza_actual = 0;
            foreach (TB_Poliza poliza in cartera.Polizas)
            {
                // The DataBaseResponse is not checked, so a poliza that ends in ERROR still counts
                // toward progress.
                await ObtenTarifasPoliza(poliza);

                // Progress is set before the counter moves on. With 4 polizas the values are 0,
                // 25, 50 and 75, so this loop never writes 100.
                tB_Queue.Porcentaje = Math.Round(((Double)(poliza_actual / (Double)total_polizas) * 100), 2);
                poliza_actual++;
                await _applicationDbContext.SaveChangesAsync();
            }
        }
        #endregion
    }
}
