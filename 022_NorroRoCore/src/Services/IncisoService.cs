/*
 * Reads, converts and saves a policy's TB_Inciso rows, and serves them as paged grid rows and as
 * GeoJSON-style map features. List and map methods query TB_Inciso or TB_Resultado directly. The
 * GetIncisoUI path loads one stored row and turns it into an import object through the Set*
 * helpers. The SetInciso* methods go the other way: Procesa* calls the Get* helpers to build or
 * load entity rows, then a validator checks them, and only then are they saved. A SISMO or HIDRO
 * policy keeps one row per location. An AMBOS policy keeps a SISMO row plus a HIDRO row whose
 * KeyPair holds the SISMO row's Id, so saving a new AMBOS location takes two SaveChangesAsync
 * calls. The portfolio type or import format picks the converter and validator, and TipoPoliza
 * decides which deductible, coinsurance and limit columns are copied.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.EntityFrameworkCore;
using NorroRo.Config;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Core.Validator;
using NorroRo.Database.Models.Entity;
using NorroRo.Common.ViewsModels;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.FileProviders;
using NorroRo.Common.Tarificacion;
using NorroRo.Core.Cluster;
using NorroRo.Database.Models;
using RH_Mex.Utils;
using tarificacion = NorroRo.Common;
using NorroRoEntity = NorroRo.Database.Models.Entity;

namespace NorroRo.Core.Services
{
    /// <summary>
    /// Every query goes through the _applicationDbContext handed to BaseService. One instance
    /// therefore shares one change tracker across its calls, and the two-step AMBOS saves depend on
    /// that tracker keeping the entities between their first and second SaveChangesAsync.
    /// </summary>
    public class IncisoService : BaseService
    {
        readonly Microsoft.Extensions.Logging.ILogger _logger;

        /// <summary>
        /// Fallback KeyPair given by GetCommonA, GetCommonC, GetCommonA_XML and GetRNV when the
        /// import object carries 0. Nothing in this class assigns it, so those rows get 0, the
        /// value the list queries treat as a primary row.
        /// </summary>
        protected int KeyPair = 0;

        public IncisoService(ILogger logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            _logger = logger;

        }

        /// <summary>
        /// Counts the policy's rows with KeyPair 0, narrowed to IDENTIFICADOR values containing the
        /// given text when one is passed. A null or empty identificador skips that filter. The
        /// count runs in the database as one query.
        /// </summary>
        public async Task<DataBaseResponse> CountIncisos(int polizaId, string identificador = null)
        {
            int total = 0;
            IQueryable<TB_Inciso> incisos = _applicationDbContext.TB_Inciso.Where(i => i.PolizaId == polizaId && i.KeyPair == 0);
            if (!string.IsNullOrEmpty(identificador))
                incisos = incisos.Where(i => i.IDENTIFICADOR.Contains(identificador));
            total = await incisos.CountAsync();

            // The total travels boxed in RawData. The state is OK even for a policy with no rows,
            // which gives 0.
            return new ProcedureResponse() { RawData = total, dataBaseState = DataBaseState.OK };
        }

        /// <summary>
        /// Builds one page of rows for the location grid. The filter, order and paging run in the
        /// database and are projected to IncisoViewModelQuery, and ToList materializes them. Each
        /// row then becomes an IncisoViewModel whose fields depend on tipoCartera. The pairing
        /// check below issues its own count query per row, so a page of 5 costs 1 + 5 queries.
        /// </summary>
        public DataBaseResponse GetAllIncisos(TIPO_CARTERA tipoCartera, int polizaId, int pageNo = 1, int pageSize = 5, string identificador = null)
        {

            // Paired HIDRO rows are dropped before paging, as CountIncisos counts, so a page holds
            // pageSize locations.
            IQueryable<TB_Inciso> data = _applicationDbContext.TB_Inciso.Where(i => i.PolizaId == polizaId && i.KeyPair == 0).AsNoTracking().AsQueryable<TB_Inciso>();

            if (!string.IsNullOrEmpty(identificador))
                data = data.Where(i => i.IDENTIFICADOR.Contains(identificador));

            // Descending Id puts the newest rows first and gives Skip and Take a fixed order.
            // Without OrderBy the rows on a page would depend on whatever order the database
            // returns.
            data = data.OrderByDescending(i => i.Id).Skip(pageNo).Take(pageSize);

            // Only these columns are read. Nothing else of TB_Inciso is fetched for the grid.
            IQueryable<IncisoViewModelQuery> incisos = data.Select(i => new IncisoViewModelQuery
            {
                CLAVE_PAIS = i.CLAVE_PAIS,
                CONSEC_VALOR_ASEGURABLE = i.CONSEC_VALOR_ASEGURABLE,
                CONT_VALOR_ASEGURABLE = i.CONT_VALOR_ASEGURABLE,
                CONVENIO_VALOR_ASEGURABLE = i.CONVENIO_VALOR_ASEGURABLE,
                Id = i.Id,
                IDENTIFICADOR = i.IDENTIFICADOR,
                INM_VALOR_ASEGURABLE = i.INM_VALOR_ASEGURABLE,
                NUM_PISOS = i.NUM_PISOS,
                PolizaId = i.PolizaId,
                RAMO = i.RAMO,
                TIPO_CONSTRUCCION = i.TIPO_CONSTRUCCION,
                TIPO_INMUEBLE_AMIS = i.TIPO_INMUEBLE_AMIS,
                USO_INMUEBLE = i.USO_INMUEBLE,
                KeyPair = i.KeyPair
            });

            List<IncisoViewModel> incisosViewModels = new List<IncisoViewModel>();
            string usoInmueble = "";


            // Only the catalog that matches tipoCartera is created, and the others stay null.
            // ACTUALIZADA gets uso_inmueble_p, CUMULOS gets uso_inmueble_c, RNV gets
            // uso_inmueble_rnv, and every other value, REGULATORIA included, gets uso_inmueble_r.
            // Each branch below touches only the catalog made for its own type.
            NorroRo.Common.Plus.DetalleCatalogoPlus uso_inmueble_p = null;
            NorroRo.Common.Regulatorio.DetalleCatalogoRegulatorio uso_inmueble_r = null;
            NorroRo.Common.Cumulos.DetalleCatalogoCumulo uso_inmueble_c = null;
            NorroRo.Common.NoValuables.DetalleCatalogoRNV uso_inmueble_rnv = null;
            if (tipoCartera == TIPO_CARTERA.ACTUALIZADA)
                uso_inmueble_p = new NorroRo.Common.Plus.DetalleCatalogoPlus();
            else if (tipoCartera == TIPO_CARTERA.CUMULOS)
                uso_inmueble_c = new NorroRo.Common.Cumulos.DetalleCatalogoCumulo();
            else if (tipoCartera == TIPO_CARTERA.RNV)
                uso_inmueble_rnv = new NorroRo.Common.NoValuables.DetalleCatalogoRNV();
            else
                uso_inmueble_r = new NorroRo.Common.Regulatorio.DetalleCatalogoRegulatorio();

            // ToList runs the paged query once. The loop then works on materialized rows while it
            // sends further queries through the same context.
            foreach (var item in incisos.ToList())
            {

                // ramo starts as the row's own RAMO, which picks the catalog lookup. It is
                // replaced further down by the result of the pairing check.
                var ramo = item.RAMO;
                // Reset for every row, so a row whose branch sets no text does not show the text
                // of the previous row.
                usoInmueble = "";

                // ACTUALIZADA and REGULATORIA resolve the use code through a catalog. HIDRO rows use the
                // flood catalog and every other ramo uses the earthquake one.
                if (tipoCartera == TIPO_CARTERA.ACTUALIZADA)
                {
                    // USO_INMUEBLE must have a value for ACTUALIZADA and REGULATORIA rows. .Value throws
                    // when it is null.
                    int usoInmuebleInt = item.USO_INMUEBLE.Value;
                    usoInmueble = ramo == RAMO.HIDRO ? uso_inmueble_p.GetUsoInmuebleHidro((short)usoInmuebleInt) : uso_inmueble_p.GetUsoInmueble((short)usoInmuebleInt); 
                }
                else if (tipoCartera == TIPO_CARTERA.REGULATORIA)
                {
                    int usoInmuebleInt = item.USO_INMUEBLE.Value;
                    usoInmueble = ramo == RAMO.HIDRO ? uso_inmueble_r.GetUsoInmuebleHidro((short)usoInmuebleInt) : uso_inmueble_r.GetUsoInmueble((short)usoInmuebleInt);
                }
                else
                {
                    // CUMULOS and RNV rows land here. A fresh RNV catalog is built for each row,
                    // and the RNV branch below uses it. usoInmueble stays empty for these types.
                    uso_inmueble_rnv = new NorroRo.Common.NoValuables.DetalleCatalogoRNV();
                }

                // A row shows AMBOS when another row of the same policy holds its Id in KeyPair,
                // that is, when it has a HIDRO partner. Example: SISMO row 40 with a partner whose
                // KeyPair is 40 shows AMBOS, while a SISMO row 41 with no partner keeps SISMO.
                ramo = (_applicationDbContext.TB_Inciso.AsNoTracking().Count(i => i.PolizaId == item.PolizaId && i.KeyPair != 0 && i.KeyPair == item.Id) > 0) ? RAMO.AMBOS : item.RAMO;
                // RNV rows reuse general columns the way GetRNV stores them: USO_INMUEBLE holds
                // DESCRIPCION, NUM_PISOS holds TIPO_RIESGO, CONT_VALOR_ASEGURABLE holds
                // PRIMA_EMITIDA and INM_VALOR_ASEGURABLE holds SUMA_ASEGURADA. The (int) casts
                // throw when USO_INMUEBLE or NUM_PISOS is null.
                if (tipoCartera == TIPO_CARTERA.RNV)
                {
                    // "C2" formats as currency with two decimals in the current thread culture, so
                    // the symbol and separators follow the server's culture settings.
                    incisosViewModels.Add(new IncisoViewModel
                    {
                        PolizaId = item.PolizaId,
                        Id = item.Id,
                        Identificador = item.IDENTIFICADOR,
                        Descripcion = uso_inmueble_rnv.GetDescripcion((int)item.USO_INMUEBLE),
                        TipoRiesgo = uso_inmueble_rnv.GetRiesgo((int)item.NUM_PISOS),
                        PrimaEmitida = item.CONT_VALOR_ASEGURABLE,
                        PrimaEmitidaS = item.CONT_VALOR_ASEGURABLE.ToString("C2"),
                        ValorAsegurable = item.INM_VALOR_ASEGURABLE,
                        ValorAsegurableS = item.INM_VALOR_ASEGURABLE.ToString("C2")
                    });
                }
                else if (tipoCartera == TIPO_CARTERA.CUMULOS)
                {
                    // Cumulo rows keep GIRO in TIPO_CONSTRUCCION and NUM_CUMULO in
                    // TIPO_INMUEBLE_AMIS, as GetCommonC writes them. The insured value is the sum
                    // of the four VALOR_ASEGURABLE columns. Example: 100 + 50 + 20 + 0 gives 170,
                    // and ValorAsegurableS shows that figure as currency.
                    incisosViewModels.Add(new IncisoViewModel
                    {
                        PolizaId = item.PolizaId,
                        Id = item.Id,
                        Identificador = item.IDENTIFICADOR,
                        Ramo = ramo,
                        Giro = uso_inmueble_c.GetGiro(item.TIPO_CONSTRUCCION, item.CLAVE_PAIS),
                        NumCumulo = item.TIPO_INMUEBLE_AMIS,
                        ValorAsegurable = item.INM_VALOR_ASEGURABLE + item.CONT_VALOR_ASEGURABLE + item.CONSEC_VALOR_ASEGURABLE + item.CONVENIO_VALOR_ASEGURABLE,
                        ValorAsegurableS = (item.INM_VALOR_ASEGURABLE + item.CONT_VALOR_ASEGURABLE + item.CONSEC_VALOR_ASEGURABLE + item.CONVENIO_VALOR_ASEGURABLE).ToString("C2")
                    });
                }
                else
                {
                    // NUM_PISOS.Value and USO_INMUEBLE.Value throw when the column is null, so
                    // ACTUALIZADA and REGULATORIA rows need both columns set.
                    incisosViewModels.Add(new IncisoViewModel
                    {
                        PolizaId = item.PolizaId,
                        Id = item.Id,
                        Identificador = item.IDENTIFICADOR,
                        Ramo = ramo,
                        NumPisos = (int)item.NUM_PISOS.Value,
                        UsoInmueble = (int)item.USO_INMUEBLE.Value,
                        UsoInmuebleS = usoInmueble,
                        ValorAsegurable = item.INM_VALOR_ASEGURABLE + item.CONT_VALOR_ASEGURABLE + item.CONSEC_VALOR_ASEGURABLE + item.CONVENIO_VALOR_ASEGURABLE,
                        ValorAsegurableS = (item.INM_VALOR_ASEGURABLE + item.CONT_VALOR_ASEGURABLE + item.CONSEC_VALOR_ASEGURABLE + item.CONVENIO_VALOR_ASEGURABLE).ToString("C2")
                    });
                }
            }
            // An empty page returns an empty list with state OK. This path never reports ERROR.
            return new ProcedureResponse() { RawData = incisosViewModels, dataBaseState = DataBaseState.OK };
        }

        /// <summary>
        /// Loads one row by primary key, together with its Poliza and that policy's Cartera.
        /// GetIncisoActualizado and the Regulatorio and Cumulo converters read the policy through
        /// inciso.Poliza. Returns null when no row has that Id. The entity is tracked, so any later
        /// change to it would be picked up by SaveChangesAsync on this context.
        /// </summary>
        public async Task<TB_Inciso> GetInciso(int incisoId)
        {
            return await _applicationDbContext.TB_Inciso
                .Include(i => i.Poliza)
                    .ThenInclude(i => i.Cartera)
                .FirstOrDefaultAsync(i => i.Id == incisoId);
        }

        /// <summary>
        /// Same shape as GetInciso, but it matches KeyPair instead of Id. Given a SISMO row's Id,
        /// it returns a row paired to it, or null when there is none. The match is on KeyPair
        /// alone, with no policy filter.
        /// </summary>
        public async Task<TB_Inciso> GetIncisoAmbosRamos(int incisoId)
        {
            return await _applicationDbContext.TB_Inciso
                .Include(i => i.Poliza)
                    .ThenInclude(i => i.Cartera)
                .FirstOrDefaultAsync(i => i.KeyPair == incisoId);
        }

        /// <summary>
        /// Lists every row of every policy in the portfolio for the map, summing the four
        /// VALOR_ASEGURABLE columns into one value. The query runs without tracking and honours the
        /// cancellation token.
        /// </summary>
        public async Task<List<InmuebleViewModel>> GetAllInciso(int carteraId, System.Threading.CancellationToken cancellationToken)
        {
            return await _applicationDbContext.TB_Inciso
            .Include(i => i.Poliza)
                .ThenInclude(i => i.Cartera)
            .Where(i => i.Poliza.CarteraId == carteraId)
            .Select(i => new InmuebleViewModel
            {
                A = i.NUM_REGISTRO,
                B = i.Poliza.NumPoliza,
                C = i.LATITUD.Value,
                D = i.LONGITUD.Value,
                E = i.INM_VALOR_ASEGURABLE + i.CONT_VALOR_ASEGURABLE + i.CONSEC_VALOR_ASEGURABLE + i.CONVENIO_VALOR_ASEGURABLE,
            }).AsNoTracking().ToListAsync(cancellationToken);
        }

        public List<InmuebleViewModel> GetAllCluster(int carteraId, string geoHashes, System.Threading.CancellationToken cancellationToken)
        {

            List<InmuebleViewModel> response_c = new List<InmuebleViewModel>();
            IQueryable<InmuebleViewModel> response = _applicationDbContext.TB_Inciso
             .Include(i => i.Poliza)
                 .ThenInclude(i => i.Cartera)
             .Where(i => i.Poliza.CarteraId == carteraId)
             .Select(i => new InmuebleViewModel
             {
                 A = i.NUM_REGISTRO,
                 C = i.LATITUD.Value,
                 D = i.LONGITUD.Value,
                 E = i.INM_VALOR_ASEGURABLE + i.CONT_VALOR_ASEGURABLE + i.CONSEC_VALOR_ASEGURABLE + i.CONVENIO_VALOR_ASEGURABLE,
             }).AsQueryable();
            return response_c;
        }

        /// <summary>
        /// Groups the points inside the viewport box into viewPort.Cluster groups with KMeansWorker
        /// and returns one Point feature per group centre. Type 0 or 1 reads the portfolio's
        /// TB_Inciso rows, weighted by their summed insured value. Type 2 or 3 reads TB_Resultado
        /// rows of viewPort.EvaluacionId, weighted by PMAX_T or PMAX_R. All four bounds are
        /// inclusive.
        /// </summary>
        public async Task<List<FeatureQuery>> GetClusterKMEAN(int carteraId, ViewPortExtension viewPort, System.Threading.CancellationToken cancellationToken)
        {

            List<InmuebleViewModel> cluster = new List<InmuebleViewModel>();
            List<Cluster.Point> points = null;

            if (viewPort.Type == 0 || viewPort.Type == 1)
            {
                // Each Point is built longitude first, the same X-then-Y order the features below
                // use for their coordinates.
                points = await _applicationDbContext.TB_Inciso
                .Include(i => i.Poliza)
                    .ThenInclude(i => i.Cartera)
                .Where(i => i.Poliza.CarteraId == carteraId && (i.LATITUD >= viewPort.MinLat && i.LONGITUD >= viewPort.MinLon) && (i.LATITUD <= viewPort.MaxLat && i.LONGITUD <= viewPort.MaxLon))
                .Select(i => new Cluster.Point(i.LONGITUD.Value, i.LATITUD.Value)
                {
                    VA = i.INM_VALOR_ASEGURABLE + i.CONT_VALOR_ASEGURABLE + i.CONSEC_VALOR_ASEGURABLE + i.CONVENIO_VALOR_ASEGURABLE,
                }).ToListAsync();
            }

            else if (viewPort.Type == 2)
            {
                // Type 2 weights each result point by PMAX_T. Type 3 below uses PMAX_R over the
                // same filter.
                points = await _applicationDbContext.TB_Resultado
                .Where(i => i.EvaluacionId == viewPort.EvaluacionId && (i.LATITUD >= viewPort.MinLat && i.LONGITUD >= viewPort.MinLon) && (i.LATITUD <= viewPort.MaxLat && i.LONGITUD <= viewPort.MaxLon))
                .Select(i => new Cluster.Point(i.LONGITUD.Value, i.LATITUD.Value)
                {
                    VA = i.PMAX_T,
                }).ToListAsync();
            }
            else if (viewPort.Type == 3)
            {
                points = await _applicationDbContext.TB_Resultado
                .Where(i => i.EvaluacionId == viewPort.EvaluacionId && (i.LATITUD >= viewPort.MinLat && i.LONGITUD >= viewPort.MinLon) && (i.LATITUD <= viewPort.MaxLat && i.LONGITUD <= viewPort.MaxLon))
                .Select(i => new Cluster.Point(i.LONGITUD.Value, i.LATITUD.Value)
                {
                    VA = i.PMAX_R,
                }).ToListAsync();
            }

            // centerAssignments is read after Cluster has run. It maps each centre point to the
            // list of points assigned to it.
            var kmeans = new KMeansWorker();
            var clusters = kmeans.Cluster(points, viewPort.Cluster);
            List<FeatureQuery> cls_ = new List<FeatureQuery>();
            foreach (KeyValuePair<Point, List<Point>> entry in kmeans.centerAssignments)
            {
                // A centre with a NaN coordinate yields no feature, so the result can hold fewer
                // features than viewPort.Cluster.
                if (double.IsNaN(entry.Key.X) || double.IsNaN(entry.Key.Y))
                {
                    continue;
                }

                // Each feature carries its group's point count and the sum of the points' VA
                // weights. Example: three points weighted 10, 20 and 5 give a count of 3 and a
                // total of 35, placed at the centre's X and Y.
                cls_.Add(new FeatureQuery()
                {
                    type = "Feature",
                    geometry = new GeometryQuery()
                    {
                        type = "Point",
                        coordinates = new List<double>()
                            {
                                entry.Key.X,
                                entry.Key.Y,
                            }
                    },
                    properties = new AnalisisRegistroViewModel()
                    {
                        A = entry.Value.Count,
                        B = "",
                        C = entry.Key.Y,
                        D = entry.Key.X,
                        E = entry.Value.Sum(i => i.VA),
                    }
                });
            }

            return cls_;
        }

        /// <summary>
        /// Returns individual points, not clusters, as features sorted by value with the largest
        /// first. Type 0 or 1 reads the portfolio's TB_Inciso rows. Type 2 reads TB_Resultado with
        /// PMAX_T as the value, and any other Type reads TB_Resultado with PMAX_R. In every case a
        /// MinLat or MaxLat of exactly 0 returns all points, and any other bounds restrict the
        /// result to the inclusive box.
        /// </summary>
        public async Task<List<FeatureQuery>> GetAllInciso(int carteraId, ViewPortExtension viewPort, System.Threading.CancellationToken cancellationToken)
        {
            if (viewPort is not null && (viewPort.Type == 1 || viewPort.Type == 0))
            {
                // Zero marks an unset viewport, so a MinLat of 0 returns the whole portfolio. This
                // query also drops rows lacking either coordinate. The box query below filters
                // them out through its comparisons instead, because a SQL comparison with null is
                // never true.
                if (viewPort.MinLat == 0d || viewPort.MaxLat == 0d)
                {
                    // The sort on the projected total runs in the database, so the client receives
                    // the largest insured values first.
                    return await _applicationDbContext.TB_Inciso
                        .Include(i => i.Poliza)
                            .ThenInclude(i => i.Cartera)
                        .Where(i => i.Poliza.CarteraId == carteraId && i.LONGITUD.HasValue && i.LATITUD.HasValue)
                        .Select(i => new FeatureQuery()
                        {
                            type = "Feature",
                            geometry = new GeometryQuery()
                            {
                                type = "Point",
                                coordinates = new List<double>()
                                    {
                                        i.LONGITUD.Value, // longitude x
                                        i.LATITUD.Value,    // latitude  y
                                    }
                            },
                            properties = new AnalisisRegistroViewModel()
                            {
                                A = i.NUM_REGISTRO,
                                B = i.Poliza.NumPoliza,
                                C = i.LATITUD.Value,
                                D = i.LONGITUD.Value,
                                E = i.INM_VALOR_ASEGURABLE + i.CONT_VALOR_ASEGURABLE + i.CONSEC_VALOR_ASEGURABLE + i.CONVENIO_VALOR_ASEGURABLE,
                                R = i.RAMO
                            }
                        }).OrderByDescending(i => i.properties.E).AsNoTracking().ToListAsync(cancellationToken);
                }
                else
                {
                    // Both ranges include their ends: a point lying exactly on MaxLat or MinLon is
                    // kept.
                    return await _applicationDbContext.TB_Inciso
                        .Include(i => i.Poliza)
                            .ThenInclude(i => i.Cartera)
                        .Where(i => i.Poliza.CarteraId == carteraId &&
                            (i.LATITUD >= viewPort.MinLat && i.LATITUD <= viewPort.MaxLat) &&
                            (i.LONGITUD >= viewPort.MinLon && i.LONGITUD <= viewPort.MaxLon)
                            )
                        .Select(i => new FeatureQuery()
                        {
                            type = "Feature",
                            geometry = new GeometryQuery()
                            {
                                type = "Point",
                                coordinates = new List<double>()
                                    {
                                        i.LONGITUD.Value, // longitude x
                                        i.LATITUD.Value,    // latitude  y
                                    }
                            },
                            properties = new AnalisisRegistroViewModel()
                            {
                                A = i.NUM_REGISTRO,
                                B = i.Poliza.NumPoliza,
                                C = i.LATITUD.Value,
                                D = i.LONGITUD.Value,
                                E = i.INM_VALOR_ASEGURABLE + i.CONT_VALOR_ASEGURABLE + i.CONSEC_VALOR_ASEGURABLE + i.CONVENIO_VALOR_ASEGURABLE,
                                R = i.RAMO
                            }
                        }).OrderByDescending(i => i.properties.E).AsNoTracking().ToListAsync(cancellationToken);
                }

            }
            else
            {
                // Type 2 and every other Type differ only in the result column used as the value:
                // PMAX_T here, PMAX_R in the else branch.
                if (viewPort.Type == 2)
                {
                    if (viewPort.MinLat == 0d || viewPort.MaxLat == 0d)
                    {
                        // TB_Resultado rows carry their own NUM_POLIZA and Ramo, so no join to
                        // TB_Poliza is needed for the properties.
                        return await _applicationDbContext.TB_Resultado
                        .Where(i => i.EvaluacionId == viewPort.EvaluacionId)
                        .Select(i => new FeatureQuery()
                        {
                            type = "Feature",
                            geometry = new GeometryQuery()
                            {
                                type = "Point",
                                coordinates = new List<double>()
                                    {
                                        i.LONGITUD.Value, // longitude x
                                        i.LATITUD.Value,    // latitude  y
                                    }
                            },
                            properties = new AnalisisRegistroViewModel()
                            {
                                A = i.NUMREG,
                                B = i.NUM_POLIZA,
                                C = i.LATITUD.Value,
                                D = i.LONGITUD.Value,
                                E = i.PMAX_T,
                                R = i.Ramo
                            }
                        }).OrderByDescending(i => i.properties.E).AsNoTracking().ToListAsync(cancellationToken);
                    }
                    else
                    {
                        // Same inclusive box as the TB_Inciso query, applied to the rows of one
                        // evaluation.
                        return await _applicationDbContext.TB_Resultado
                        .Where(i => i.EvaluacionId == viewPort.EvaluacionId &&
                            (i.LATITUD >= viewPort.MinLat && i.LATITUD <= viewPort.MaxLat) &&
                            (i.LONGITUD >= viewPort.MinLon && i.LONGITUD <= viewPort.MaxLon))
                        .Select(i => new FeatureQuery()
                        {
                            type = "Feature",
                            geometry = new GeometryQuery()
                            {
                                type = "Point",
                                coordinates = new List<double>()
                                    {
                                        i.LONGITUD.Value, // longitude x
                                        i.LATITUD.Value,    // latitude  y
                                    }
                            },
                            properties = new AnalisisRegistroViewModel()
                            {
                                A = i.NUMREG,
                                B = i.NUM_POLIZA,
                                C = i.LATITUD.Value,
                                D = i.LONGITUD.Value,
                                E = i.PMAX_T,
                                R = i.Ramo
                            }
                        }).OrderByDescending(i => i.properties.E).AsNoTracking().ToListAsync(cancellationToken);
                    }
                }
                else
                {
                    if (viewPort.MinLat == 0d || viewPort.MaxLat == 0d)
                    {
                        // Whole-evaluation query valued by PMAX_R, used when the viewport bounds
                        // are unset.
                        return await _applicationDbContext.TB_Resultado
                        .Where(i => i.EvaluacionId == viewPort.EvaluacionId)
                        .Select(i => new FeatureQuery()
                        {
                            type = "Feature",
                            geometry = new GeometryQuery()
                            {
                                type = "Point",
                                coordinates = new List<double>()
                                    {
                                        i.LONGITUD.Value, // longitude x
                                        i.LATITUD.Value,    // latitude  y
                                    }
                            },
                            properties = new AnalisisRegistroViewModel()
                            {
                                A = i.NUMREG,
                                B = i.NUM_POLIZA,
                                C = i.LATITUD.Value,
                                D = i.LONGITUD.Value,
                                E = i.PMAX_R,
                                R = i.Ramo
                            }
                        }).OrderByDescending(i => i.properties.E).AsNoTracking().ToListAsync(cancellationToken);
                    }
                    else
                    {
                        // Box-limited query valued by PMAX_R.
                        return await _applicationDbContext.TB_Resultado
                        .Where(i => i.EvaluacionId == viewPort.EvaluacionId &&
                            (i.LATITUD >= viewPort.MinLat && i.LATITUD <= viewPort.MaxLat) &&
                            (i.LONGITUD >= viewPort.MinLon && i.LONGITUD <= viewPort.MaxLon))
                        .Select(i => new FeatureQuery()
                        {
                            type = "Feature",
                            geometry = new GeometryQuery()
                            {
                                type = "Point",
                                coordinates = new List<double>()
                                    {
                                        i.LONGITUD.Value, // longitude x
                                        i.LATITUD.Value,    // latitude  y
                                    }
                            },
                            properties = new AnalisisRegistroViewModel()
                            {
                                A = i.NUMREG,
                                B = i.NUM_POLIZA,
                                C = i.LATITUD.Value,
                                D = i.LONGITUD.Value,
                                E = i.PMAX_R,
                                R = i.Ramo
                            }
                        }).OrderByDescending(i => i.properties.E).AsNoTracking().ToListAsync(cancellationToken);
                    }
                }
            }
        }

        /// <summary>
        /// Like GetIncisoUI, but the import format comes from the policy's stored validation
        /// summary (Tipo_Resultados), not from the portfolio type. Only ACTUALIZADA and REGULATORIA are
        /// supported.
        /// </summary>
        public async Task<DataBaseResponse> GetIncisoUICotizacion(NorroRo.Database.Models.Entity.TB_Poliza poliza, int incisoId)
        {
            // The policy check stops a row of another policy from being shown under this one. An
            // Id that exists but belongs elsewhere gives ERROR, the same as a missing Id.
            var inciso = await GetInciso(incisoId);
            if (inciso is null || inciso.PolizaId != poliza.PolizaId)
                return new DataBaseResponse(DataBaseState.ERROR);

            // Without a stored summary there is no import format to choose, so the call fails
            // before anything is deserialized.
            if (string.IsNullOrEmpty(poliza.ValidationResumen))
                return new DataBaseResponse(DataBaseState.ERROR);

            // Only Tipo_Resultados is taken from the deserialized summary. It replaces the
            // portfolio type that GetIncisoUI uses.
            var tipo = TariffConfig.Deserialize(poliza.ValidationResumen).Tipo_Resultados;
            if (tipo == TIPO_CARTERA.ACTUALIZADA)
            {
                // IncisoId is written through the ITB_Inciso_Importacion interface, so the object
                // edited in the UI names the row it came from. GetSISMOA and GetHIDROA use that
                // value to load the row when it is saved back.
                var incisoA = await GetIncisoActualizado(poliza, inciso);
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)incisoA).IncisoId = incisoId;
                return new DataBaseResponse() { dataBaseState = DataBaseState.OK, RawData = incisoA };
            }
            else if (tipo == TIPO_CARTERA.REGULATORIA)
            {
                // Only the row is passed here; GetIncisoRegulatorio reads the policy through
                // inciso.Poliza.
                var incisoR = GetIncisoRegulatorio(inciso);
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)incisoR).IncisoId = incisoId;
                return new DataBaseResponse() { dataBaseState = DataBaseState.OK, RawData = incisoR };
            }
            else
            {
                return new DataBaseResponse(DataBaseState.ERROR);
            }
        }

        /// <summary>
        /// Converts a stored location into the import object of its portfolio type, for editing.
        /// Unknown portfolio types return ERROR.
        /// </summary>
        public async Task<DataBaseResponse> GetIncisoUI(NorroRo.Database.Models.Entity.TB_Poliza poliza, int incisoId)
        {
            var inciso = await GetInciso(incisoId);
            if (inciso is null || inciso.PolizaId != poliza.PolizaId)
                return new DataBaseResponse(DataBaseState.ERROR);

            // The portfolio type of poliza.Cartera picks the converter, not the row's RAMO. The
            // policy passed in therefore needs its Cartera loaded.
            if (poliza.Cartera.TipoCartera == TIPO_CARTERA.ACTUALIZADA)
            {
                var incisoA = await GetIncisoActualizado(poliza, inciso);
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)incisoA).IncisoId = incisoId;
                return new DataBaseResponse() { dataBaseState = DataBaseState.OK, RawData = incisoA };
            }
            else if (poliza.Cartera.TipoCartera == TIPO_CARTERA.REGULATORIA)
            {
                var incisoR = GetIncisoRegulatorio(inciso);
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)incisoR).IncisoId = incisoId;
                return new DataBaseResponse() { dataBaseState = DataBaseState.OK, RawData = incisoR };
            }
            else if (poliza.Cartera.TipoCartera == TIPO_CARTERA.CUMULOS)
            {
                // The cumulo and RNV converters take only the row. The cumulo converter reads the
                // policy through inciso.Poliza, and the RNV converter needs no policy.
                var incisoC = GetIncisoCumulo(inciso);
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)incisoC).IncisoId = incisoId;
                return new DataBaseResponse() { dataBaseState = DataBaseState.OK, RawData = incisoC };
            }
            else if (poliza.Cartera.TipoCartera == TIPO_CARTERA.RNV)
            {
                var incisoC = GetIncisoRNV(inciso);
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)incisoC).IncisoId = incisoId;
                return new DataBaseResponse() { dataBaseState = DataBaseState.OK, RawData = incisoC };
            }
            else
            {
                return new DataBaseResponse(DataBaseState.ERROR);
            }
        }
        /// <summary>
        /// Fills one PLUS import object from a location's rows. On an AMBOS policy the partner rows
        /// (KeyPair equal to this row's Id) come first and the given row last. For a SISMO row with
        /// a HIDRO partner, SetHIDROA therefore runs before SetSISMOA, and the SISMO row's values
        /// win for the shared fields.
        /// </summary>
        public async Task<tarificacion.Plus.TB_Inciso_Importacion> GetIncisoActualizado(NorroRo.Database.Models.Entity.TB_Poliza poliza, TB_Inciso inciso)
        {
            tarificacion.Plus.TB_Inciso_Importacion inciso_a = new tarificacion.Plus.TB_Inciso_Importacion();
            var incisos = new List<TB_Inciso>();
            // The AMBOS test reads the policy loaded with the row by GetInciso, not the poliza
            // argument.
            if (inciso.Poliza.Ramo == RAMO.AMBOS)
            {
                // Partners are found by KeyPair alone.
                incisos = await _applicationDbContext.TB_Inciso.Where(i => i.KeyPair == inciso.Id).ToListAsync();
                incisos.Add(inciso);
            }
            else
            {
                incisos.Add(inciso);
            }

            foreach (var item in incisos)
            {
                if (item.RAMO == RAMO.HIDRO)
                {
                    SetHIDROA(poliza, item, ref inciso_a);
                }
                else if (item.RAMO == RAMO.SISMO)
                {
                    SetSISMOA(poliza, item, ref inciso_a);
                }
                else
                {
                    // A row whose RAMO is neither HIDRO nor SISMO stops the conversion with null,
                    // even when earlier rows were already written into inciso_a.
                    return null;
                }
            }
            // Shared fields such as IDENTIFICADOR, RAMO and the insured values hold what the last
            // Set* call wrote.
            return inciso_a;
        }
        /// <summary>
        /// Converts one row into the regulatory import format, a SISMO row of an AMBOS policy with
        /// its HIDRO partner. Rows that are neither HIDRO nor SISMO return null.
        /// </summary>
        public tarificacion.Regulatorio.TB_Inciso_Importacion GetIncisoRegulatorio(NorroRo.Database.Models.Entity.TB_Inciso inciso)
        {
            tarificacion.Regulatorio.TB_Inciso_Importacion inciso_c = new tarificacion.Regulatorio.TB_Inciso_Importacion();
            // A lone HIDRO row fills only the fields SetHIDROR writes. The SISMO-only fields of
            // the import object keep their defaults.
            if (inciso.RAMO == RAMO.HIDRO)
            {
                SetHIDROR(inciso.Poliza, inciso, ref inciso_c);
            }
            else if (inciso.RAMO == RAMO.SISMO)
            {
                // On an AMBOS policy the HIDRO partner (KeyPair = this Id) fills the flood fields
                // first; the SISMO row's own fields then win.
                var hidro = inciso.Poliza.Ramo == RAMO.AMBOS ? _applicationDbContext.TB_Inciso.AsNoTracking().FirstOrDefault(i => i.KeyPair == inciso.Id && i.RAMO == RAMO.HIDRO) : null;
                if (hidro != null)
                    SetHIDROR(inciso.Poliza, hidro, ref inciso_c);
                SetSISMOR(inciso.Poliza, inciso, ref inciso_c);
            }
            else
            {
                return null;
            }
            return inciso_c;
        }

        /// <summary>
        /// Converts a row into the cumulo import format. HIDRO and SISMO rows both go through
        /// SetSISMOC, and the ramo goes out in the RAMO field that SetCommonC copies. Any other
        /// RAMO returns null.
        /// </summary>
        public tarificacion.Cumulos.TB_Cumulo_Importacion GetIncisoCumulo(NorroRo.Database.Models.Entity.TB_Inciso inciso)
        {
            tarificacion.Cumulos.TB_Cumulo_Importacion inciso_c = new tarificacion.Cumulos.TB_Cumulo_Importacion();
            if (inciso.RAMO == RAMO.HIDRO)
            {
                SetSISMOC(inciso.Poliza, inciso, ref inciso_c);
            }
            else if (inciso.RAMO == RAMO.SISMO)
            {
                SetSISMOC(inciso.Poliza, inciso, ref inciso_c);
            }
            else
            {
                return null;
            }
            return inciso_c;
        }

        /// <summary>
        /// Builds an RNV import object straight from the row, whatever its RAMO. SetRNV reads
        /// PORCENTAJE_RETENCION, NUM_PISOS and USO_INMUEBLE with .Value, so a row missing any of
        /// them throws.
        /// </summary>
        public tarificacion.NoValuables.TB_RiesgosNoValuable GetIncisoRNV(NorroRo.Database.Models.Entity.TB_Inciso inciso)
        {
            var inciso_c = new tarificacion.NoValuables.TB_RiesgosNoValuable();
            SetRNV(inciso, ref inciso_c);
            return inciso_c;
        }

        /// <summary>
        /// Saves one RNV location. ProcesaRNV builds or loads the entity, RNVValidador checks the
        /// policy and the row's figures, and only an error-free result is added or updated and
        /// saved. On errors nothing is written, and the messages come back in RawData with state
        /// ERROR.
        /// </summary>
        public async Task<DataBaseResponse> SetIncisoRNV(NorroRo.Database.Models.Entity.TB_Poliza poliza, NorroRo.Common.NoValuables.TB_RiesgosNoValuable inciso)
        {
            var rvalidador = new RNVValidador(_applicationDbContext);

            List<TB_Inciso> incisos = await ProcesaRNV(poliza, inciso);
            // ValidaPoliza runs before the row checks, so its messages come first in fields and
            // count toward the 100 limit.
            rvalidador.ValidaPoliza(poliza);

            foreach (var item in incisos)
            {
                // The limit is tested before each row. Example: with 98 messages, a row that adds
                // 5 brings the count to 103. The next pass then appends the INFO note, making 104,
                // and stops. The list can therefore exceed 100 by what the last checked row added,
                // plus one note.
                if (rvalidador.fields.Count > 100)
                {
                    rvalidador.fields.Add(
                        new FieldValidator("-", "Existen más errores de los que se pueden mostrar. Por favor, de revisar la estructura completa", RVALIDACION.INFO)
                    );
                    break;
                }
                rvalidador.ValidaFinancieros(poliza, item);
            }

            // Any message, including the INFO note, makes the call fail.
            if (rvalidador.fields.Count > 0)
            {
                return new DataBaseResponse()
                {
                    dataBaseState = DataBaseState.ERROR,
                    Mensaje = "Se encontraron diversos errores.",
                    RawData = rvalidador.fields
                };
            }

            // Rows added here get their Id from the database on save. Update marks every property
            // of a row as modified, so all its columns are written.
            foreach (var item in incisos)
            {
                if (item.Id == null)
                {
                    await _applicationDbContext.TB_Inciso.AddAsync(item);
                }
                else
                {
                    _applicationDbContext.TB_Inciso.Update(item);
                }
            }

            if (poliza.Ramo == RAMO.AMBOS)
            {
                if (await _applicationDbContext.SaveChangesAsync() == 0)
                {
                    new DataBaseResponse().dataBaseState = DataBaseState.ERROR;
                }

                var item = incisos.FirstOrDefault(i => i.RAMO == RAMO.SISMO);
                var itemH = incisos.FirstOrDefault(i => i.RAMO == RAMO.HIDRO);

                itemH.KeyPair = item.Id;
                _applicationDbContext.Entry(itemH).State = EntityState.Modified;
                return (await _applicationDbContext.SaveChangesAsync() <= 0) ? new DataBaseResponse() { dataBaseState = DataBaseState.ERROR } : new DataBaseResponse() { dataBaseState = DataBaseState.OK };
            }
            else
            {
                // SaveChangesAsync returns the number of rows written. Zero or less is reported as
                // ERROR.
                return (await _applicationDbContext.SaveChangesAsync() <= 0) ? new DataBaseResponse() { dataBaseState = DataBaseState.ERROR } : new DataBaseResponse() { dataBaseState = DataBaseState.OK };
            }
        }

        /// <summary>
        /// Same validate-then-save flow as SetIncisoRNV. Here ProcesaCumulo yields one row, or two
        /// on AMBOS policies, and CValidador checks structure as well as figures.
        /// </summary>
        public async Task<DataBaseResponse> SetIncisoCumulo(NorroRo.Database.Models.Entity.TB_Poliza poliza, NorroRo.Common.Cumulos.TB_Cumulo_Importacion inciso)
        {
            var cvalidador = new CValidador(_applicationDbContext);

            List<TB_Inciso> incisos = await ProcesaCumulo(poliza, inciso);

            cvalidador.ValidaPoliza(poliza);

            foreach (var item in incisos)
            {
                if (cvalidador.fields.Count > 100)
                {
                    cvalidador.fields.Add(
                        new FieldValidator("-", "Existen más errores de los que se pueden mostrar. Por favor, de revisar la estructura completa", RVALIDACION.INFO)
                    );
                    break;
                }
                cvalidador.ValidaFinancieros(poliza, item);
                // Figures are checked before structure for each row, and both add to the same
                // fields list.
                cvalidador.ValidaEstructura(item);
            }

            if (cvalidador.fields.Count > 0)
            {
                return new DataBaseResponse()
                {
                    dataBaseState = DataBaseState.ERROR,
                    Mensaje = "Se encontraron diversos errores.",
                    RawData = cvalidador.fields
                };
            }

            foreach (var item in incisos)
            {
                if (item.Id == null)
                {
                    await _applicationDbContext.TB_Inciso.AddAsync(item);
                }
                else
                {
                    _applicationDbContext.TB_Inciso.Update(item);
                }
            }

            // On AMBOS the first save gives the new SISMO row its database Id, the HIDRO row's
            // KeyPair is then set to that Id, and a second save stores it. Example: if the SISMO
            // row gets Id 812, the HIDRO row ends with KeyPair 812.
            if (poliza.Ramo == RAMO.AMBOS)
            {
                if (await _applicationDbContext.SaveChangesAsync() == 0)
                {
                    new DataBaseResponse().dataBaseState = DataBaseState.ERROR;
                }

                // Both lookups use the list ProcesaCumulo built, whose entities EF has just
                // updated with their generated Ids.
                var item = incisos.FirstOrDefault(i => i.RAMO == RAMO.SISMO);
                var itemH = incisos.FirstOrDefault(i => i.RAMO == RAMO.HIDRO);

                itemH.KeyPair = item.Id;
                // Marking the HIDRO entity as Modified makes the second save write its new
                // KeyPair.
                _applicationDbContext.Entry(itemH).State = EntityState.Modified;
                return (await _applicationDbContext.SaveChangesAsync() <= 0) ? new DataBaseResponse() { dataBaseState = DataBaseState.ERROR } : new DataBaseResponse() { dataBaseState = DataBaseState.OK };
            }
            else
            {
                return (await _applicationDbContext.SaveChangesAsync() <= 0) ? new DataBaseResponse() { dataBaseState = DataBaseState.ERROR } : new DataBaseResponse() { dataBaseState = DataBaseState.OK };
            }
        }

        /// <summary>
        /// Saves a PLUS location. ProcesaActualizado builds or loads one row per covered ramo,
        /// AValidador checks the policy and then the figures, location and structure of each row,
        /// and only an error-free set is saved.
        /// </summary>
        public async Task<DataBaseResponse> SetIncisoActualizado(NorroRo.Database.Models.Entity.TB_Poliza poliza, tarificacion.Plus.TB_Inciso_Importacion inciso)
        {
            var avalidador = new AValidador(_applicationDbContext);

            List<TB_Inciso> incisos = await ProcesaActualizado(poliza, inciso);

            avalidador.ValidaPoliza(poliza);
            foreach (var item in incisos)
            {
                if (avalidador.fields.Count > 100)
                {
                    avalidador.fields.Add(
                        new FieldValidator("-", "Existen más errores de los que se pueden mostrar. Por favor, de revisar la estructura completa", RVALIDACION.INFO)
                    );
                    break;
                }
                // The three checks run in this order for each row, and they all share one fields
                // list.
                avalidador.ValidaFinancieros(poliza, item);
                avalidador.ValidaLocalizacion(item);
                avalidador.ValidaEstructura(item);
            }

            if (avalidador.fields.Count > 0)
            {
                return new DataBaseResponse()
                {
                    dataBaseState = DataBaseState.ERROR,
                    Mensaje = "Se encontraron diversos errores.",
                    RawData = avalidador.fields
                };
            }

            foreach (var item in incisos)
            {
                // Id 0 is the default for an entity that has never been saved, so those rows are
                // inserted and the database assigns their Id. Rows loaded by GetSISMOA or
                // GetHIDROA keep their Id and are updated.
                if (item.Id == 0)
                {
                    await _applicationDbContext.TB_Inciso.AddAsync(item);
                }
                else
                {
                    _applicationDbContext.TB_Inciso.Update(item);
                }
            }

            // For a new AMBOS location the first save yields the SISMO Id, which then becomes the
            // HIDRO row's KeyPair in the second save. On an edit the SISMO row already has its Id,
            // so the second save writes the same KeyPair again.
            if (poliza.Ramo == RAMO.AMBOS)
            {
                if (await _applicationDbContext.SaveChangesAsync() == 0)
                {
                    new DataBaseResponse().dataBaseState = DataBaseState.ERROR;
                }

                // ProcesaActualizado adds a SISMO and a HIDRO row for AMBOS policies, so both
                // lookups find an entity.
                var item = incisos.FirstOrDefault(i => i.RAMO == RAMO.SISMO);
                var itemH = incisos.FirstOrDefault(i => i.RAMO == RAMO.HIDRO);

                itemH.KeyPair = item.Id;
                _applicationDbContext.Entry(itemH).State = EntityState.Modified;
                return (await _applicationDbContext.SaveChangesAsync() <= 0) ? new DataBaseResponse() { dataBaseState = DataBaseState.ERROR } : new DataBaseResponse() { dataBaseState = DataBaseState.OK };
            }
            else
            {
                return (await _applicationDbContext.SaveChangesAsync() <= 0) ? new DataBaseResponse() { dataBaseState = DataBaseState.ERROR } : new DataBaseResponse() { dataBaseState = DataBaseState.OK };
            }
        }

        /// <summary>
        /// The regulatory save differs from the other three. It stamps PolizaId on every built row,
        /// checks that each existing Id belongs to this policy before anything is tracked, and sets
        /// entity states directly instead of calling Add or Update.
        /// </summary>
        public async Task<DataBaseResponse> SetIncisoRegulatorio(NorroRo.Database.Models.Entity.TB_Poliza poliza, tarificacion.Regulatorio.TB_Inciso_Importacion inciso)
        {
            var rvalidador = new RValidador(_applicationDbContext);

            List<TB_Inciso> incisos = await ProcesaRegulatorio(poliza, inciso);
            rvalidador.ValidaPoliza(poliza);

            foreach (var item in incisos)
            {
                // GetSISMOR and GetHIDROR always create new entities without PolizaId, so the
                // policy link is set only here.
                item.PolizaId = poliza.PolizaId;
                if (rvalidador.fields.Count > 100)
                {
                    rvalidador.fields.Add(
                        new FieldValidator("-", "Existen más errores de los que se pueden mostrar. Por favor, de revisar la estructura completa", RVALIDACION.INFO)
                    );
                    break;
                }
                rvalidador.ValidaFinancieros(poliza, item);
                rvalidador.ValidaLocalizacion(item);
                rvalidador.ValidaEstructura(item);
            }

            // Any message blocks the save, and the list comes back to the caller in RawData.
            if (rvalidador.fields.Count > 0)
            {
                return new DataBaseResponse()
                {
                    dataBaseState = DataBaseState.ERROR,
                    Mensaje = "Se encontraron diversos errores.",
                    RawData = rvalidador.fields
                };
            }

            foreach (var item in incisos)
            {
                // The built rows are detached objects carrying an Id taken from the import. This
                // check ends the call with ERROR when an Id is not found under this policy.
                // AsNoTracking keeps the check from tracking a second instance with the same key,
                // which would clash when Entry attaches the built row below.
                if (item.Id != 0 && !await _applicationDbContext.TB_Inciso.AsNoTracking().AnyAsync(i => i.Id == item.Id && i.PolizaId == poliza.PolizaId))
                {
                    return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR };
                }
            }

            foreach (var item in incisos)
            {
                // Entry attaches the detached object. Id 0 inserts a new row. Any other Id updates
                // the existing row with every mapped column, including columns the builder left at
                // their defaults.
                _applicationDbContext.Entry(item).State = item.Id == 0 ? EntityState.Added : EntityState.Modified;
            }

            // A new AMBOS location: the first save gives the SISMO row its Id, which is stored as
            // the HIDRO row's KeyPair by the second.
            var itemH = incisos.FirstOrDefault(i => i.RAMO == RAMO.HIDRO);
            // The Ramo test comes first, so itemH, which is null on SISMO-only policies, is read
            // only on AMBOS policies, where ProcesaRegulatorio always adds a HIDRO row. On an edit
            // GetHIDROR has already set KeyPair, so one save is enough.
            if (poliza.Ramo == RAMO.AMBOS && itemH.KeyPair == 0)
            {
                if (await _applicationDbContext.SaveChangesAsync() <= 0)
                    return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR };
                // First is used here because an AMBOS list always holds a SISMO row. Its Id was
                // filled in by EF during the first save.
                itemH.KeyPair = incisos.First(i => i.RAMO == RAMO.SISMO).Id;
            }

            // Final save. A new AMBOS location gets here with KeyPair set on the tracked HIDRO
            // entity, an edit with all states set above.
            return (await _applicationDbContext.SaveChangesAsync() <= 0) ? new DataBaseResponse() { dataBaseState = DataBaseState.ERROR } : new DataBaseResponse() { dataBaseState = DataBaseState.OK };
        }

        /// <summary>
        /// Builds cumulo rows. SISMO and AMBOS policies get a SISMO row, HIDRO and AMBOS policies
        /// get a HIDRO row.
        /// </summary>
        private async Task<List<TB_Inciso>> ProcesaCumulo(NorroRo.Database.Models.Entity.TB_Poliza poliza, tarificacion.Cumulos.TB_Cumulo_Importacion inciso)
        {
            List<TB_Inciso> incisos = new List<TB_Inciso>();

            // The same import object serves both passes. RAMO is set on it before each GetSISMOC
            // call, which uses it to find the row and stamps it on the entity. The SISMO pass must
            // finish before RAMO is switched to HIDRO.
            if (poliza.Ramo == RAMO.SISMO || poliza.Ramo == RAMO.AMBOS)
            { //Agrega Inciso para Sismo, siempre y cuando la poliza contenga cobertura
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).RAMO = RAMO.SISMO;
                incisos.Add(await GetSISMOC(poliza, inciso));
            }
            if (poliza.Ramo == RAMO.HIDRO || poliza.Ramo == RAMO.AMBOS)
            { //Agrega Inciso para Hidro, siempre y cuando la poliza contenga cobertura
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).RAMO = RAMO.HIDRO;
                incisos.Add(await GetSISMOC(poliza, inciso));
            }

            return incisos;
        }

        /// <summary>
        /// RNV always yields a single row, whatever the policy's ramo. The import object's RAMO is
        /// set to SISMO before GetRNV runs.
        /// </summary>
        private async Task<List<TB_Inciso>> ProcesaRNV(NorroRo.Database.Models.Entity.TB_Poliza poliza, tarificacion.NoValuables.TB_RiesgosNoValuable inciso)
        {
            List<TB_Inciso> incisos = new List<TB_Inciso>();
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).RAMO = RAMO.SISMO;
            incisos.Add(await GetRNV(poliza, inciso));

            return incisos;
        }

        /// <summary>
        /// A SISMO policy gets one SISMO row, a HIDRO policy one HIDRO row, and an AMBOS policy
        /// both, SISMO first. GetSISMOA and GetHIDROA each create or load their own entity.
        /// </summary>
        private async Task<List<TB_Inciso>> ProcesaActualizado(NorroRo.Database.Models.Entity.TB_Poliza poliza, tarificacion.Plus.TB_Inciso_Importacion inciso)
        {
            List<TB_Inciso> incisos = new List<TB_Inciso>();

            if (poliza.Ramo == RAMO.SISMO || poliza.Ramo == RAMO.AMBOS)
            {//Agrega Inciso para Sismo, siempre y cuando la poliza contenga cobertura
                incisos.Add(await GetSISMOA(poliza, inciso));
            }
            if (poliza.Ramo == RAMO.HIDRO || poliza.Ramo == RAMO.AMBOS)
            { //Agrega Inciso para Hidro, siempre y cuando la poliza contenga cobertura
                incisos.Add(await GetHIDROA(poliza, inciso));
            }

            return incisos;
        }

        /// <summary>
        /// Same split by ramo as ProcesaActualizado, for the regulatory format. GetSISMOR and
        /// GetHIDROR always build new, detached entities, which SetIncisoRegulatorio attaches
        /// itself.
        /// </summary>
        public async Task<List<TB_Inciso>> ProcesaRegulatorio(NorroRo.Database.Models.Entity.TB_Poliza poliza, tarificacion.Regulatorio.TB_Inciso_Importacion inciso)
        {
            List<TB_Inciso> incisos = new List<TB_Inciso>();

            if (poliza.Ramo == RAMO.SISMO || poliza.Ramo == RAMO.AMBOS)
            {//Agrega Inciso para Sismo, siempre y cuando la poliza contenga cobertura
                incisos.Add(await GetSISMOR(poliza, inciso));
            }
            if (poliza.Ramo == RAMO.HIDRO || poliza.Ramo == RAMO.AMBOS)
            { //Agrega Inciso para Hidro, siempre y cuando la poliza contenga cobertura
                incisos.Add(await GetHIDROR(poliza, inciso));
            }

            return incisos;
        }

        /// <summary>
        /// Builds a detached SISMO entity from the regulatory import object. GetCommonR sets Id
        /// from IncisoId, so an edit carries the existing row's Id and a new location carries 0.
        /// GOLPETEO and IRRE_ELEVACION are copied only when nonzero; otherwise the new entity's
        /// defaults stay.
        /// </summary>
        private async Task<TB_Inciso> GetSISMOR(NorroRo.Database.Models.Entity.TB_Poliza poliza, tarificacion.Regulatorio.TB_Inciso_Importacion inciso)
        {
            var sismo = new TB_Inciso();
            GetCommonR(ref sismo, inciso, poliza.TipoPoliza);
            sismo.COMB_LIMITE_MAXIMO = (inciso.COMB_LIMITE_MAXIMO);

            sismo.INM_LIMITE_MAXIMO = (inciso.INM_LIMITE_MAXIMO);
            sismo.CONT_LIMITE_MAXIMO = (inciso.CONT_LIMITE_MAXIMO);
            sismo.CONSEC_LIMITE_MAXIMO = (inciso.CONSEC_LIMITE_MAXIMO);
            sismo.CONVENIO_LIMITE_MAXIMO = (inciso.CONVENIO_LIMITE_MAXIMO);
            sismo.CODIGO_LOCALIZACION = (inciso.CODIGO_LOCALIZACION);
            // Coordinates count as missing when either one is null or exactly 0. The postal-code
            // fallback then applies only when the configured REGION list contains 52 and
            // CODIGO_LOCALIZACION is 52. In every other case the values GetCommonR copied stay on
            // the entity.
            if (inciso.LATITUD == null || inciso.LONGITUD == null || inciso.LATITUD == 0 || inciso.LONGITUD == 0)
            {
                if (inciso.CODIGO_LOCALIZACION != null && ConfigManager.GetConfig().REGION.Contains(52) && inciso.CODIGO_LOCALIZACION == 52)
                {
                    // FirstOrDefaultAsync returns null when no TB_CodigoPostal row has that CP,
                    // and reading CP.LatitudFPL then throws.
                    var CP = await _applicationDbContext.TB_CodigoPostal.FirstOrDefaultAsync(i => i.CP == inciso.CODIGO_LOCALIZACION);
                    sismo.LATITUD = CP.LatitudFPL;
                    sismo.LONGITUD = CP.LongitudFPL;
                }
            }
            sismo.CLAVE_PAIS = ((inciso.CLAVE_PAIS));
            sismo.RAMO = RAMO.SISMO;
            // The regulatory format calls the construction class CLASE_SISMO. It is stored in the
            // shared TIPO_CONSTRUCCION column, and SetSISMOR reads it back from there.
            sismo.TIPO_CONSTRUCCION = ((inciso.CLASE_SISMO));
            sismo.USO_INMUEBLE = ((inciso.USO_INMUEBLE));
            sismo.ANIO_CONSTRUCCION = ((inciso.ANIO_CONSTRUCCION));
            sismo.COLUMNAS_CORTAS = ((inciso.COLUMNAS_CORTAS));
            sismo.SOBREPESO = ((inciso.SOBREPESO));
            if (inciso.GOLPETEO != 0)
                sismo.GOLPETEO = ((inciso.GOLPETEO));
            sismo.ESQUINA = ((inciso.ESQUINA));
            if (inciso.IRRE_ELEVACION != 0)
                sismo.IRRE_ELEVACION = ((inciso.IRRE_ELEVACION));
            sismo.HUNDIMIENTOS = ((inciso.HUNDIMIENTOS));
            sismo.DANIOS_PREVIOS = ((inciso.DANIOS_PREVIOS));
            sismo.FUE_REPARADO = ((inciso.FUE_REPARADO));
            sismo.FUE_REFORZADO = ((inciso.FUE_REFORZADO));
            sismo.ANIO_REFUERZO = ((inciso.ANIO_REFUERZO));
            sismo.RESERVA = (((inciso.RESERVA)));
            return sismo;
        }

        /// <summary>
        /// Reverse of GetSISMOR: copies a stored SISMO row into the regulatory import object,
        /// moving TIPO_CONSTRUCCION back into CLASE_SISMO. GOLPETEO and IRRE_ELEVACION go out
        /// whatever their value.
        /// </summary>
        private void SetSISMOR(NorroRo.Database.Models.Entity.TB_Poliza poliza, NorroRo.Database.Models.Entity.TB_Inciso inciso, ref tarificacion.Regulatorio.TB_Inciso_Importacion sismo)
        {
            SetCommonR(inciso, ref sismo, poliza.TipoPoliza);
            sismo.COMB_LIMITE_MAXIMO = (inciso.COMB_LIMITE_MAXIMO);

            sismo.INM_LIMITE_MAXIMO = (inciso.INM_LIMITE_MAXIMO);
            sismo.CONT_LIMITE_MAXIMO = (inciso.CONT_LIMITE_MAXIMO);
            sismo.CONSEC_LIMITE_MAXIMO = (inciso.CONSEC_LIMITE_MAXIMO);
            sismo.CONVENIO_LIMITE_MAXIMO = (inciso.CONVENIO_LIMITE_MAXIMO);
            sismo.CODIGO_LOCALIZACION = (inciso.CODIGO_LOCALIZACION);
            sismo.CLAVE_PAIS = ((inciso.CLAVE_PAIS));
            sismo.CLASE_SISMO = ((inciso.TIPO_CONSTRUCCION));
            sismo.USO_INMUEBLE = ((inciso.USO_INMUEBLE));
            sismo.ANIO_CONSTRUCCION = ((inciso.ANIO_CONSTRUCCION));
            sismo.COLUMNAS_CORTAS = ((inciso.COLUMNAS_CORTAS));
            sismo.SOBREPESO = ((inciso.SOBREPESO));
            sismo.GOLPETEO = ((inciso.GOLPETEO));
            sismo.ESQUINA = ((inciso.ESQUINA));
            sismo.IRRE_ELEVACION = ((inciso.IRRE_ELEVACION));
            sismo.HUNDIMIENTOS = ((inciso.HUNDIMIENTOS));
            sismo.DANIOS_PREVIOS = ((inciso.DANIOS_PREVIOS));
            sismo.FUE_REPARADO = ((inciso.FUE_REPARADO));
            sismo.FUE_REFORZADO = ((inciso.FUE_REFORZADO));
            sismo.ANIO_REFUERZO = ((inciso.ANIO_REFUERZO));
            sismo.RESERVA = (((inciso.RESERVA)));
        }

        /// <summary>
        /// ACTION_INCISO 1 starts a new row for the policy. Any other value loads the row named by
        /// IncisoId, and FirstAsync throws when this policy has no row with that Id. A loaded row
        /// is tracked, so the assignments below change it in the context.
        /// </summary>
        private async Task<TB_Inciso> GetRNV(NorroRo.Database.Models.Entity.TB_Poliza poliza, NorroRo.Common.NoValuables.TB_RiesgosNoValuable inciso)
        {
            TB_Inciso inciso_ = null;
            if (((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).ACTION_INCISO == 1)
            {
                inciso_ = new TB_Inciso();
                inciso_.PolizaId = poliza.PolizaId;
            }
            else
            {
                inciso_ = await _applicationDbContext.TB_Inciso.FirstAsync(i => i.Id == ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).IncisoId && i.PolizaId == poliza.PolizaId);
            }

            // KeyPair goes back to the import object, not to the row: a stored row's own KeyPair
            // when nonzero, otherwise this.KeyPair.
            if (inciso_.KeyPair != 0)
            {
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).KeyPair = inciso_.KeyPair;
            }
            else
            {
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).KeyPair = this.KeyPair;
            }

            // RNV fields live in general columns. SUMA_ASEGURADA goes into INM_VALOR_ASEGURABLE,
            // PRIMA_EMITIDA into CONT_VALOR_ASEGURABLE, FACTOR_RETENCION into
            // PORCENTAJE_RETENCION, TIPO_RIESGO into NUM_PISOS and DESCRIPCION into USO_INMUEBLE.
            // TIPO_CONSTRUCCION gets a dash.
            inciso_.IDENTIFICADOR = ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).IDENTIFICADOR;
            inciso_.TIPO_CONSTRUCCION = "-";
            inciso_.INM_VALOR_ASEGURABLE = inciso.SUMA_ASEGURADA;
            inciso_.CONT_VALOR_ASEGURABLE = inciso.PRIMA_EMITIDA;
            inciso_.PORCENTAJE_RETENCION = inciso.FACTOR_RETENCION;
            inciso_.NUM_PISOS = inciso.TIPO_RIESGO;
            inciso_.USO_INMUEBLE = inciso.DESCRIPCION;
            return inciso_;
        }

        /// <summary>
        /// Inverse of GetRNV. The .Value reads throw on a row whose PORCENTAJE_RETENCION, NUM_PISOS
        /// or USO_INMUEBLE is null.
        /// </summary>
        private void SetRNV(NorroRo.Database.Models.Entity.TB_Inciso inciso, ref tarificacion.NoValuables.TB_RiesgosNoValuable inciso_)
        {
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso_).IDENTIFICADOR = inciso.IDENTIFICADOR;
            inciso_.SUMA_ASEGURADA = inciso.INM_VALOR_ASEGURABLE;
            inciso_.PRIMA_EMITIDA = inciso.CONT_VALOR_ASEGURABLE;
            inciso_.FACTOR_RETENCION = inciso.PORCENTAJE_RETENCION.Value;
            inciso_.TIPO_RIESGO = inciso.NUM_PISOS.Value;
            inciso_.DESCRIPCION = inciso.USO_INMUEBLE.Value;
        }

        /// <summary>
        /// Builds or loads one cumulo row for the ramo currently set on the import object.
        /// ProcesaCumulo calls it for both the SISMO and the HIDRO pass.
        /// </summary>
        private async Task<TB_Inciso> GetSISMOC(NorroRo.Database.Models.Entity.TB_Poliza poliza, tarificacion.Cumulos.TB_Cumulo_Importacion inciso)
        {
            TB_Inciso sismo;
            if (((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).ACTION_INCISO == 1)
            {
                // A new row gets only PolizaId here. Its Id stays 0 until the save assigns one.
                sismo = new TB_Inciso();
                sismo.PolizaId = poliza.PolizaId;
            }
            else
            {
                // For AMBOS, the SISMO pass loads the SISMO row by Id (IncisoId) and the HIDRO pass
                // its partner, the HIDRO row whose KeyPair is that Id. For other policies the row
                // is found by Id within the policy.
                if (poliza.Ramo == RAMO.AMBOS)
                {
                    sismo = await _applicationDbContext.TB_Inciso.Where(i => (((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).RAMO == RAMO.SISMO ? i.Id : i.KeyPair) == ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).IncisoId && i.RAMO == ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).RAMO && i.PolizaId == poliza.PolizaId).FirstOrDefaultAsync();
                }
                else
                {
                    // FirstAsync throws InvalidOperationException when IncisoId names no row of
                    // this policy.
                    sismo = await _applicationDbContext.TB_Inciso.FirstAsync(i => i.Id == ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).IncisoId && i.PolizaId == poliza.PolizaId);
                }
            }
            // RAMO comes from the import object, which ProcesaCumulo set just before this call.
            sismo.RAMO = ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).RAMO;
            // GetCommonC fills the shared columns, KeyPair included. On a new AMBOS location the
            // HIDRO row keeps this.KeyPair until SetIncisoCumulo's second save replaces it with
            // the SISMO Id.
            GetCommonC(ref sismo, inciso, poliza.TipoPoliza);
            // Only SEMIAGRUPADA policies carry a deductible and coinsurance in the cumulo format,
            // and both go into the combined (COMB_) columns.
            if (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)
            {
                sismo.COMB_DEDUCIBLE = (inciso.DEDUCIBLE);
                sismo.COMB_COASEGURO = (inciso.COASEGURO);
            }

            // Same postal-code fallback as GetSISMOR, filling LATITUD and LONGITUD from the FPL
            // columns. It overwrites the coordinates GetCommonC copied.
            if (inciso.LATITUD == null || inciso.LONGITUD == null || inciso.LATITUD == 0 || inciso.LONGITUD == 0)
            {
                if (inciso.CODIGO_LOCALIZACION != null && ConfigManager.GetConfig().REGION.Contains(52) && inciso.CODIGO_LOCALIZACION == 52)
                {
                    var CP = await _applicationDbContext.TB_CodigoPostal.FirstOrDefaultAsync(i => i.CP == inciso.CODIGO_LOCALIZACION);
                    sismo.LATITUD = CP.LatitudFPL;
                    sismo.LONGITUD = CP.LongitudFPL;
                }
            }

            return sismo;
        }

        /// <summary>
        /// Copies a stored row into the cumulo import object for both SISMO and HIDRO rows.
        /// SetCommonC writes most columns, and the two location codes are set from the same row
        /// columns here.
        /// </summary>
        private void SetSISMOC(NorroRo.Database.Models.Entity.TB_Poliza poliza, NorroRo.Database.Models.Entity.TB_Inciso inciso, ref tarificacion.Cumulos.TB_Cumulo_Importacion sismo)
        {
            SetCommonC(inciso, ref sismo, poliza.TipoPoliza);
            sismo.CODIGO_LOCALIZACION = (inciso.CODIGO_LOCALIZACION);
            sismo.CLAVE_PAIS = ((inciso.CLAVE_PAIS));
        }

        /// <summary>
        /// Builds or loads the SISMO entity for a PLUS import. On AMBOS the row is found by Id and
        /// RAMO SISMO, and FirstOrDefault gives null when absent. Otherwise it is found by Id
        /// within the policy, and FirstAsync throws when absent.
        /// </summary>
        private async Task<TB_Inciso> GetSISMOA(NorroRo.Database.Models.Entity.TB_Poliza poliza, tarificacion.Plus.TB_Inciso_Importacion inciso)
        {
            TB_Inciso sismo;
            if (((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).ACTION_INCISO == 1)
            {
                sismo = new TB_Inciso();
                sismo.PolizaId = poliza.PolizaId;
            }
            else
            {
                if (poliza.Ramo == RAMO.AMBOS)
                {
                    // Only a row whose Id is IncisoId and whose RAMO is SISMO matches, so an
                    // IncisoId naming the HIDRO partner finds nothing.
                    sismo = await _applicationDbContext.TB_Inciso.Where(i => i.Id == ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).IncisoId && i.RAMO == RAMO.SISMO && i.PolizaId == poliza.PolizaId).FirstOrDefaultAsync();
                }
                else
                {
                    sismo = await _applicationDbContext.TB_Inciso.FirstAsync(i => i.Id == ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).IncisoId && i.PolizaId == poliza.PolizaId);
                }

            }

            // GetCommonA must run before the postal-code fallback below, which overwrites the
            // LATITUD and LONGITUD it copied.
            GetCommonA(ref sismo, inciso, poliza.TipoPoliza);

            // AGRUPADA policies (their lowest layer is the deductible) leave the deductible and
            // coinsurance columns untouched.
            if (poliza.TipoPoliza != TIPO_POLIZA.AGRUPADA)
            {
                sismo.COMB_DEDUCIBLE = (inciso.COMB_DEDUCIBLE_SISMO);
                sismo.INM_DEDUCIBLE = (inciso.INM_DEDUCIBLE_SISMO);
                sismo.CONT_DEDUCIBLE = (inciso.CONT_DEDUCIBLE_SISMO);
                sismo.CONSEC_DEDUCIBLE = (inciso.CONSEC_DEDUCIBLE_SISMO);
                sismo.CONVENIO_DEDUCIBLE = (inciso.CONVENIO_DEDUCIBLE_SISMO);
                sismo.COMB_COASEGURO = (inciso.COMB_COASEGURO_SISMO);
                sismo.INM_COASEGURO = (inciso.INM_COASEGURO_SISMO);
                sismo.CONT_COASEGURO = (inciso.CONT_COASEGURO_SISMO);
                sismo.CONSEC_COASEGURO = (inciso.CONSEC_COASEGURO_SISMO);
                sismo.CONVENIO_COASEGURO = (inciso.CONVENIO_COASEGURO_SISMO);
            }

            if (inciso.LATITUD == null || inciso.LONGITUD == null || inciso.LATITUD == 0 || inciso.LONGITUD == 0)
            {
                if (inciso.CODIGO_LOCALIZACION != null && ConfigManager.GetConfig().REGION.Contains(52) && inciso.CODIGO_LOCALIZACION == 52)
                {
                    var CP = await _applicationDbContext.TB_CodigoPostal.FirstOrDefaultAsync(i => i.CP == inciso.CODIGO_LOCALIZACION);
                    sismo.LATITUD = CP.LatitudFPL;
                    sismo.LONGITUD = CP.LongitudFPL;
                }
            }

            // RAMO is set here because GetCommonA leaves it alone.
            sismo.RAMO = RAMO.SISMO;
            sismo.TIPO_CONSTRUCCION = (inciso.TIPO_CONSTRUCCION_SISMO);
            sismo.USO_INMUEBLE = (inciso.USO_INMUEBLE);
            sismo.ANIO_CONSTRUCCION = (inciso.ANIO_CONSTRUCCION);
            // Sentinel values leave the stored column untouched: 3 in COLUMNAS_CORTAS, SOBREPESO,
            // ESQUINA, HUNDIMIENTOS, DANIOS_PREVIOS, FUE_REPARADO or FUE_REFORZADO, and 0 in
            // GOLPETEO or IRRE_ELEVACION. Example: an edit sending SOBREPESO 3 keeps the row's
            // stored value, while sending 1 overwrites it. On a new row the column keeps its
            // default.
            if (inciso.COLUMNAS_CORTAS != 3)
                sismo.COLUMNAS_CORTAS = (inciso.COLUMNAS_CORTAS);
            if (inciso.SOBREPESO != 3)
                sismo.SOBREPESO = (inciso.SOBREPESO);
            if (inciso.GOLPETEO != 0)
                sismo.GOLPETEO = (inciso.GOLPETEO);
            if (inciso.ESQUINA != 3)
                sismo.ESQUINA = (inciso.ESQUINA);
            if (inciso.IRRE_ELEVACION != 0)
                sismo.IRRE_ELEVACION = (inciso.IRRE_ELEVACION);
            if (inciso.HUNDIMIENTOS != 3)
                sismo.HUNDIMIENTOS = (inciso.HUNDIMIENTOS);
            if (inciso.DANIOS_PREVIOS != 3)
                sismo.DANIOS_PREVIOS = (inciso.DANIOS_PREVIOS);
            if (inciso.FUE_REPARADO != 3)
                sismo.FUE_REPARADO = (inciso.FUE_REPARADO);
            if (inciso.FUE_REFORZADO != 3)
                sismo.FUE_REFORZADO = (inciso.FUE_REFORZADO);
            sismo.ANIO_REFUERZO = (inciso.ANIO_REFUERZO);
            return sismo;
        }

        /// <summary>
        /// Builds or loads a PLUS entity from the XML import format. It produces one row stamped
        /// with the policy's Ramo, AMBOS included, rather than one row per ramo. ACTION_INCISO 1
        /// starts a new row; otherwise an existing row is loaded.
        /// </summary>
        public async Task<TB_Inciso> GetA_XML(NorroRo.Database.Models.Entity.TB_Poliza poliza, tarificacion.Plus.TB_Inciso_Importacion_XML inciso)
        {
            TB_Inciso inciso_ = null;
            if (((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).ACTION_INCISO == 1)
            {
                inciso_ = new TB_Inciso();
                inciso_.PolizaId = poliza.PolizaId;
            }
            else
            {
                if (poliza.Ramo == RAMO.AMBOS)
                {
                    // On AMBOS the import's KeyPair, not IncisoId, selects the row, restricted to
                    // RAMO SISMO within the policy. FirstOrDefault gives null when nothing
                    // matches.
                    TB_Inciso pp = await _applicationDbContext.TB_Inciso.Where(i => i.KeyPair == ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).KeyPair && i.RAMO == RAMO.SISMO && i.PolizaId == poliza.PolizaId).FirstOrDefaultAsync();
                    inciso_ = pp;
                }
                else
                {
                    // Outside AMBOS the row is found by IncisoId, and FirstAsync throws when the
                    // policy has no such row.
                    TB_Inciso pp = await _applicationDbContext.TB_Inciso.FirstAsync(i => i.Id == ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).IncisoId && i.PolizaId == poliza.PolizaId);
                    inciso_ = pp;
                }

            }

            // GetCommonA_XML fills the shared columns first. The assignments below add the
            // deductible block and the XML-specific columns.
            GetCommonA_XML(ref inciso_, inciso, poliza.TipoPoliza);

            if (poliza.TipoPoliza != TIPO_POLIZA.AGRUPADA)
            {
                inciso_.COMB_DEDUCIBLE = (inciso.COMB_DEDUCIBLE);
                inciso_.INM_DEDUCIBLE = (inciso.INM_DEDUCIBLE);
                inciso_.CONT_DEDUCIBLE = (inciso.CONT_DEDUCIBLE);
                inciso_.CONSEC_DEDUCIBLE = (inciso.CONSEC_DEDUCIBLE);
                inciso_.CONVENIO_DEDUCIBLE = (inciso.CONVENIO_DEDUCIBLE);
                inciso_.COMB_COASEGURO = (inciso.COMB_COASEGURO);
                inciso_.INM_COASEGURO = (inciso.INM_COASEGURO);
                inciso_.CONT_COASEGURO = (inciso.CONT_COASEGURO);
                inciso_.CONSEC_COASEGURO = (inciso.CONSEC_COASEGURO);
                inciso_.CONVENIO_COASEGURO = (inciso.CONVENIO_COASEGURO);
            }

            // The row takes the policy's Ramo, so an AMBOS policy imported from XML gets a single
            // row marked AMBOS.
            inciso_.RAMO = poliza.Ramo;

            inciso_.PRIMERA_LINEA_MAR = inciso.PRIMERA_LINEA_MAR;
            inciso_.PRIMERA_LINEA_LAGO = inciso.PRIMERA_LINEA_LAGO;
            inciso_.TIPO_CONSTRUCCION = inciso.TIPO_CONSTRUCCION;

            // On HIDRO policies USO_INMUEBLE comes from TIPO_CONSTRUCCION through
            // TB_Cat_Tipo_Construccion_Hidro: the entry whose Value equals the text supplies its
            // ID as the code. An unknown text leaves item null, and reading item.ID then throws.
            if (poliza.Ramo == RAMO.HIDRO)
            {
                var cat = new tarificacion.Plus.Catalogos.TB_Cat_Tipo_Construccion_Hidro();
                ItemCatalogo item = ((CatalogoNorroRo)cat).catalogo.FirstOrDefault(i => i.Value == inciso_.TIPO_CONSTRUCCION);
                inciso_.USO_INMUEBLE = (short?)item.ID;
            }
            else
            {
                inciso_.USO_INMUEBLE = inciso.USO_INMUEBLE;
            }


            // The XML format copies all these columns as sent, without the 0 and 3 sentinel skips
            // that GetSISMOA and GetHIDROA apply.
            inciso_.PISO = inciso.PISO;
            inciso_.SOBREELEVACION_DESPLANTE = inciso.SOBREELEVACION_DESPLANTE;
            inciso_.TIPO_CUBIERTA = inciso.TIPO_CUBIERTA;
            inciso_.FORMA_CUBIERTA = inciso.FORMA_CUBIERTA;
            inciso_.OBJETOS_CERCA = inciso.OBJETOS_CERCA;
            inciso_.AZOTEA = inciso.AZOTEA;
            inciso_.TAMANIO_CRISTAL = inciso.TAMANIO_CRISTAL;
            inciso_.TIPO_VENTANAS = inciso.TIPO_VENTANAS;
            inciso_.TIPO_DOMOS = inciso.TIPO_DOMOS;
            inciso_.SOPORTE_VENTANA = inciso.SOPORTE_VENTANA;
            inciso_.PORCENTAJE_CRISTAL_FACHADAS = inciso.PORCENTAJE_CRISTAL_FACHADAS;
            inciso_.PORCENTAJE_DOMOS = inciso.PORCENTAJE_DOMOS;
            inciso_.FACHADA = inciso.FACHADA;
            inciso_.MUROS_CONTENCION = inciso.MUROS_CONTENCION;
            inciso_.ANIO_CONSTRUCCION = inciso.ANIO_CONSTRUCCION;
            inciso_.COLUMNAS_CORTAS = inciso.COLUMNAS_CORTAS;
            inciso_.SOBREPESO = inciso.SOBREPESO;
            inciso_.GOLPETEO = inciso.GOLPETEO;
            inciso_.ESQUINA = inciso.ESQUINA;
            inciso_.IRRE_ELEVACION = inciso.IRRE_ELEVACION;
            inciso_.HUNDIMIENTOS = inciso.HUNDIMIENTOS;
            inciso_.DANIOS_PREVIOS = inciso.DANIOS_PREVIOS;
            inciso_.FUE_REPARADO = inciso.FUE_REPARADO;
            inciso_.FUE_REFORZADO = inciso.FUE_REFORZADO;
            inciso_.ANIO_REFUERZO = inciso.ANIO_REFUERZO;
            return inciso_;
        }

        /// <summary>
        /// Writes a stored row into the XML PLUS format. Deductible and coinsurance are skipped for
        /// AGRUPADA policies, whose lowest layer is the deductible.
        /// </summary>
        public void SetA_XML(TB_Poliza poliza, TB_Inciso inciso, ref tarificacion.Plus.TB_Inciso_Importacion_XML inciso_)
        {
            // SetCommonA_XML copies the row's KeyPair into the import object. GetA_XML matches on
            // that value when it loads an AMBOS row.
            SetCommonA_XML(inciso, ref inciso_, poliza.TipoPoliza);

            if (poliza.TipoPoliza != TIPO_POLIZA.AGRUPADA)
            {
                inciso_.COMB_DEDUCIBLE = (inciso.COMB_DEDUCIBLE);
                inciso_.INM_DEDUCIBLE = (inciso.INM_DEDUCIBLE);
                inciso_.CONT_DEDUCIBLE = (inciso.CONT_DEDUCIBLE);
                inciso_.CONSEC_DEDUCIBLE = (inciso.CONSEC_DEDUCIBLE);
                inciso_.CONVENIO_DEDUCIBLE = (inciso.CONVENIO_DEDUCIBLE);
                inciso_.COMB_COASEGURO = (inciso.COMB_COASEGURO);
                inciso_.INM_COASEGURO = (inciso.INM_COASEGURO);
                inciso_.CONT_COASEGURO = (inciso.CONT_COASEGURO);
                inciso_.CONSEC_COASEGURO = (inciso.CONSEC_COASEGURO);
                inciso_.CONVENIO_COASEGURO = (inciso.CONVENIO_COASEGURO);
            }

            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso_).RAMO = ((inciso.RAMO));
            inciso_.PRIMERA_LINEA_MAR = ((inciso.PRIMERA_LINEA_MAR));
            inciso_.PRIMERA_LINEA_LAGO = ((inciso.PRIMERA_LINEA_LAGO));
            inciso_.USO_INMUEBLE = (((inciso.USO_INMUEBLE)));
            inciso_.TIPO_CONSTRUCCION = (inciso.TIPO_CONSTRUCCION);
            inciso_.PISO = ((inciso.PISO));
            inciso_.SOBREELEVACION_DESPLANTE = ((inciso.SOBREELEVACION_DESPLANTE));
            inciso_.TIPO_CUBIERTA = ((inciso.TIPO_CUBIERTA));
            inciso_.FORMA_CUBIERTA = ((inciso.FORMA_CUBIERTA));
            inciso_.OBJETOS_CERCA = ((inciso.OBJETOS_CERCA));
            inciso_.AZOTEA = ((inciso.AZOTEA));
            inciso_.TAMANIO_CRISTAL = ((inciso.TAMANIO_CRISTAL));
            inciso_.TIPO_VENTANAS = ((inciso.TIPO_VENTANAS));
            inciso_.TIPO_DOMOS = ((inciso.TIPO_DOMOS));
            inciso_.SOPORTE_VENTANA = ((inciso.SOPORTE_VENTANA));
            inciso_.PORCENTAJE_CRISTAL_FACHADAS = ((inciso.PORCENTAJE_CRISTAL_FACHADAS));
            inciso_.PORCENTAJE_DOMOS = ((inciso.PORCENTAJE_DOMOS));
            inciso_.FACHADA = ((inciso.FACHADA));
            inciso_.MUROS_CONTENCION = ((inciso.MUROS_CONTENCION));
            inciso_.ANIO_CONSTRUCCION = (((inciso.ANIO_CONSTRUCCION)));
            inciso_.COLUMNAS_CORTAS = ((inciso.COLUMNAS_CORTAS));
            inciso_.SOBREPESO = ((inciso.SOBREPESO));
            inciso_.GOLPETEO = (((inciso.GOLPETEO)));
            inciso_.ESQUINA = ((inciso.ESQUINA));
            inciso_.IRRE_ELEVACION = (((inciso.IRRE_ELEVACION)));
            inciso_.HUNDIMIENTOS = ((inciso.HUNDIMIENTOS));
            inciso_.DANIOS_PREVIOS = ((inciso.DANIOS_PREVIOS));
            inciso_.FUE_REPARADO = ((inciso.FUE_REPARADO));
            inciso_.FUE_REFORZADO = ((inciso.FUE_REFORZADO));
            inciso_.ANIO_REFUERZO = ((inciso.ANIO_REFUERZO));
        }

        /// <summary>
        /// Writes a stored SISMO row into the PLUS import object. The row's deductible and
        /// coinsurance columns go to the _SISMO fields and TIPO_CONSTRUCCION to
        /// TIPO_CONSTRUCCION_SISMO, the reverse of GetSISMOA. Sentinel values are not written back;
        /// each column goes out as stored.
        /// </summary>
        private void SetSISMOA(NorroRo.Database.Models.Entity.TB_Poliza poliza, NorroRo.Database.Models.Entity.TB_Inciso inciso, ref tarificacion.Plus.TB_Inciso_Importacion sismo)
        {
            SetCommonA(inciso, ref sismo, poliza.TipoPoliza);
            if (poliza.TipoPoliza != TIPO_POLIZA.AGRUPADA)
            {
                sismo.COMB_DEDUCIBLE_SISMO = (inciso.COMB_DEDUCIBLE);
                sismo.INM_DEDUCIBLE_SISMO = (inciso.INM_DEDUCIBLE);
                sismo.CONT_DEDUCIBLE_SISMO = (inciso.CONT_DEDUCIBLE);
                sismo.CONSEC_DEDUCIBLE_SISMO = (inciso.CONSEC_DEDUCIBLE);
                sismo.CONVENIO_DEDUCIBLE_SISMO = (inciso.CONVENIO_DEDUCIBLE);
                sismo.COMB_COASEGURO_SISMO = (inciso.COMB_COASEGURO);
                sismo.INM_COASEGURO_SISMO = (inciso.INM_COASEGURO);
                sismo.CONT_COASEGURO_SISMO = (inciso.CONT_COASEGURO);
                sismo.CONSEC_COASEGURO_SISMO = (inciso.CONSEC_COASEGURO);
                sismo.CONVENIO_COASEGURO_SISMO = (inciso.CONVENIO_COASEGURO);
            }

            sismo.TIPO_CONSTRUCCION_SISMO = (inciso.TIPO_CONSTRUCCION);
            sismo.USO_INMUEBLE = (inciso.USO_INMUEBLE);
            sismo.ANIO_CONSTRUCCION = (inciso.ANIO_CONSTRUCCION);
            sismo.COLUMNAS_CORTAS = ((inciso.COLUMNAS_CORTAS));
            sismo.SOBREPESO = ((inciso.SOBREPESO));
            sismo.GOLPETEO = ((inciso.GOLPETEO));
            sismo.ESQUINA = ((inciso.ESQUINA));
            sismo.IRRE_ELEVACION = ((inciso.IRRE_ELEVACION));
            sismo.HUNDIMIENTOS = ((inciso.HUNDIMIENTOS));
            sismo.DANIOS_PREVIOS = ((inciso.DANIOS_PREVIOS));
            sismo.FUE_REPARADO = ((inciso.FUE_REPARADO));
            sismo.FUE_REFORZADO = ((inciso.FUE_REFORZADO));
            sismo.ANIO_REFUERZO = ((inciso.ANIO_REFUERZO));
        }

        /// <summary>
        /// Builds a detached HIDRO entity from the regulatory import object. GetCommonR supplies
        /// the shared columns and an Id taken from IncisoId. INDEPENDIENTE and non-AGRUPADA
        /// policies add their own columns below, and the regulatory HIDRO names are mapped onto the
        /// shared columns.
        /// </summary>
        private async Task<TB_Inciso> GetHIDROR(NorroRo.Database.Models.Entity.TB_Poliza poliza, tarificacion.Regulatorio.TB_Inciso_Importacion inciso)
        {
            var hidro = new TB_Inciso();
            GetCommonR(ref hidro, inciso, poliza.TipoPoliza);
            // On an AMBOS policy IncisoId is the SISMO row's Id: the HIDRO row is its partner, the
            // row whose KeyPair holds that Id (Id 0, a new partner, when there is none yet).
            if (poliza.Ramo == RAMO.AMBOS && hidro.Id != 0)
            {
                // Example: on AMBOS, IncisoId 812 sets KeyPair to 812, and the Id becomes that of
                // the HIDRO row whose KeyPair is 812, or 0 when none exists.
                int sismoId = hidro.Id;
                hidro.KeyPair = sismoId;
                hidro.Id = await _applicationDbContext.TB_Inciso.Where(i => i.KeyPair == sismoId && i.RAMO == RAMO.HIDRO && i.PolizaId == poliza.PolizaId).Select(i => i.Id).FirstOrDefaultAsync();
            }
            // COMB_DEDUCIBLE and COMB_COASEGURO already came from GetCommonR. This block sets the
            // other eight columns again from the same import fields.
            if (poliza.TipoPoliza != TIPO_POLIZA.AGRUPADA)
            {
                hidro.INM_DEDUCIBLE = (inciso.INM_DEDUCIBLE);
                hidro.CONT_DEDUCIBLE = (inciso.CONT_DEDUCIBLE);
                hidro.CONSEC_DEDUCIBLE = (inciso.CONSEC_DEDUCIBLE);
                hidro.CONVENIO_DEDUCIBLE = (inciso.CONVENIO_DEDUCIBLE);
                hidro.INM_COASEGURO = (inciso.INM_COASEGURO);
                hidro.CONT_COASEGURO = (inciso.CONT_COASEGURO);
                hidro.CONSEC_COASEGURO = (inciso.CONSEC_COASEGURO);
                hidro.CONVENIO_COASEGURO = (inciso.CONVENIO_COASEGURO);
            }

            // INDEPENDIENTE policies keep two HIDRO fields in limit columns: MONTO_PRIMER_RIESGO
            // in COMB_LIMITE_MAXIMO and CONSEC_PERIODO_COBERTURA in INM_LIMITE_MAXIMO. SetHIDROR
            // maps both back, casting INM_LIMITE_MAXIMO to short?.
            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                hidro.COMB_LIMITE_MAXIMO = (inciso.MONTO_PRIMER_RIESGO);
                hidro.INM_LIMITE_MAXIMO = (inciso.CONSEC_PERIODO_COBERTURA);

                hidro.CONSEC_LIMITE_MAXIMO = (inciso.CONSEC_LIMITE_MAXIMO);
                hidro.CONVENIO_LIMITE_MAXIMO = (inciso.CONVENIO_LIMITE_MAXIMO);
            }

            hidro.RAMO = RAMO.HIDRO;
            // The regulatory HIDRO format uses CLAVE_ESTADO and CODIGO_POSTAL, stored in the
            // shared CLAVE_PAIS and CODIGO_LOCALIZACION columns.
            hidro.CLAVE_PAIS = (inciso.CLAVE_ESTADO);
            hidro.CODIGO_LOCALIZACION = (inciso.CODIGO_POSTAL);
            hidro.PRIMERA_LINEA_MAR = inciso.PRIMERA_LINEA_MAR;
            hidro.PRIMERA_LINEA_LAGO = (inciso.PRIMERA_LINEA_LAGO);
            // The gate tests CODIGO_LOCALIZACION as the SISMO builders do, but the lookup uses
            // CODIGO_POSTAL. PRIMERA_LINEA_MAR 1 takes the EPL coordinates, and any other value
            // the FPL ones.
            if (inciso.LATITUD == null || inciso.LONGITUD == null || inciso.LATITUD == 0 || inciso.LONGITUD == 0)
            {
                if (inciso.CODIGO_LOCALIZACION != null && ConfigManager.GetConfig().REGION.Contains(52) && inciso.CODIGO_LOCALIZACION == 52)
                {
                    var CP = await _applicationDbContext.TB_CodigoPostal.FirstOrDefaultAsync(i => i.CP == inciso.CODIGO_POSTAL);
                    if (hidro.PRIMERA_LINEA_MAR == 1)
                    {
                        hidro.LATITUD = CP.LatitudEPL;
                        hidro.LONGITUD = CP.LongitudEPL;
                    }
                    else
                    {
                        hidro.LATITUD = CP.LatitudFPL;
                        hidro.LONGITUD = CP.LongitudFPL;
                    }
                }
            }

            hidro.USO_INMUEBLE = (inciso.USO_INMUEBLE);
            hidro.RUGOSIDAD = (inciso.RUGOSIDAD);

            hidro.PISO = (inciso.PISO);
            hidro.SOBREELEVACION_DESPLANTE = (inciso.SOBREELEVACION_DESPLANTE);
            hidro.TIPO_CUBIERTA = (inciso.TIPO_CUBIERTA);
            hidro.FORMA_CUBIERTA = (inciso.FORMA_CUBIERTA);
            hidro.OBJETOS_CERCA = (inciso.OBJETOS_CERCA);
            hidro.AZOTEA = (inciso.AZOTEA);
            hidro.TAMANIO_CRISTAL = (inciso.TAMANIO_CRISTAL);
            hidro.TIPO_VENTANAS = (inciso.TIPO_VENTANAS);
            hidro.TIPO_DOMOS = (inciso.TIPO_DOMOS);
            hidro.SOPORTE_VENTANA = (inciso.SOPORTE_VENTANA);
            hidro.PORCENTAJE_CRISTAL_FACHADAS = (inciso.PORCENTAJE_CRISTAL_FACHADAS);
            hidro.PORCENTAJE_DOMOS = (inciso.PORCENTAJE_DOMOS);
            // OTROS_FACHADA in the regulatory format maps to the FACHADA column, and SetHIDROR
            // maps it back.
            hidro.FACHADA = (inciso.OTROS_FACHADA);
            hidro.MUROS_CONTENCION = (inciso.MUROS_CONTENCION);

            return hidro;
        }

        /// <summary>
        /// Inverse of GetHIDROR. The shared columns come from SetCommonR, and CLAVE_PAIS and
        /// CODIGO_LOCALIZACION go out as CLAVE_ESTADO and CODIGO_POSTAL.
        /// </summary>
        private void SetHIDROR(NorroRo.Database.Models.Entity.TB_Poliza poliza, NorroRo.Database.Models.Entity.TB_Inciso inciso, ref tarificacion.Regulatorio.TB_Inciso_Importacion hidro)
        {
            SetCommonR(inciso, ref hidro, poliza.TipoPoliza);
            if (poliza.TipoPoliza != TIPO_POLIZA.AGRUPADA)
            {
                hidro.INM_DEDUCIBLE = (inciso.INM_DEDUCIBLE);
                hidro.CONT_DEDUCIBLE = (inciso.CONT_DEDUCIBLE);
                hidro.CONSEC_DEDUCIBLE = (inciso.CONSEC_DEDUCIBLE);
                hidro.CONVENIO_DEDUCIBLE = (inciso.CONVENIO_DEDUCIBLE);
                hidro.INM_COASEGURO = (inciso.INM_COASEGURO);
                hidro.CONT_COASEGURO = (inciso.CONT_COASEGURO);
                hidro.CONSEC_COASEGURO = (inciso.CONSEC_COASEGURO);
                hidro.CONVENIO_COASEGURO = (inciso.CONVENIO_COASEGURO);
            }

            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                hidro.MONTO_PRIMER_RIESGO = (inciso.COMB_LIMITE_MAXIMO);
                hidro.CONSEC_PERIODO_COBERTURA = (short?)(inciso.INM_LIMITE_MAXIMO);
                hidro.CONSEC_LIMITE_MAXIMO = (inciso.CONSEC_LIMITE_MAXIMO);
                hidro.CONVENIO_LIMITE_MAXIMO = (inciso.CONVENIO_LIMITE_MAXIMO);
            }

            hidro.CLAVE_ESTADO = (inciso.CLAVE_PAIS);
            hidro.CODIGO_POSTAL = (inciso.CODIGO_LOCALIZACION);
            // A null PRIMERA_LINEA_MAR is exported as 0, because the import field is cast to a
            // non-nullable short.
            hidro.PRIMERA_LINEA_MAR = (short)(inciso.PRIMERA_LINEA_MAR == null ? 0 : inciso.PRIMERA_LINEA_MAR);
            hidro.PRIMERA_LINEA_LAGO = (inciso.PRIMERA_LINEA_LAGO);
            hidro.USO_INMUEBLE = (inciso.USO_INMUEBLE);
            hidro.RUGOSIDAD = (inciso.RUGOSIDAD);

            hidro.PISO = (inciso.PISO);
            hidro.SOBREELEVACION_DESPLANTE = (inciso.SOBREELEVACION_DESPLANTE);
            hidro.TIPO_CUBIERTA = (inciso.TIPO_CUBIERTA);
            hidro.FORMA_CUBIERTA = (inciso.FORMA_CUBIERTA);
            hidro.OBJETOS_CERCA = (inciso.OBJETOS_CERCA);
            hidro.AZOTEA = (inciso.AZOTEA);
            hidro.TAMANIO_CRISTAL = (inciso.TAMANIO_CRISTAL);
            hidro.TIPO_VENTANAS = (inciso.TIPO_VENTANAS);
            hidro.TIPO_DOMOS = (inciso.TIPO_DOMOS);
            hidro.SOPORTE_VENTANA = (inciso.SOPORTE_VENTANA);
            hidro.PORCENTAJE_CRISTAL_FACHADAS = (inciso.PORCENTAJE_CRISTAL_FACHADAS);
            hidro.PORCENTAJE_DOMOS = (inciso.PORCENTAJE_DOMOS);
            hidro.OTROS_FACHADA = (inciso.FACHADA);
            hidro.MUROS_CONTENCION = (inciso.MUROS_CONTENCION);
        }

        /// <summary>
        /// Builds or loads the HIDRO entity for a PLUS import. On AMBOS the row is the one whose
        /// KeyPair equals IncisoId, so IncisoId names the SISMO row. Outside AMBOS the row is found
        /// by its own Id.
        /// </summary>
        private async Task<TB_Inciso> GetHIDROA(NorroRo.Database.Models.Entity.TB_Poliza poliza, tarificacion.Plus.TB_Inciso_Importacion inciso)
        {
            TB_Inciso hidro = new TB_Inciso();
            if (((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).ACTION_INCISO == 1)
            {
                hidro = new TB_Inciso();
                hidro.PolizaId = poliza.PolizaId;
            }
            else
            {

                if (poliza.Ramo == RAMO.AMBOS)
                {
                    // FirstAsync throws InvalidOperationException when the SISMO row has no HIDRO
                    // partner in this policy.
                    hidro = await _applicationDbContext.TB_Inciso.Where(i => i.KeyPair == ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).IncisoId && i.RAMO == RAMO.HIDRO && i.PolizaId == poliza.PolizaId).FirstAsync();
                }
                else
                {
                    hidro = await _applicationDbContext.TB_Inciso.FirstAsync(i => i.Id == ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).IncisoId && i.PolizaId == poliza.PolizaId);
                }

            }

            // GetCommonA fills the shared columns and the KeyPair fallback before the
            // HIDRO-specific columns are set.
            GetCommonA(ref hidro, inciso, poliza.TipoPoliza);
            if (poliza.TipoPoliza != TIPO_POLIZA.AGRUPADA)
            {
                hidro.COMB_DEDUCIBLE = (inciso.COMB_DEDUCIBLE_HIDRO);
                hidro.INM_DEDUCIBLE = (inciso.INM_DEDUCIBLE_HIDRO);
                hidro.CONT_DEDUCIBLE = (inciso.CONT_DEDUCIBLE_HIDRO);
                hidro.CONSEC_DEDUCIBLE = (inciso.CONSEC_DEDUCIBLE_HIDRO);
                hidro.CONVENIO_DEDUCIBLE = (inciso.CONVENIO_DEDUCIBLE_HIDRO);
                hidro.COMB_COASEGURO = (inciso.COMB_COASEGURO_HIDRO);
                hidro.INM_COASEGURO = (inciso.INM_COASEGURO_HIDRO);
                hidro.CONT_COASEGURO = (inciso.CONT_COASEGURO_HIDRO);
                hidro.CONSEC_COASEGURO = (inciso.CONSEC_COASEGURO_HIDRO);
                hidro.CONVENIO_COASEGURO = (inciso.CONVENIO_COASEGURO_HIDRO);
            }
            // RAMO is set here because GetCommonA leaves it alone.
            hidro.RAMO = RAMO.HIDRO;

            hidro.PRIMERA_LINEA_MAR = inciso.PRIMERA_LINEA_MAR;
            hidro.PRIMERA_LINEA_LAGO = (inciso.PRIMERA_LINEA_LAGO);

            // On a HIDRO policy TIPO_CONSTRUCCION is the catalog Value of the entry whose ID
            // equals USO_INMUEBLE, the reverse of GetA_XML's lookup. USO_INMUEBLE.Value throws
            // when null, and an unknown code leaves item null, so item.Value throws.
            if (poliza.Ramo == RAMO.HIDRO)
            {
                var cat = new tarificacion.Plus.Catalogos.TB_Cat_Tipo_Construccion_Hidro();
                ItemCatalogo item = ((CatalogoNorroRo)cat).catalogo.FirstOrDefault(i => i.ID == inciso.USO_INMUEBLE.Value);
                hidro.TIPO_CONSTRUCCION = item.Value;
            }
            else
            {
                hidro.TIPO_CONSTRUCCION = inciso.TIPO_CONSTRUCCION_HIDRO;
            }

            hidro.USO_INMUEBLE = (inciso.USO_INMUEBLE);

            // Sentinel values keep the stored column: 0 in PISO, TIPO_CUBIERTA, FORMA_CUBIERTA,
            // TAMANIO_CRISTAL, TIPO_VENTANAS, TIPO_DOMOS, SOPORTE_VENTANA, both PORCENTAJE
            // columns, FACHADA or MUROS_CONTENCION, and 3 in OBJETOS_CERCA or AZOTEA.
            // SOBREELEVACION_DESPLANTE is copied whatever its value.
            if (inciso.PISO != 0)
                hidro.PISO = (inciso.PISO);
            hidro.SOBREELEVACION_DESPLANTE = (inciso.SOBREELEVACION_DESPLANTE);
            if (inciso.TIPO_CUBIERTA != 0)
                hidro.TIPO_CUBIERTA = (inciso.TIPO_CUBIERTA);
            if (inciso.FORMA_CUBIERTA != 0)
                hidro.FORMA_CUBIERTA = (inciso.FORMA_CUBIERTA);
            if (inciso.OBJETOS_CERCA != 3)
                hidro.OBJETOS_CERCA = (inciso.OBJETOS_CERCA);
            if (inciso.AZOTEA != 3)
                hidro.AZOTEA = (inciso.AZOTEA);
            if (inciso.TAMANIO_CRISTAL != 0)
                hidro.TAMANIO_CRISTAL = (inciso.TAMANIO_CRISTAL);
            if (inciso.TIPO_VENTANAS != 0)
                hidro.TIPO_VENTANAS = (inciso.TIPO_VENTANAS);
            if (inciso.TIPO_DOMOS != 0)
                hidro.TIPO_DOMOS = (inciso.TIPO_DOMOS);
            if (inciso.SOPORTE_VENTANA != 0)
                hidro.SOPORTE_VENTANA = (inciso.SOPORTE_VENTANA);
            if (inciso.PORCENTAJE_CRISTAL_FACHADAS != 0)
                hidro.PORCENTAJE_CRISTAL_FACHADAS = (inciso.PORCENTAJE_CRISTAL_FACHADAS);
            if (inciso.PORCENTAJE_DOMOS != 0)
                hidro.PORCENTAJE_DOMOS = (inciso.PORCENTAJE_DOMOS);
            if (inciso.FACHADA != 0)
                hidro.FACHADA = (inciso.FACHADA);
            if (inciso.MUROS_CONTENCION != 0)
                hidro.MUROS_CONTENCION = (inciso.MUROS_CONTENCION);

            return hidro;
        }

        /// <summary>
        /// Writes a stored HIDRO row into the _HIDRO fields of the PLUS import object, and
        /// TIPO_CONSTRUCCION into TIPO_CONSTRUCCION_HIDRO. In GetIncisoActualizado it runs before
        /// SetSISMOA, whose later SetCommonA call replaces the shared fields, USO_INMUEBLE
        /// included.
        /// </summary>
        private void SetHIDROA(NorroRo.Database.Models.Entity.TB_Poliza poliza, NorroRo.Database.Models.Entity.TB_Inciso inciso, ref tarificacion.Plus.TB_Inciso_Importacion hidro)
        {
            SetCommonA(inciso, ref hidro, poliza.TipoPoliza);
            if (poliza.TipoPoliza != TIPO_POLIZA.AGRUPADA)
            {
                hidro.COMB_DEDUCIBLE_HIDRO = (inciso.COMB_DEDUCIBLE);
                hidro.INM_DEDUCIBLE_HIDRO = (inciso.INM_DEDUCIBLE);
                hidro.CONT_DEDUCIBLE_HIDRO = (inciso.CONT_DEDUCIBLE);
                hidro.CONSEC_DEDUCIBLE_HIDRO = (inciso.CONSEC_DEDUCIBLE);
                hidro.CONVENIO_DEDUCIBLE_HIDRO = (inciso.CONVENIO_DEDUCIBLE);
                hidro.COMB_COASEGURO_HIDRO = (inciso.COMB_COASEGURO);
                hidro.INM_COASEGURO_HIDRO = (inciso.INM_COASEGURO);
                hidro.CONT_COASEGURO_HIDRO = (inciso.CONT_COASEGURO);
                hidro.CONSEC_COASEGURO_HIDRO = (inciso.CONSEC_COASEGURO);
                hidro.CONVENIO_COASEGURO_HIDRO = (inciso.CONVENIO_COASEGURO);
            }

            hidro.PRIMERA_LINEA_MAR = inciso.PRIMERA_LINEA_MAR;
            hidro.PRIMERA_LINEA_LAGO = (inciso.PRIMERA_LINEA_LAGO);
            hidro.TIPO_CONSTRUCCION_HIDRO = (inciso.TIPO_CONSTRUCCION);
            hidro.USO_INMUEBLE = (inciso.USO_INMUEBLE);

            hidro.PISO = (inciso.PISO);
            hidro.SOBREELEVACION_DESPLANTE = (inciso.SOBREELEVACION_DESPLANTE);
            hidro.TIPO_CUBIERTA = (inciso.TIPO_CUBIERTA);
            hidro.FORMA_CUBIERTA = (inciso.FORMA_CUBIERTA);
            hidro.OBJETOS_CERCA = (inciso.OBJETOS_CERCA);
            hidro.AZOTEA = (inciso.AZOTEA);
            hidro.TAMANIO_CRISTAL = (inciso.TAMANIO_CRISTAL);
            hidro.TIPO_VENTANAS = (inciso.TIPO_VENTANAS);
            hidro.TIPO_DOMOS = (inciso.TIPO_DOMOS);
            hidro.SOPORTE_VENTANA = (inciso.SOPORTE_VENTANA);
            hidro.PORCENTAJE_CRISTAL_FACHADAS = (inciso.PORCENTAJE_CRISTAL_FACHADAS);
            hidro.PORCENTAJE_DOMOS = (inciso.PORCENTAJE_DOMOS);
            hidro.FACHADA = (inciso.FACHADA);
            hidro.MUROS_CONTENCION = (inciso.MUROS_CONTENCION);
        }

        /// <summary>
        /// Fills the columns shared by SISMO and HIDRO regulatory rows onto a new entity. KeyPair
        /// is not set here and keeps the new entity's 0. Deductible and coinsurance are skipped for
        /// AGRUPADA. TIPO_PRIMER_RIESGO and PORCENTAJE_RETENCION apply only to INDEPENDIENTE.
        /// </summary>
        private void GetCommonR(ref NorroRoEntity.TB_Inciso inciso, tarificacion.Regulatorio.TB_Inciso_Importacion inciso_, TIPO_POLIZA tipoPoliza)
        {
            // A null IncisoId means a new location and gives Id 0. That Id later decides between
            // insert and update in SetIncisoRegulatorio.
            inciso.Id = ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso_).IncisoId.HasValue ? ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso_).IncisoId.Value : 0;
            inciso.IDENTIFICADOR = (((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso_).IDENTIFICADOR);
            inciso.INM_VALOR_ASEGURABLE = (inciso_.INM_VALOR_ASEGURABLE);
            inciso.CONT_VALOR_ASEGURABLE = (inciso_.CONT_VALOR_ASEGURABLE);
            inciso.CONSEC_VALOR_ASEGURABLE = (inciso_.CONSEC_VALOR_ASEGURABLE);
            inciso.CONVENIO_VALOR_ASEGURABLE = (inciso_.CONVENIO_VALOR_ASEGURABLE);
            if (tipoPoliza != TIPO_POLIZA.AGRUPADA)
            {
                inciso.COMB_DEDUCIBLE = (inciso_.COMB_DEDUCIBLE);
                inciso.INM_DEDUCIBLE = (inciso_.INM_DEDUCIBLE);
                inciso.CONT_DEDUCIBLE = (inciso_.CONT_DEDUCIBLE);
                inciso.CONSEC_DEDUCIBLE = (inciso_.CONSEC_DEDUCIBLE);
                inciso.CONVENIO_DEDUCIBLE = (inciso_.CONVENIO_DEDUCIBLE);
                inciso.COMB_COASEGURO = (inciso_.COMB_COASEGURO);
                inciso.INM_COASEGURO = (inciso_.INM_COASEGURO);
                inciso.CONT_COASEGURO = (inciso_.CONT_COASEGURO);
                inciso.CONSEC_COASEGURO = (inciso_.CONSEC_COASEGURO);
                inciso.CONVENIO_COASEGURO = (inciso_.CONVENIO_COASEGURO);
            }

            inciso.LATITUD = ((inciso_.LATITUD));
            inciso.LONGITUD = ((inciso_.LONGITUD));
            inciso.NUM_PISOS = ((inciso_.NUM_PISOS));
            // IRRE_PLANTA 0 leaves the entity's default in place.
            if (inciso_.IRRE_PLANTA != 0)
                inciso.IRRE_PLANTA = ((inciso_.IRRE_PLANTA));
            if (tipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                inciso.TIPO_PRIMER_RIESGO = ((inciso_.TIPO_PRIMER_RIESGO));
                inciso.PORCENTAJE_RETENCION = inciso_.PORCENTAJE_RETENCION;
            }
        }

        /// <summary>
        /// Shared export columns for the regulatory format. KeyPair always goes out as 0, and
        /// EXTRA_DATA passes through setExtraData.
        /// </summary>
        private void SetCommonR(NorroRo.Database.Models.Entity.TB_Inciso inciso_, ref tarificacion.Regulatorio.TB_Inciso_Importacion inciso, TIPO_POLIZA tipoPoliza)
        {
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).RAMO = inciso_.RAMO;
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).IDENTIFICADOR = (inciso_.IDENTIFICADOR);
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).setExtraData(inciso_.EXTRA_DATA);
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).KeyPair = 0;
            inciso.INM_VALOR_ASEGURABLE = (inciso_.INM_VALOR_ASEGURABLE);
            inciso.CONT_VALOR_ASEGURABLE = (inciso_.CONT_VALOR_ASEGURABLE);
            inciso.CONSEC_VALOR_ASEGURABLE = (inciso_.CONSEC_VALOR_ASEGURABLE);
            inciso.CONVENIO_VALOR_ASEGURABLE = (inciso_.CONVENIO_VALOR_ASEGURABLE);
            if (tipoPoliza != TIPO_POLIZA.AGRUPADA)
            {
                inciso.COMB_DEDUCIBLE = (inciso_.COMB_DEDUCIBLE);
                inciso.INM_DEDUCIBLE = (inciso_.INM_DEDUCIBLE);
                inciso.CONT_DEDUCIBLE = (inciso_.CONT_DEDUCIBLE);
                inciso.CONSEC_DEDUCIBLE = (inciso_.CONSEC_DEDUCIBLE);
                inciso.CONVENIO_DEDUCIBLE = (inciso_.CONVENIO_DEDUCIBLE);
                inciso.COMB_COASEGURO = (inciso_.COMB_COASEGURO);
                inciso.INM_COASEGURO = (inciso_.INM_COASEGURO);
                inciso.CONT_COASEGURO = (inciso_.CONT_COASEGURO);
                inciso.CONSEC_COASEGURO = (inciso_.CONSEC_COASEGURO);
                inciso.CONVENIO_COASEGURO = (inciso_.CONVENIO_COASEGURO);
            }

            inciso.LATITUD = ((inciso_.LATITUD));
            inciso.LONGITUD = ((inciso_.LONGITUD));
            inciso.NUM_PISOS = ((inciso_.NUM_PISOS));
            inciso.IRRE_PLANTA = ((inciso_.IRRE_PLANTA));
            if (tipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                inciso.TIPO_PRIMER_RIESGO = ((inciso_.TIPO_PRIMER_RIESGO));
                inciso.PORCENTAJE_RETENCION = inciso_.PORCENTAJE_RETENCION;
            }

            // The three AMIS fields are exported only when TARIFAS_AMIS is on in the
            // configuration.
            if (ConfigManager.GetConfig().TARIFAS_AMIS)
            {
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).ZONA_TARIFA_AMIS = ((inciso_.ZONA_TARIFA_AMIS));
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).TIPO_INMUEBLE_AMIS = ((inciso_.TIPO_INMUEBLE_AMIS));
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).TARIFA_AMIS = ((inciso_.TARIFA_AMIS));
            }
        }

        /// <summary>
        /// KeyPair takes the import object's value when nonzero, otherwise this.KeyPair. GIRO is
        /// stored in TIPO_CONSTRUCCION and NUM_CUMULO in TIPO_INMUEBLE_AMIS, the columns
        /// GetAllIncisos and SetCommonC read back. No deductible or coinsurance is copied here.
        /// </summary>
        private void GetCommonC(ref NorroRoEntity.TB_Inciso inciso, tarificacion.Cumulos.TB_Cumulo_Importacion inciso_, TIPO_POLIZA tipoPoliza)
        {
            if (((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso_).KeyPair != 0)
            {
                inciso.KeyPair = ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso_).KeyPair;
            }
            else
            {
                inciso.KeyPair = this.KeyPair;
            }

            inciso.IDENTIFICADOR = (((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso_).IDENTIFICADOR);
            inciso.INM_VALOR_ASEGURABLE = (inciso_.INM_VALOR_ASEGURABLE);
            inciso.CONT_VALOR_ASEGURABLE = (inciso_.CONT_VALOR_ASEGURABLE);
            inciso.CONSEC_VALOR_ASEGURABLE = (inciso_.CONSEC_VALOR_ASEGURABLE);
            inciso.CONVENIO_VALOR_ASEGURABLE = (inciso_.CONVENIO_VALOR_ASEGURABLE);


            inciso.CLAVE_PAIS = (inciso_.CLAVE_PAIS);
            inciso.CODIGO_LOCALIZACION = (inciso_.CODIGO_LOCALIZACION);
            inciso.LATITUD = ((inciso_.LATITUD));
            inciso.LONGITUD = ((inciso_.LONGITUD));

            inciso.TIPO_CONSTRUCCION = (inciso_.GIRO);
            inciso.TIPO_INMUEBLE_AMIS = inciso_.NUM_CUMULO;
        }

        /// <summary>
        /// Reverse of GetCommonC. RAMO, IDENTIFICADOR and EXTRA_DATA are set through the
        /// ITB_Inciso_Importacion interface, and KeyPair goes out as 0.
        /// </summary>
        private void SetCommonC(NorroRo.Database.Models.Entity.TB_Inciso inciso_, ref tarificacion.Cumulos.TB_Cumulo_Importacion inciso, TIPO_POLIZA tipoPoliza)
        {
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).RAMO = (inciso_.RAMO);
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).IDENTIFICADOR = (inciso_.IDENTIFICADOR);
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).setExtraData(inciso_.EXTRA_DATA);
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).KeyPair = 0;
            inciso.INM_VALOR_ASEGURABLE = (inciso_.INM_VALOR_ASEGURABLE);
            inciso.CONT_VALOR_ASEGURABLE = (inciso_.CONT_VALOR_ASEGURABLE);
            inciso.CONSEC_VALOR_ASEGURABLE = (inciso_.CONSEC_VALOR_ASEGURABLE);
            inciso.CONVENIO_VALOR_ASEGURABLE = (inciso_.CONVENIO_VALOR_ASEGURABLE);
            // Only SEMIAGRUPADA policies export the deductible and coinsurance, taken from the
            // combined columns.
            if (tipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)
            {
                inciso.DEDUCIBLE = (inciso_.COMB_DEDUCIBLE);
                inciso.COASEGURO = (inciso_.COMB_COASEGURO);
            }

            inciso.CLAVE_PAIS = ((inciso_.CLAVE_PAIS));
            inciso.CODIGO_LOCALIZACION = ((inciso_.CODIGO_LOCALIZACION));
            inciso.LATITUD = ((inciso_.LATITUD));
            inciso.LONGITUD = ((inciso_.LONGITUD));

            inciso.GIRO = (inciso_.TIPO_CONSTRUCCION);
            inciso.NUM_CUMULO = (inciso_.TIPO_INMUEBLE_AMIS);
        }

        /// <summary>
        /// Shared PLUS export columns. KeyPair is copied from the row. INDEPENDIENTE policies add
        /// retention, first-risk type and the five limit columns.
        /// </summary>
        private void SetCommonA(NorroRo.Database.Models.Entity.TB_Inciso inciso_, ref tarificacion.Plus.TB_Inciso_Importacion inciso, TIPO_POLIZA tipoPoliza)
        {
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).RAMO = (inciso_.RAMO);
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).IDENTIFICADOR = (inciso_.IDENTIFICADOR);
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).setExtraData(inciso_.EXTRA_DATA);
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).KeyPair = inciso_.KeyPair;
            inciso.INM_VALOR_ASEGURABLE = (inciso_.INM_VALOR_ASEGURABLE);
            inciso.CONT_VALOR_ASEGURABLE = (inciso_.CONT_VALOR_ASEGURABLE);
            inciso.CONSEC_VALOR_ASEGURABLE = (inciso_.CONSEC_VALOR_ASEGURABLE);
            inciso.CONVENIO_VALOR_ASEGURABLE = (inciso_.CONVENIO_VALOR_ASEGURABLE);

            // A row with no CLAVE_PAIS is exported as 52, the same default GetCommonA applies on
            // import.
            inciso.CLAVE_PAIS = (inciso_.CLAVE_PAIS == null ? 52 : inciso_.CLAVE_PAIS);
            inciso.CODIGO_LOCALIZACION = (inciso_.CODIGO_LOCALIZACION);
            inciso.LATITUD = (inciso_.LATITUD);
            inciso.LONGITUD = (inciso_.LONGITUD);
            inciso.NUM_PISOS = (inciso_.NUM_PISOS);
            inciso.IRRE_PLANTA = (inciso_.IRRE_PLANTA);
            if (tipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                inciso.PORCENTAJE_RETENCION = inciso_.PORCENTAJE_RETENCION;

                inciso.TIPO_PRIMER_RIESGO = (inciso_.TIPO_PRIMER_RIESGO);
                inciso.COMB_LIMITE_MAXIMO = (inciso_.COMB_LIMITE_MAXIMO);
                inciso.INM_LIMITE_MAXIMO = (inciso_.INM_LIMITE_MAXIMO);
                inciso.CONT_LIMITE_MAXIMO = (inciso_.CONT_LIMITE_MAXIMO);
                inciso.CONSEC_LIMITE_MAXIMO = (inciso_.CONSEC_LIMITE_MAXIMO);
                inciso.CONVENIO_LIMITE_MAXIMO = (inciso_.CONVENIO_LIMITE_MAXIMO);
            }

            if (ConfigManager.GetConfig().TARIFAS_AMIS)
            {
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).ZONA_TARIFA_AMIS = (inciso_.ZONA_TARIFA_AMIS);
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).TIPO_INMUEBLE_AMIS = (inciso_.TIPO_INMUEBLE_AMIS);
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).TARIFA_AMIS = (inciso_.TARIFA_AMIS);
            }

            // ESPECIALES adds DISASTER_CASH, RESERVA and DANO_CONSECUENCIAL. ESPECIALES together
            // with PCTRET on an INDEPENDIENTE policy adds four more columns.
            if (ConfigManager.GetConfig().ESPECIALES)
            {
                inciso.DISASTER_CASH = (inciso_.DISASTER_CASH);
                inciso.RESERVA = (inciso_.RESERVA);
                inciso.DANO_CONSECUENCIAL = (inciso_.DANO_CONSECUENCIAL);
            }

            if (ConfigManager.GetConfig().ESPECIALES && ConfigManager.GetConfig().PCTRET && tipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                inciso.CP = inciso_.CP;
                inciso.X1 = inciso_.X1;
                inciso.X2 = inciso_.X2;
                inciso.FAC = inciso_.FAC;
            }

        }

        /// <summary>
        /// Import counterpart of SetCommonA. RAMO is not set here; GetSISMOA and GetHIDROA each set
        /// it afterwards. IRRE_PLANTA is copied only when nonzero.
        /// </summary>
        private void GetCommonA(ref NorroRoEntity.TB_Inciso inciso, tarificacion.Plus.TB_Inciso_Importacion inciso_, TIPO_POLIZA tipoPoliza)
        {
            if (((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso_).KeyPair != 0)
            {
                inciso.KeyPair = ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso_).KeyPair;
            }
            else
            {
                inciso.KeyPair = this.KeyPair;
            }

            inciso.IDENTIFICADOR = (((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso_).IDENTIFICADOR);
            inciso.INM_VALOR_ASEGURABLE = (inciso_.INM_VALOR_ASEGURABLE);
            inciso.CONT_VALOR_ASEGURABLE = (inciso_.CONT_VALOR_ASEGURABLE);
            inciso.CONSEC_VALOR_ASEGURABLE = (inciso_.CONSEC_VALOR_ASEGURABLE);
            inciso.CONVENIO_VALOR_ASEGURABLE = (inciso_.CONVENIO_VALOR_ASEGURABLE);
            // The ternary yields int? and is cast to int, so a missing CLAVE_PAIS is stored as 52.
            inciso.CLAVE_PAIS = ((int)(inciso_.CLAVE_PAIS.HasValue ? inciso_.CLAVE_PAIS : 52));
            inciso.CODIGO_LOCALIZACION = ((inciso_.CODIGO_LOCALIZACION));
            inciso.LATITUD = ((inciso_.LATITUD));
            inciso.LONGITUD = ((inciso_.LONGITUD));
            inciso.NUM_PISOS = ((inciso_.NUM_PISOS));
            if (inciso_.IRRE_PLANTA != 0)
                inciso.IRRE_PLANTA = ((inciso_.IRRE_PLANTA));
            if (tipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                inciso.PORCENTAJE_RETENCION = inciso_.PORCENTAJE_RETENCION;

                inciso.TIPO_PRIMER_RIESGO = ((inciso_.TIPO_PRIMER_RIESGO));
                inciso.COMB_LIMITE_MAXIMO = ((inciso_.COMB_LIMITE_MAXIMO));
                inciso.INM_LIMITE_MAXIMO = ((inciso_.INM_LIMITE_MAXIMO));
                inciso.CONT_LIMITE_MAXIMO = ((inciso_.CONT_LIMITE_MAXIMO));
                inciso.CONSEC_LIMITE_MAXIMO = ((inciso_.CONSEC_LIMITE_MAXIMO));
                inciso.CONVENIO_LIMITE_MAXIMO = ((inciso_.CONVENIO_LIMITE_MAXIMO));
            }
            if (ConfigManager.GetConfig().ESPECIALES)
            {
                // With ESPECIALES on, a DISASTER_CASH or RESERVA of 3 is stored as null, and any
                // other value, null included, is stored as sent. Example: RESERVA 3 saves null,
                // RESERVA 1 saves 1.
                inciso.DISASTER_CASH = (inciso_.DISASTER_CASH != null && inciso_.DISASTER_CASH == 3 ? null : inciso_.DISASTER_CASH);
                inciso.RESERVA = (inciso_.RESERVA != null && inciso_.RESERVA == 3 ? null : inciso_.RESERVA);
                inciso.DANO_CONSECUENCIAL = (inciso_.DANO_CONSECUENCIAL);
            }

            // These four columns need all three conditions. With PCTRET off they keep whatever the
            // row already had.
            if (ConfigManager.GetConfig().ESPECIALES && ConfigManager.GetConfig().PCTRET && tipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                inciso.CP = inciso_.CP;
                inciso.X1 = inciso_.X1;
                inciso.X2 = inciso_.X2;
                inciso.FAC = inciso_.FAC;
            }
        }

        /// <summary>
        /// XML variant of GetCommonA. It copies IRRE_PLANTA whatever its value, and its
        /// INDEPENDIENTE block sets no COMB_LIMITE_MAXIMO.
        /// </summary>
        private void GetCommonA_XML(ref NorroRoEntity.TB_Inciso inciso, tarificacion.Plus.TB_Inciso_Importacion_XML inciso_, TIPO_POLIZA tipoPoliza)
        {
            if (((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso_).KeyPair != 0)
            {
                inciso.KeyPair = ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso_).KeyPair;
            }
            else
            {
                inciso.KeyPair = this.KeyPair;
            }

            inciso.IDENTIFICADOR = (((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso_).IDENTIFICADOR);
            inciso.INM_VALOR_ASEGURABLE = (inciso_.INM_VALOR_ASEGURABLE);
            inciso.CONT_VALOR_ASEGURABLE = (inciso_.CONT_VALOR_ASEGURABLE);
            inciso.CONSEC_VALOR_ASEGURABLE = (inciso_.CONSEC_VALOR_ASEGURABLE);
            inciso.CONVENIO_VALOR_ASEGURABLE = (inciso_.CONVENIO_VALOR_ASEGURABLE);
            inciso.CLAVE_PAIS = ((int)(inciso_.CLAVE_PAIS.HasValue ? inciso_.CLAVE_PAIS : 52));
            inciso.CODIGO_LOCALIZACION = ((inciso_.CODIGO_LOCALIZACION));
            inciso.LATITUD = ((inciso_.LATITUD));
            inciso.LONGITUD = ((inciso_.LONGITUD));
            inciso.NUM_PISOS = ((inciso_.NUM_PISOS));
            inciso.IRRE_PLANTA = ((inciso_.IRRE_PLANTA));
            if (tipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                inciso.PORCENTAJE_RETENCION = inciso_.PORCENTAJE_RETENCION;
                inciso.TIPO_PRIMER_RIESGO = ((inciso_.TIPO_PRIMER_RIESGO));
                inciso.INM_LIMITE_MAXIMO = ((inciso_.INM_LIMITE_MAXIMO));
                inciso.CONT_LIMITE_MAXIMO = ((inciso_.CONT_LIMITE_MAXIMO));
                inciso.CONSEC_LIMITE_MAXIMO = ((inciso_.CONSEC_LIMITE_MAXIMO));
                inciso.CONVENIO_LIMITE_MAXIMO = ((inciso_.CONVENIO_LIMITE_MAXIMO));
            }
            if (ConfigManager.GetConfig().ESPECIALES)
            {
                inciso.DISASTER_CASH = (inciso_.DISASTER_CASH != null && inciso_.DISASTER_CASH == 3 ? null : inciso_.DISASTER_CASH);
                inciso.RESERVA = (inciso_.RESERVA != null && inciso_.RESERVA == 3 ? null : inciso_.RESERVA);
                inciso.DANO_CONSECUENCIAL = (inciso_.DANO_CONSECUENCIAL);
            }

            if (ConfigManager.GetConfig().ESPECIALES && ConfigManager.GetConfig().PCTRET && tipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                inciso.CP = inciso_.CP;
                inciso.X1 = inciso_.X1;
                inciso.X2 = inciso_.X2;
                inciso.FAC = inciso_.FAC;
            }
        }

        /// <summary>
        /// XML variant of SetCommonA with the same configuration gates. COMB_LIMITE_MAXIMO is not
        /// exported, matching GetCommonA_XML.
        /// </summary>
        private void SetCommonA_XML(NorroRo.Database.Models.Entity.TB_Inciso inciso_, ref tarificacion.Plus.TB_Inciso_Importacion_XML inciso, TIPO_POLIZA tipoPoliza)
        {
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).RAMO = (inciso_.RAMO);
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).IDENTIFICADOR = (inciso_.IDENTIFICADOR);
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).setExtraData(inciso_.EXTRA_DATA);
            ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).KeyPair = inciso_.KeyPair;
            inciso.INM_VALOR_ASEGURABLE = (inciso_.INM_VALOR_ASEGURABLE);
            inciso.CONT_VALOR_ASEGURABLE = (inciso_.CONT_VALOR_ASEGURABLE);
            inciso.CONSEC_VALOR_ASEGURABLE = (inciso_.CONSEC_VALOR_ASEGURABLE);
            inciso.CONVENIO_VALOR_ASEGURABLE = (inciso_.CONVENIO_VALOR_ASEGURABLE);
            inciso.CLAVE_PAIS = (inciso_.CLAVE_PAIS == null ? 52 : inciso_.CLAVE_PAIS);
            inciso.CODIGO_LOCALIZACION = (inciso_.CODIGO_LOCALIZACION);
            inciso.LATITUD = (inciso_.LATITUD);
            inciso.LONGITUD = (inciso_.LONGITUD);
            inciso.NUM_PISOS = (inciso_.NUM_PISOS);
            inciso.IRRE_PLANTA = (inciso_.IRRE_PLANTA);
            if (tipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                inciso.PORCENTAJE_RETENCION = inciso_.PORCENTAJE_RETENCION;

                inciso.TIPO_PRIMER_RIESGO = (inciso_.TIPO_PRIMER_RIESGO);
                inciso.INM_LIMITE_MAXIMO = (inciso_.INM_LIMITE_MAXIMO);
                inciso.CONT_LIMITE_MAXIMO = (inciso_.CONT_LIMITE_MAXIMO);
                inciso.CONSEC_LIMITE_MAXIMO = (inciso_.CONSEC_LIMITE_MAXIMO);
                inciso.CONVENIO_LIMITE_MAXIMO = (inciso_.CONVENIO_LIMITE_MAXIMO);
            }

            if (ConfigManager.GetConfig().TARIFAS_AMIS)
            {
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).ZONA_TARIFA_AMIS = (inciso_.ZONA_TARIFA_AMIS);
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).TIPO_INMUEBLE_AMIS = (inciso_.TIPO_INMUEBLE_AMIS);
                ((tarificacion.Interfaces.ITB_Inciso_Importacion)inciso).TARIFA_AMIS = (inciso_.TARIFA_AMIS);
            }

            if (ConfigManager.GetConfig().ESPECIALES)
            {
                inciso.DISASTER_CASH = (inciso_.DISASTER_CASH);
                inciso.RESERVA = (inciso_.RESERVA);
                inciso.DANO_CONSECUENCIAL = (inciso_.DANO_CONSECUENCIAL);
            }

            if (ConfigManager.GetConfig().ESPECIALES && ConfigManager.GetConfig().PCTRET && tipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                inciso.CP = inciso_.CP;
                inciso.X1 = inciso_.X1;
                inciso.X2 = inciso_.X2;
                inciso.FAC = inciso_.FAC;
            }
        }
    }
}
