/*
 * Reads and writes policy rows (TB_Poliza), along with their incisos, capas and portfolios
 * (TB_Cartera), through the EF Core context inherited from BaseService. Every outcome is wrapped
 * in a DataBaseResponse whose dataBaseState (OK, ERROR, DUPLICATED, NOT_EXIST) callers must check
 * before reading RawData. The lookups differ mainly in which navigations they Include and whether
 * the result is tracked, which matters because UpdatePoliza and MovePoliza write back through the
 * same context. Quotes are told apart from policies only by data: a CarteraId of 0, or a portfolio
 * flagged IsAQuote. Copying or moving a policy can span several SaveChangesAsync calls, so a
 * failure part way leaves earlier saves in place, while the paged lists and their Count methods
 * apply the same filters so totals and pages agree.
 */
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using Microsoft.Net.Http.Headers;
using NorroRo.Common;
using NorroRo.Common.Tarificacion;
using NorroRo.Common.ViewsModels;
using NorroRo.Config;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using NorroRo.PDF;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace NorroRo.Core.Services
{
    /// <summary>
    /// Holds no state of its own beyond the logger. Every method works on the one
    /// _applicationDbContext, so an entity tracked by one call stays tracked for the next. Each
    /// SaveChangesAsync also writes any other pending changes that this context is tracking.
    /// </summary>
    public class PolizaService : BaseService
    {
        private readonly ILogger _logger;
        /// <summary>
        /// The context is passed to BaseService, which exposes it as _applicationDbContext for
        /// every method here.
        /// </summary>
        public PolizaService(ILogger logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            _logger = logger;
        }

        /// <summary>
        /// Returns a map from PolizaId to NumPoliza for the requested ids. polizas.Contains becomes
        /// a SQL IN list, so ids with no row are simply absent from the map, and an empty array
        /// yields an empty map.
        /// </summary>
        public async Task<Dictionary<int, string>> GetPolizasDetails(int[] polizas)
        {
            return await _applicationDbContext.TB_Poliza.Where(i => polizas.Contains(i.PolizaId))
                .Select(i => new { i.PolizaId, i.NumPoliza })
                .ToDictionaryAsync(t => t.PolizaId, t => t.NumPoliza);
        }

        /// <summary>
        /// Inserts the policy only when no row in the same CarteraId already has the same
        /// NumPoliza. Lower-casing both sides makes the check ignore case, so "AB-1" and "ab-1"
        /// count as the same number. A duplicate returns DUPLICATED without writing anything.
        /// </summary>
        public async Task<DataBaseResponse> SetPoliza(TB_Poliza poliza)
        {
            DbSet<TB_Poliza> polizas = _applicationDbContext.TB_Poliza;

            TB_Poliza? polizaDB = await polizas
                .FirstOrDefaultAsync(i =>
                i.NumPoliza.ToLower().Equals(poliza.NumPoliza.ToLower())
                && i.CarteraId == poliza.CarteraId);

            if (polizaDB == null)
            {
                // Add tracks the policy as Added, together with untracked related objects
                // reachable from it, so incisos or capas already attached to it go into the same
                // save.
                _applicationDbContext.Add(poliza);

                // SaveChangesAsync returns the number of rows written, related rows included, so a
                // result of 0 or less means nothing reached the database and ERROR is reported.
                if (await _applicationDbContext.SaveChangesAsync() <= 0)
                {
                    return new DataBaseResponse
                    {
                        dataBaseState = DataBaseState.ERROR
                    };
                }
                else
                {
                    return new DataBaseResponse()
                    {
                        dataBaseState = DataBaseState.OK
                    };
                }
            }
            else
            {
                return new DataBaseResponse()
                {
                    dataBaseState = DataBaseState.DUPLICATED
                };
            }
        }
        /// <summary>
        /// Inserts one inciso with no duplicate check. The result only tells whether
        /// SaveChangesAsync wrote at least one row.
        /// </summary>
        public async Task<DataBaseResponse> SetInciso(TB_Inciso inciso)
        {
            await _applicationDbContext.TB_Inciso.AddAsync(inciso);

            if (await _applicationDbContext.SaveChangesAsync() <= 0)
            {
                return new DataBaseResponse
                {
                    dataBaseState = DataBaseState.ERROR
                };
            }
            else
            {
                return new DataBaseResponse()
                {
                    dataBaseState = DataBaseState.OK
                };
            }
        }
        /// <summary>
        /// Every policy is queued first and then written by a single SaveChangesAsync, which EF
        /// Core runs in one transaction, so either all rows are inserted or none are. An empty list
        /// writes nothing, SaveChangesAsync returns 0, and the call reports ERROR. Unlike
        /// SetPoliza, no number check is made here.
        /// </summary>
        public async Task<DataBaseResponse> SetPolizas(List<TB_Poliza> polizas)
        {
            int duplicados = 0;

            foreach (TB_Poliza? item in polizas)
            {
                await _applicationDbContext.TB_Poliza.AddAsync(item);
            }

            if (await _applicationDbContext.SaveChangesAsync() <= 0)
            {
                return new DataBaseResponse
                {
                    dataBaseState = DataBaseState.ERROR
                };
            }
            else
            {
                return new DataBaseResponse()
                {
                    dataBaseState = DataBaseState.OK,
                    RawData = duplicados
                };
            }
        }
        /// <summary>
        /// Loads the policy with its incisos but without its portfolio. An unknown id gives
        /// NOT_EXIST; otherwise RawData holds the TB_Poliza itself.
        /// </summary>
        public async Task<DataBaseResponse> GetPoliza(int PolizaId)
        {
            TB_Poliza? poliza = await _applicationDbContext.TB_Poliza
                .Include(i => i.Incisos)
                .AsNoTracking()
                .FirstOrDefaultAsync(i => i.PolizaId == PolizaId);

            return poliza == null
                ? new DataBaseResponse
                {
                    dataBaseState = DataBaseState.NOT_EXIST
                }
                : new DataBaseResponse
                {
                    dataBaseState = DataBaseState.OK,
                    RawData = poliza
                };
        }

        /// <summary>
        /// Same lookup, but the policy must also belong to CarteraId, so a valid id that sits in
        /// another portfolio gives NOT_EXIST. Cartera is included as well.
        /// </summary>
        public async Task<DataBaseResponse> GetPoliza(int PolizaId, int CarteraId)
        {
            TB_Poliza? poliza = await _applicationDbContext.TB_Poliza
                .Include(i => i.Cartera)
                .Include(i => i.Incisos)
                .AsNoTracking()
                .FirstOrDefaultAsync(i => i.PolizaId == PolizaId && i.CarteraId == CarteraId);

            return poliza == null
                ? new DataBaseResponse
                {
                    dataBaseState = DataBaseState.NOT_EXIST
                }
                : new DataBaseResponse
                {
                    dataBaseState = DataBaseState.OK,
                    RawData = poliza
                };
        }

        /// <summary>
        /// Loads everything the validation step reads (portfolio, capas and incisos), scoped to the
        /// portfolio and untracked.
        /// </summary>
        public async Task<DataBaseResponse> GetPolizaToValidate(int PolizaId, int CarteraId)
        {
            TB_Poliza? poliza = await _applicationDbContext.TB_Poliza
                .Include(i => i.Cartera)
                .Include(i => i.Capas)
                .Include(i => i.Incisos)
                .AsNoTracking()
                .FirstOrDefaultAsync(i => i.PolizaId == PolizaId && i.CarteraId == CarteraId);

            return poliza == null
                ? new DataBaseResponse
                {
                    dataBaseState = DataBaseState.NOT_EXIST
                }
                : new DataBaseResponse
                {
                    dataBaseState = DataBaseState.OK,
                    RawData = poliza
                };
        }

        /// <summary>
        /// Like GetPolizaToValidate but keyed by the id alone and without Cartera, so a quote is
        /// found without knowing its CarteraId.
        /// </summary>
        public async Task<DataBaseResponse> GetCotizacionToValidate(int PolizaId)
        {
            TB_Poliza? poliza = await _applicationDbContext.TB_Poliza
                .Include(i => i.Capas)
                .Include(i => i.Incisos)
                .AsNoTracking()
                .FirstOrDefaultAsync(i => i.PolizaId == PolizaId);

            return poliza == null
                ? new DataBaseResponse
                {
                    dataBaseState = DataBaseState.NOT_EXIST
                }
                : new DataBaseResponse
                {
                    dataBaseState = DataBaseState.OK,
                    RawData = poliza
                };
        }


        /// <summary>
        /// Compares NumPoliza with plain equality, which EF Core sends to the database as =, so
        /// case handling follows the column's collation. The result is tracked, so later edits to
        /// it are written by the next SaveChangesAsync on this context.
        /// </summary>
        public async Task<DataBaseResponse> GetPoliza(string NumPoliza, int CarteraId)
        {
            TB_Poliza? poliza = await _applicationDbContext.TB_Poliza
                .Include(i => i.Cartera)
                .Include(i => i.Incisos)
                .FirstOrDefaultAsync(i => i.CarteraId == CarteraId && i.NumPoliza == NumPoliza);

            return poliza == null
                ? new DataBaseResponse
                {
                    dataBaseState = DataBaseState.NOT_EXIST
                }
                : new DataBaseResponse
                {
                    dataBaseState = DataBaseState.OK,
                    RawData = poliza
                };
        }
        /// <summary>
        /// Loads the policy and its portfolio only, tracked, with neither incisos nor capas.
        /// </summary>
        public async Task<DataBaseResponse> GetOnlyPoliza(int PolizaId)
        {
            TB_Poliza? poliza = await _applicationDbContext.TB_Poliza
                .Include(i => i.Cartera)
                .FirstOrDefaultAsync(i => i.PolizaId == PolizaId);

            return poliza == null
                ? new DataBaseResponse
                {
                    dataBaseState = DataBaseState.NOT_EXIST
                }
                : new DataBaseResponse
                {
                    dataBaseState = DataBaseState.OK,
                    RawData = poliza
                };
        }

        /// <summary>
        /// Moves a policy into another portfolio after checking that the target exists and that the
        /// policy's validated result type matches the portfolio's TipoCartera. It can also give the
        /// policy a new number, and it then removes the portfolio the policy came from.
        /// </summary>
        public async Task<DataBaseResponse> MovePoliza(int carteraId, int polizaId, string? newNumPoliza)
        {
            // The policy is loaded tracked, so the property changes below are picked up by
            // SaveChangesAsync.
            TB_Poliza? poliza = await _applicationDbContext.TB_Poliza.FirstOrDefaultAsync(i => i.PolizaId == polizaId);
            if (poliza == null)
            {
                return new DataBaseResponse(DataBaseState.ERROR) { Mensaje = "Cotización no existe." };
            }
            // The old portfolio id is kept here because poliza.CarteraId is overwritten below, and
            // the old id is needed afterwards to delete that portfolio.
            int CarteraId = poliza.CarteraId;

            TB_Cartera? cartera = await _applicationDbContext.TB_Cartera.AsNoTracking().FirstOrDefaultAsync(i => i.CarteraId == carteraId);
            if (cartera == null)
            {
                return new DataBaseResponse(DataBaseState.ERROR) { Mensaje = "Cotización no existe." };
            }

            // Without a ValidationResumen there is no result type to compare, so a policy that was
            // never validated cannot be moved.
            if (string.IsNullOrEmpty(poliza.ValidationResumen))
            {
                return new DataBaseResponse(DataBaseState.ERROR) { Mensaje = "Cotización inválida." };
            }

            // ValidationResumen holds a serialized TariffConfig, and only its Tipo_Resultados is
            // used. For example, a policy validated under one TIPO_CARTERA value is refused by a
            // portfolio whose TipoCartera is a different value.
            TIPO_CARTERA TipoCartera = TariffConfig.Deserialize(poliza.ValidationResumen).Tipo_Resultados;

            if (cartera.TipoCartera != TipoCartera)
            {
                return new DataBaseResponse(DataBaseState.ERROR) { Mensaje = "La cotización y la cartera son incompatibles. Revise el tipo de resultados." };
            }

            poliza.CarteraId = cartera.CarteraId;

            // TB_Evaluacion stores the policy id as text in PolizasId, so the lookup compares
            // against polizaId.ToString(); for id 42 it matches "42". Only the first matching
            // evaluation follows the policy to the new portfolio.
            TB_Evaluacion? evaluacion = await _applicationDbContext.TB_Evaluacion.FirstOrDefaultAsync(i => i.PolizasId == polizaId.ToString());
            if (evaluacion != null)
            {
                evaluacion.CarteraId = cartera.CarteraId;
                _applicationDbContext.Entry(evaluacion).State = EntityState.Modified;
            }

            // A null or empty newNumPoliza keeps the existing number.
            if (!string.IsNullOrEmpty(newNumPoliza)) poliza.NumPoliza = newNumPoliza;

            _applicationDbContext.Entry(poliza).State = EntityState.Modified;
            // This first save commits the move, the evaluation update and any renaming before the
            // old portfolio is touched, so those changes persist even if the deletion below fails.
            await _applicationDbContext.SaveChangesAsync();

            // A CarteraId of 0 means the policy had no portfolio, so there is nothing to delete.
            if (CarteraId != 0)
            {
                var carteraOld = await _applicationDbContext.TB_Cartera.FirstOrDefaultAsync(i => i.CarteraId == CarteraId);
                // This marks the old portfolio as Deleted, and the final save below sends the
                // deletion.
                _applicationDbContext.Entry(carteraOld).State = EntityState.Deleted;
            }


            // The move itself was already saved above; this second save deletes the old portfolio,
            // and a policy that had none (CarteraId 0) has nothing left to save.
            return await _applicationDbContext.SaveChangesAsync() > 0 || CarteraId == 0 ? new DataBaseResponse(DataBaseState.OK) : new DataBaseResponse(DataBaseState.ERROR);
        }

        /// <summary>
        /// Attaches the given object if needed and marks every column of that single entity as
        /// modified, so all of its scalar values are written, including ones the caller did not
        /// change. Related incisos and capas are not updated by this. If the context already tracks
        /// a different instance with the same key, EF Core throws when attaching.
        /// </summary>
        public async Task<DataBaseResponse> UpdatePoliza(TB_Poliza poliza)
        {
            _applicationDbContext.Entry(poliza).State = EntityState.Modified;
            return await _applicationDbContext.SaveChangesAsync() > 0 ? new DataBaseResponse(DataBaseState.OK) : new DataBaseResponse(DataBaseState.ERROR);
        }

        /// <summary>
        /// Copies a policy into a new quote portfolio. A fresh TB_Cartera flagged IsAQuote, named
        /// with a new GUID and owned by the source portfolio's AppUserId, is saved first. The
        /// untracked policy graph is then re-keyed and added as new rows under that portfolio with
        /// the given number.
        /// </summary>
        public async Task<DataBaseResponse> DuplicaCotizacion(string numPoliza, int polizaId)
        {
            // The graph is loaded untracked, so resetting its keys below and calling Add inserts
            // copies rather than altering the originals.
            TB_Poliza? poliza_duplicada = await _applicationDbContext.TB_Poliza
                                                                    .Include(i => i.Incisos)
                                                                    .Include(i => i.Cartera)
                                                                    .Include(i => i.Capas)
                                                                    .AsNoTracking()
                                                                    .FirstOrDefaultAsync(i => i.PolizaId == polizaId);
            //CREATE TEMP CARTERA
            TB_Cartera cartera = new()
            {
                Estatus = ESTATUS.ACTIVO,
                IsAQuote = true,
                TipoCartera = poliza_duplicada.Cartera.TipoCartera,
                Cartera = Guid.NewGuid().ToString(),
                AppUserId = poliza_duplicada.Cartera.AppUserId,
                FechaCreacion = DateTime.Now,
                CarteraId = 0
            };
            _applicationDbContext.TB_Cartera.Add(cartera);
            // After this save, cartera.CarteraId holds the key the database generated, and the
            // copy uses that key.
            if (await _applicationDbContext.SaveChangesAsync() == 0)
            {
                return new DataBaseResponse(DataBaseState.ERROR);
            }

            // Setting both the key and the navigation points the copy at the new portfolio instead
            // of the original one that Include loaded.
            poliza_duplicada.CarteraId = cartera.CarteraId;
            poliza_duplicada.Cartera = cartera;
            poliza_duplicada.NumPoliza = numPoliza;
            // Zeroing PolizaId, CapaId and inciso Id makes EF Core insert new rows with generated
            // keys. Because the capas and incisos sit in the copy's collections, EF Core sets
            // their foreign keys to the copy's new id when inserting.
            poliza_duplicada.PolizaId = 0;
            foreach (TB_Capa? capa in poliza_duplicada.Capas)
            {
                capa.CapaId = 0;
            }
            foreach (TB_Inciso? inciso in poliza_duplicada.Incisos)
            {
                inciso.Id = 0;
            }
            _applicationDbContext.TB_Poliza.Add(poliza_duplicada);

            // For AMBOS policies the copy is saved first so the incisos receive their new Ids.
            // Only then can the HIDRO inciso's KeyPair be pointed at the new SISMO inciso;
            // otherwise the copied HIDRO inciso would keep the KeyPair of the original pair.
            if (poliza_duplicada.Ramo == RAMO.AMBOS)
            {
                if (await _applicationDbContext.SaveChangesAsync() > 0)
                {
                    // Only the first SISMO and the first HIDRO inciso are paired. If either is
                    // missing, ERROR is returned even though the copy itself has already been
                    // saved.
                    TB_Inciso? incisoS = poliza_duplicada.Incisos.FirstOrDefault(i => i.RAMO == RAMO.SISMO);
                    TB_Inciso? incisoH = poliza_duplicada.Incisos.FirstOrDefault(i => i.RAMO == RAMO.HIDRO);
                    if (incisoS == null || incisoH == null)
                    {
                        return new DataBaseResponse(DataBaseState.ERROR);
                    }
                    else
                    {
                        // For example, if the copy's SISMO inciso was inserted with Id 812, the
                        // HIDRO inciso gets KeyPair 812. That also keeps it out of the KeyPair ==
                        // 0 sums used for ValorAsegurable.
                        incisoH.KeyPair = incisoS.Id;
                        _applicationDbContext.Entry(incisoH).State = EntityState.Modified;
                        return await _applicationDbContext.SaveChangesAsync() > 0 ? new DataBaseResponse(DataBaseState.OK) { RawData = poliza_duplicada.PolizaId } : new DataBaseResponse(DataBaseState.ERROR);
                    }
                }
                else
                {
                    return new DataBaseResponse(DataBaseState.ERROR);
                }
            }
            // Policies that are not AMBOS need only one save. On success, RawData carries the new
            // PolizaId, which EF Core fills in after the insert.
            return await _applicationDbContext.SaveChangesAsync() > 0 ? new DataBaseResponse(DataBaseState.OK) { RawData = poliza_duplicada.PolizaId } : new DataBaseResponse(DataBaseState.ERROR);
        }

        /// <summary>
        /// Makes the same copy as DuplicaCotizacion but inside the original portfolio. Cartera is
        /// neither loaded nor replaced, so the copy keeps the source's CarteraId and only receives
        /// the new number and fresh keys.
        /// </summary>
        public async Task<DataBaseResponse> DuplicaPoliza(string numPoliza, int polizaId)
        {
            TB_Poliza? poliza_duplicada = await _applicationDbContext.TB_Poliza
                                                                    .Include(i => i.Incisos)
                                                                    .AsNoTracking()
                                                                    .Include(i => i.Capas)
                                                                    .FirstOrDefaultAsync(i => i.PolizaId == polizaId);

            poliza_duplicada.NumPoliza = numPoliza;
            poliza_duplicada.PolizaId = 0;
            foreach (TB_Capa? capa in poliza_duplicada.Capas)
            {
                capa.CapaId = 0;
            }
            foreach (TB_Inciso? inciso in poliza_duplicada.Incisos)
            {
                inciso.Id = 0;
            }
            _applicationDbContext.TB_Poliza.Add(poliza_duplicada);

            // Uses the same two-step save as DuplicaCotizacion, so the HIDRO copy's KeyPair can
            // refer to the new SISMO inciso Id.
            if (poliza_duplicada.Ramo == RAMO.AMBOS)
            {
                if (await _applicationDbContext.SaveChangesAsync() > 0)
                {
                    TB_Inciso? incisoS = poliza_duplicada.Incisos.FirstOrDefault(i => i.RAMO == RAMO.SISMO);
                    TB_Inciso? incisoH = poliza_duplicada.Incisos.FirstOrDefault(i => i.RAMO == RAMO.HIDRO);
                    if (incisoS == null || incisoH == null)
                    {
                        return new DataBaseResponse(DataBaseState.ERROR);
                    }
                    else
                    {
                        incisoH.KeyPair = incisoS.Id;
                        _applicationDbContext.Entry(incisoH).State = EntityState.Modified;
                        return await _applicationDbContext.SaveChangesAsync() > 0 ? new DataBaseResponse(DataBaseState.OK) { RawData = poliza_duplicada.PolizaId } : new DataBaseResponse(DataBaseState.ERROR);
                    }
                }
                else
                {
                    return new DataBaseResponse(DataBaseState.ERROR);
                }
            }
            return await _applicationDbContext.SaveChangesAsync() > 0 ? new DataBaseResponse(DataBaseState.OK) { RawData = poliza_duplicada.PolizaId } : new DataBaseResponse(DataBaseState.ERROR);
        }

        /// <summary>
        /// Deletes the policy row by id alone. For an unknown id there is nothing to save, so
        /// SaveChangesAsync returns 0 and ERROR is returned.
        /// </summary>
        public async Task<DataBaseResponse> EliminaPoliza(int polizaId)
        {
            TB_Poliza? poliza_duplicada = await _applicationDbContext.TB_Poliza.FirstOrDefaultAsync(i => i.PolizaId == polizaId);
            if (poliza_duplicada != null)
            {
                _applicationDbContext.Entry(poliza_duplicada).State = EntityState.Deleted;
            }

            return await _applicationDbContext.SaveChangesAsync() <= 0 ? new DataBaseResponse(DataBaseState.ERROR) : new DataBaseResponse(DataBaseState.OK) { RawData = poliza_duplicada.PolizaId };
        }

        /// <summary>
        /// Removes a quote by marking its portfolio, loaded through Include, as Deleted rather than
        /// the policy row. What then happens to the policy row depends on the delete behaviour
        /// configured for that relationship in the model. An unknown id saves nothing and gives
        /// ERROR.
        /// </summary>
        public async Task<DataBaseResponse> EliminaCotizacion(int cotizacionId)
        {
            TB_Poliza? cotizacion = await _applicationDbContext.TB_Poliza.Include(i => i.Cartera).FirstOrDefaultAsync(i => i.PolizaId == cotizacionId);
            if (cotizacion != null)
            {
                _applicationDbContext.Entry(cotizacion.Cartera).State = EntityState.Deleted;
            }

            return await _applicationDbContext.SaveChangesAsync() <= 0 ? new DataBaseResponse(DataBaseState.ERROR) : new DataBaseResponse(DataBaseState.OK) { RawData = cotizacion.PolizaId };
        }
        /// <summary>
        /// Deletes only when the policy belongs to the given portfolio. A matching id in another
        /// portfolio is left alone, nothing is saved, and the call reports ERROR.
        /// </summary>
        public async Task<DataBaseResponse> EliminaPoliza(int polizaId, int carteraId)
        {
            TB_Poliza? poliza_duplicada = await _applicationDbContext.TB_Poliza.FirstOrDefaultAsync(i => i.PolizaId == polizaId && i.CarteraId == carteraId);
            if (poliza_duplicada != null)
            {
                _applicationDbContext.Entry(poliza_duplicada).State = EntityState.Deleted;
            }

            return await _applicationDbContext.SaveChangesAsync() <= 0 ? new DataBaseResponse(DataBaseState.ERROR) : new DataBaseResponse(DataBaseState.OK) { RawData = poliza_duplicada.PolizaId }; ;
        }

        public async Task<DataBaseResponse> ValidaNumPoliza(string numPoliza, int carteraId)
        {
            // OK means the number is free in this portfolio, and DUPLICATED means it is
            // taken, case ignored.
            return await _applicationDbContext.TB_Poliza.FirstOrDefaultAsync(i => i.CarteraId == carteraId && i.NumPoliza.ToUpper().Equals(numPoliza.ToUpper())) is null ? new DataBaseResponse(DataBaseState.OK) : new DataBaseResponse(DataBaseState.DUPLICATED);
        }

        /// <summary>
        /// Makes the same case-ignoring check as ValidaNumPoliza, but only among rows with
        /// CarteraId 0. A quote that sits inside an IsAQuote portfolio is not considered.
        /// </summary>
        public async Task<DataBaseResponse> ValidaCotizacion(string numPoliza)
        {
            return await _applicationDbContext.TB_Poliza.FirstOrDefaultAsync(i => i.CarteraId == 0 && i.NumPoliza.ToUpper().Equals(numPoliza.ToUpper())) is null ? new DataBaseResponse(DataBaseState.OK) : new DataBaseResponse(DataBaseState.DUPLICATED);
        }

        /// <summary>
        /// Returns up to 10 number/id pairs from the portfolio whose NumPoliza contains the given
        /// text. The projection and the filter compose into a single query, and with no ordering,
        /// which 10 rows come back is up to the database. An empty string matches every number.
        /// </summary>
        public async Task<DataBaseResponse> SearchPoliza(string numPoliza, int carteraId)
        {
            IQueryable<SimplePolizaViewModel>? query = _applicationDbContext.TB_Poliza.Select(i => new SimplePolizaViewModel() { NumPoliza = i.NumPoliza, CarteraId = i.CarteraId, PolizaId = i.PolizaId }).AsQueryable().AsNoTracking();
            List<SimplePolizaViewModel> filteredMembers = await query
                          .Where(m => m.NumPoliza.Contains(numPoliza) && m.CarteraId == carteraId).Take(10).ToListAsync();
            return new DataBaseResponse()
            {
                dataBaseState = DataBaseState.OK,
                RawData = filteredMembers
            };
        }

        /// <summary>
        /// Pages one portfolio's policies into PolizaViewModel rows with a computed
        /// ValorAsegurable. estatus 1 keeps valid policies, 2 keeps invalid ones, and any other
        /// value keeps both, while numPoliza filters by substring. CountPolizasAsync applies the
        /// same filters to produce the total.
        /// </summary>
        public async Task<DataBaseResponse> GetAllPolizas(int carteraId, int pageNo = 1, int pageSize = 5, string? numPoliza = null, int estatus = 0)
        {
            // carteraId 0 selects policies that have no portfolio. AppUser and Incisos are
            // included because the loop reads the owner's Nombre and sums over the incisos.
            IQueryable<TB_Poliza>? polizas = carteraId != 0
                                            ? _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == carteraId).Include(i => i.AppUser).Include(i => i.Incisos)
                                            : _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == 0).Include(i => i.AppUser).Include(i => i.Incisos);
            if (estatus == 1)
            {
                polizas = polizas.Where(i => i.IsValid);
            }
            else if (estatus == 2)
            {
                polizas = polizas.Where(i => !i.IsValid);
            }

            if (!string.IsNullOrEmpty(numPoliza))
            {
                polizas = polizas.Where(i => i.NumPoliza.Contains(numPoliza));
            }
            // Results are ordered newest first by PolizaId. The filters above are composed before
            // paging, so they narrow the set that gets paged.
            polizas = polizas.OrderByDescending(i => i.PolizaId).Skip(pageNo).Take(pageSize);
            List<PolizaViewModel> carteras = new();
            foreach (TB_Poliza? item in await polizas.ToListAsync())
            {
                double VA = 0;
                // VA counts only incisos with KeyPair 0. INDEPENDIENTE policies sum
                // INM_VALOR_ASEGURABLE alone, while other types also add the CONT, CONSEC and
                // CONVENIO values. For example, two incisos with KeyPair 0, INM 100 and 200, and
                // CONT 50 on the first give 300 for INDEPENDIENTE and 350 otherwise.
                if (item.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
                {
                    VA = item.Incisos.Count > 0 ? item.Incisos.Where(i => i.KeyPair == 0).Sum(i => i.INM_VALOR_ASEGURABLE) : 0;
                }
                else
                {
                    VA = item.Incisos.Count > 0 ? item.Incisos.Where(i => i.KeyPair == 0).Sum(i => i.INM_VALOR_ASEGURABLE + i.CONT_VALOR_ASEGURABLE + i.CONSEC_VALOR_ASEGURABLE + i.CONVENIO_VALOR_ASEGURABLE) : 0;
                }

                carteras.Add(new PolizaViewModel()
                {
                    PolizaId = item.PolizaId,
                    NumPoliza = item.NumPoliza,
                    Propietario = item.AppUser.Nombre,
                    TipoPoliza = item.TipoPoliza,
                    Ramo = item.Ramo,
                    FechaInicio = item.FechaInicio,
                    FechaFin = item.FechaFin,
                    IsValid = item.IsValid,
                    ValidationResumen = item.ValidationResumen,
                    CarteraId = item.CarteraId,
                    ValorAsegurable = VA
                });
            }
            // RawData holds a List<PolizaViewModel>, which is empty when the page has no rows.
            return new ProcedureResponse()
            {
                RawData = carteras,
                dataBaseState = DataBaseState.OK
            };
        }

        /// <summary>
        /// Applies the same paging and valuation as GetAllPolizas, but over quotes: rows with no
        /// portfolio or whose portfolio is flagged IsAQuote. CountCotizacionesAsync counts with the
        /// same filters.
        /// </summary>
        public async Task<DataBaseResponse> GetAllCotizaciones(int pageNo = 1, int pageSize = 5, string? numPoliza = null, int estatus = 0)
        {
            // Reading i.Cartera.IsAQuote makes EF Core join the portfolio table. A row with
            // CarteraId 0 passes through the first condition, so it does not need a matching
            // portfolio.
            IQueryable<TB_Poliza>? polizas = _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == 0 || i.Cartera.IsAQuote).Include(i => i.AppUser).Include(i => i.Incisos);
            if (estatus == 1)
            {
                polizas = polizas.Where(i => i.IsValid);
            }
            else if (estatus == 2)
            {
                polizas = polizas.Where(i => !i.IsValid);
            }

            if (!string.IsNullOrEmpty(numPoliza))
            {
                polizas = polizas.Where(i => i.NumPoliza.Contains(numPoliza));
            }
            polizas = polizas.OrderByDescending(i => i.PolizaId).Skip(pageNo).Take(pageSize);
            List<PolizaViewModel> carteras = new();
            foreach (TB_Poliza? item in await polizas.ToListAsync())
            {
                double VA = 0;
                // This valuation matches the one in GetAllPolizas, summing only incisos with
                // KeyPair 0.
                if (item.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
                {
                    VA = item.Incisos.Count > 0 ? item.Incisos.Where(i => i.KeyPair == 0).Sum(i => i.INM_VALOR_ASEGURABLE) : 0;
                }
                else
                {
                    VA = item.Incisos.Count > 0 ? item.Incisos.Where(i => i.KeyPair == 0).Sum(i => i.INM_VALOR_ASEGURABLE + i.CONT_VALOR_ASEGURABLE + i.CONSEC_VALOR_ASEGURABLE + i.CONVENIO_VALOR_ASEGURABLE) : 0;
                }
                carteras.Add(new PolizaViewModel()
                {
                    PolizaId = item.PolizaId,
                    NumPoliza = item.NumPoliza,
                    Propietario = item.AppUser.Nombre,
                    TipoPoliza = item.TipoPoliza,
                    Ramo = item.Ramo,
                    FechaInicio = item.FechaInicio,
                    FechaFin = item.FechaFin,
                    IsValid = item.IsValid,
                    ValidationResumen = item.ValidationResumen,
                    CarteraId = item.CarteraId,
                    ValorAsegurable = VA
                });
            }
            return new ProcedureResponse()
            {
                RawData = carteras,
                dataBaseState = DataBaseState.OK
            };
        }

        /// <summary>
        /// Gives the total for GetAllCotizaciones over the same base set and filters. No Include is
        /// used since only a count is needed, and RawData is an int.
        /// </summary>
        public async Task<DataBaseResponse> CountCotizacionesAsync(string? numPoliza = null, int estatus = 0)
        {
            int total = 0;
            IQueryable<TB_Poliza> polizas = _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == 0 || i.Cartera.IsAQuote).AsNoTracking();
            if (estatus == 1)
            {
                polizas = polizas.Where(i => i.IsValid);
            }
            else if (estatus == 2)
            {
                polizas = polizas.Where(i => !i.IsValid);
            }

            if (!string.IsNullOrEmpty(numPoliza))
            {
                polizas = polizas.Where(i => i.NumPoliza.Contains(numPoliza));
            }
            total = await polizas.CountAsync();

            return new ProcedureResponse()
            {
                dataBaseState = DataBaseState.OK,
                RawData = total
            };
        }

        /// <summary>
        /// Gives the total for GetAllPolizas with the same carteraId, numPoliza and estatus,
        /// computed as a single COUNT query with RawData as an int.
        /// </summary>
        public async Task<DataBaseResponse> CountPolizasAsync(int carteraId, string? numPoliza = null, int estatus = 0)
        {
            int total = 0;
            IQueryable<TB_Poliza> polizas = carteraId != 0
                                            ? _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == carteraId).AsNoTracking()
                                            : _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == 0).AsNoTracking();
            if (estatus == 1)
            {
                polizas = polizas.Where(i => i.IsValid);
            }
            else if (estatus == 2)
            {
                polizas = polizas.Where(i => !i.IsValid);
            }

            if (!string.IsNullOrEmpty(numPoliza))
            {
                polizas = polizas.Where(i => i.NumPoliza.Contains(numPoliza));
            }
            total = await polizas.CountAsync();

            return new ProcedureResponse()
            {
                dataBaseState = DataBaseState.OK,
                RawData = total
            };
        }

        /// <summary>
        /// Synchronous form of CountPolizasAsync, which blocks the calling thread while the query
        /// runs. Its single Where on CarteraId covers carteraId 0 the same way the async method's
        /// two branches do.
        /// </summary>
        public DataBaseResponse CountPolizas(int carteraId, string? numPoliza = null, int estatus = 0)
        {
            int total = 0;
            var polizas = _applicationDbContext.TB_Poliza.Where(i => i.CarteraId == carteraId).AsNoTracking();
            if (estatus == 1)
            {
                polizas = polizas.Where(i => i.IsValid);
            }
            else if (estatus == 2)
            {
                polizas = polizas.Where(i => !i.IsValid);
            }

            if (!string.IsNullOrEmpty(numPoliza))
            {
                polizas = polizas.Where(i => i.NumPoliza.Contains(numPoliza));
            }
            total = polizas.Select(i => i.PolizaId).Count();

            return new ProcedureResponse()
            {
                dataBaseState = DataBaseState.OK,
                RawData = total
            };
        }

        /// <summary>
        /// Sums the four *_VALOR_ASEGURABLE columns over incisos with KeyPair 0. A carteraId or
        /// polizaId of 0 drops that filter, so (0, 0) totals every such inciso in the table and (5,
        /// 0) totals portfolio 5. RawData is a double.
        /// </summary>
        public async Task<DataBaseResponse> ValorAsegurablePolizaAsync(int carteraId, int polizaId)
        {
            double total = 0;
            var incisos = _applicationDbContext.TB_Inciso.Where(i => i.KeyPair == 0).Include(i => i.Poliza).AsNoTracking();
            if (carteraId != 0)
                incisos = incisos.Where(i => i.Poliza.CarteraId == carteraId);

            if (polizaId != 0)
                incisos = incisos.Where(i => i.PolizaId == polizaId);

            total = await incisos.SumAsync(i => i.INM_VALOR_ASEGURABLE + i.CONT_VALOR_ASEGURABLE + i.CONSEC_VALOR_ASEGURABLE + i.CONVENIO_VALOR_ASEGURABLE);

            return new ProcedureResponse()
            {
                RawData = total,
                dataBaseState = DataBaseState.OK,
            };
        }

        /// <summary>
        /// Synchronous variant with one difference: the KeyPair == 0 restriction applies only when
        /// the configured REGION contains 52, and otherwise paired incisos are summed as well.
        /// </summary>
        public DataBaseResponse ValorAsegurablePoliza(int carteraId, int polizaId)
        {
            double total = 0;
            IQueryable<TB_Inciso> incisos = _applicationDbContext.TB_Inciso.Include(i => i.Poliza);
            if (carteraId != 0)
                incisos = incisos.Where(i => i.Poliza.CarteraId == carteraId);

            if (polizaId != 0)
                incisos = incisos.Where(i => i.PolizaId == polizaId);

            if (ConfigManager.GetConfig().REGION.Contains(52))
            {
                incisos = incisos.Where(i => i.KeyPair == 0);
            }

            total = incisos.Sum(i => i.INM_VALOR_ASEGURABLE + i.CONT_VALOR_ASEGURABLE + i.CONSEC_VALOR_ASEGURABLE + i.CONVENIO_VALOR_ASEGURABLE);

            return new ProcedureResponse()
            {
                RawData = total,
                dataBaseState = DataBaseState.OK,
            };
        }

        /// <summary>
        /// Counts the incisos of policies in carteraId. SISMO or HIDRO restricts the count to that
        /// RAMO, and any other value, including the RAMO.NA default, counts them all.
        /// </summary>
        public async Task<DataBaseResponse> TotalIncisosAsync(int carteraId, int polizaId, RAMO ramo = RAMO.NA)
        {
            int total = 0;
            switch (ramo)
            {
                case RAMO.SISMO:
                    // Filtering on i.Poliza.CarteraId makes EF Core join TB_Poliza. Selecting Id
                    // before CountAsync gives the same number as counting whole rows.
                    total = await _applicationDbContext.TB_Inciso.Include(i => i.Poliza).AsNoTracking().Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.SISMO).Select(i => i.Id).CountAsync();
                    break;
                case RAMO.HIDRO:
                    total = await _applicationDbContext.TB_Inciso.Include(i => i.Poliza).AsNoTracking().Where(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO).Select(i => i.Id).CountAsync();
                    break;
                default:
                    total = await _applicationDbContext.TB_Inciso.Include(i => i.Poliza).AsNoTracking().Where(i => i.Poliza.CarteraId == carteraId).Select(i => i.Id).CountAsync();
                    break;
            }
            return new ProcedureResponse()
            {
                RawData = total,
                dataBaseState = DataBaseState.OK,
            };
        }

        /// <summary>
        /// Synchronous counterpart with the same three cases, built on one shared query and counted
        /// with a predicate per case.
        /// </summary>
        public DataBaseResponse TotalIncisos(int carteraId, int polizaId, RAMO ramo = RAMO.NA)
        {
            int total = 0;
            var incisos = _applicationDbContext.TB_Inciso.Include(i => i.Poliza).AsNoTracking();
            switch (ramo)
            {
                case RAMO.SISMO:
                    total = incisos.Count(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.SISMO);
                    break;
                case RAMO.HIDRO:
                    total = incisos.Count(i => i.Poliza.CarteraId == carteraId && i.RAMO == RAMO.HIDRO);
                    break;
                default:
                    total = incisos.Count(i => i.Poliza.CarteraId == carteraId);
                    break;
            }
            return new ProcedureResponse()
            {
                RawData = total,
                dataBaseState = DataBaseState.OK,
            };
        }

        /// <summary>
        /// Finds a policy inside a portfolio flagged IsAQuote, so a regular portfolio id gives
        /// NOT_EXIST even if that portfolio holds policies. The result is tracked and comes with
        /// its portfolio, capas and incisos. If the portfolio holds several policies, the first one
        /// the database returns is used.
        /// </summary>
        public async Task<DataBaseResponse> GetPolizaFromQuote(int carteraId)
        {
            TB_Poliza? poliza = await _applicationDbContext.TB_Poliza
                .Include(i => i.Cartera)
                .Include(i => i.Capas)
                .Include(i => i.Incisos)
                .FirstOrDefaultAsync(i => i.CarteraId == carteraId && i.Cartera.IsAQuote);

            return poliza == null
                ? new DataBaseResponse
                {
                    dataBaseState = DataBaseState.NOT_EXIST
                }
                : new DataBaseResponse
                {
                    dataBaseState = DataBaseState.OK,
                    RawData = poliza
                };
        }
    }
}
