/*
 * Validates insurance portfolios (carteras) and single policies (pólizas), and records each result
 * in the policy's IsValid flag through the Entity Framework context inherited from BaseService.
 * ValidaCartera walks every policy of a portfolio with one validator chosen by GetValidador, marks
 * failing policies invalid and saves once at the end. The four single-policy methods each build
 * their own validator and run policy checks, then inciso checks, then layer (capa) checks where
 * they apply. They collect every message in the validator's fields list and return it in a
 * DataBaseResponse. Collective policies (AGRUPADA, SEMIAGRUPADA) get extra layer rules: layers are
 * sorted by LimiteMaximo, the smallest is the deductible for AGRUPADA, and percentages and limits
 * must stay in range and within the summed insurable value.
 */
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Core.Validator;
using NorroRo.Database.Models.Entity;

namespace NorroRo.Core.Services;

/// <summary>
/// Keeps no per-call state in fields: each validation method creates its own validator, so error
/// lists are never shared between two calls of this service.
/// </summary>
public class ValidacionService : BaseService
{
    private readonly ILogger _logger;

    /// <summary>
    /// The context goes to BaseService, which provides the _applicationDbContext used by every
    /// method here and handed to each validator it creates.
    /// </summary>
    public ValidacionService(ILogger logger, Database.Models.ApplicationDbContext applicationDbContext)
        : base(applicationDbContext)
    {
        _logger = logger;
    }

    /// <summary>
    /// Reads cartera.Polizas and each policy's Incisos and Capas directly, so they must already be
    /// loaded; a policy whose Incisos is null is simply treated as having none and marked invalid.
    /// This method only ever sets IsValid to false, so policies that pass every check keep whatever
    /// flag they had. No mark is written until the single SaveChangesAsync at the end.
    /// </summary>
    public async Task ValidaCartera(TB_Cartera cartera, IHubService? noticationService = null)
    {

        // The notification service is optional; without it no progress messages are sent and the
        // counter below is never advanced.
        if (noticationService != null)
            noticationService.SendNotification("Se inicializa la validación de la pólizas insertadas.");

        // One validator serves the whole portfolio, so its error list must be emptied after each
        // policy, and every exit path below calls ResetErrors before moving on. An unknown
        // TipoCartera throws ArgumentException before any policy is touched.
        IValidador validador = GetValidador(cartera.TipoCartera);

        // Validación
        double total_poliza = cartera.Polizas.Count;
        // Starts at 1 so the counter names the policy about to be validated, not the number
        // already done.
        int actual = 1;
        double percentage = 0.0;
        foreach (TB_Poliza poliza in cartera.Polizas)
        {
            if (noticationService != null)

            {
                // total_poliza is a double, so this is not integer division. Example: with 2,500
                // policies, the 1,000th iteration gives (1000 / 2500) * 100 = 40, shown truncated
                // as 40%.
                percentage = (actual / total_poliza) * 100.0;
                // Only every 1,000th policy sends a message. With 2,500 policies, messages go out
                // at 1,000 and 2,000 only, and a portfolio of fewer than 1,000 policies reports no
                // progress here.
                if (actual % 1000 == 0)
                    noticationService.SendNotification($"Validando cartera {actual.ToString("N0")} de {total_poliza.ToString("N0")} ({Math.Truncate(percentage)}%)");

                actual++;
            }
            // Valdación de póliza
            validador.ValidaPoliza(poliza);

            // Validación de Incisos
            if (poliza.Incisos == null || poliza.Incisos.Count == 0)
            {
                // A policy without incisos is invalid whatever ValidaPoliza found. Its errors are
                // discarded so they do not carry over into the next policy's count.
                validador.ResetErrors();
                poliza.IsValid = false;
                // Setting the state to Modified marks every property of the entity for update, not
                // just IsValid, when SaveChangesAsync runs.
                _applicationDbContext.Entry(poliza).State = EntityState.Modified;

            }
            else
            {
                // Se aplican validaciones
                foreach (TB_Inciso inciso in poliza.Incisos)
                {
                    // Si existe al menos un error se detiene la validación
                    if (validador.CountErrors() > 0)
                        break;
                    // Financieross
                    validador.ValidaFinancieros(poliza, inciso);
                    // Localizacion
                    validador.ValidaLocalizacion(inciso);
                    // Estructura
                    validador.ValidaEstructura(inciso);
                }

                // Si existe al menos un error se continua a la siguiente póliza
                if (validador.CountErrors() > 0)
                {
                    // Errors from ValidaPoliza count here too. When it reports any, the inciso
                    // loop stops before its first inciso and the policy lands in this branch
                    // without its incisos being validated.
                    validador.ResetErrors();
                    poliza.IsValid = false;
                    _applicationDbContext.Entry(poliza).State = EntityState.Modified;
                    continue;
                }

                // Póliza colectiva
                if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA || poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)
                {
                    // No existen capas en póliza colectiva
                    if (poliza.Capas == null || poliza.Capas.Count == 0 || poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && poliza.Capas.Count == 1)
                    {
                        // A collective policy needs at least one layer to be valid, and AGRUPADA
                        // two, because its first layer is the deductible.
                        validador.ResetErrors();
                        poliza.IsValid = false;
                        _applicationDbContext.Entry(poliza).State = EntityState.Modified;
                        continue;
                    }

                    // Se reordena en orden creciente respecto al Límite Máximo
                    List<TB_Capa> capas = poliza.Capas.OrderBy(x => x.LimiteMaximo).ToList();
                    // After sorting ascending by LimiteMaximo, the first layer is the one with the
                    // smallest limit. For AGRUPADA that layer is taken as the
                    // deductible.
                    TB_Capa capa1 = capas.First();
                    TIPO_POLIZA tipo = poliza.TipoPoliza;
                    // Summed over all incisos of the policy. Example: two incisos with components
                    // 100+50+0+0 and 200+0+25+25 give 400. Every layer limit below, the AGRUPADA
                    // deductible included, is compared with this total.
                    double ValorAsegurable = poliza.Incisos.Sum(y => y.INM_VALOR_ASEGURABLE
                                                                + y.CONT_VALOR_ASEGURABLE
                                                                + y.CONSEC_VALOR_ASEGURABLE
                                                                + y.CONVENIO_VALOR_ASEGURABLE);
                    // Stays 0 for SEMIAGRUPADA. Its first layer is then only
                    // compared against 0 in the deductible check, but that check only runs for
                    // AGRUPADA.
                    double deducible = 0;
                    // For AGRUPADA the smallest layer is checked on its own, used as the
                    // deductible and then taken out of the list, so the loop below sees only
                    // coverage layers; for SEMIAGRUPADA every layer stays in the list.
                    if (tipo == TIPO_POLIZA.AGRUPADA)
                    {
                        // An AGRUPADA deductible layer without a number fails the policy before
                        // its limit is even looked at.
                        if (String.IsNullOrEmpty(capa1.NumeroCapa))
                        {
                            validador.ResetErrors();
                            poliza.IsValid = false;
                            _applicationDbContext.Entry(poliza).State = EntityState.Modified;
                            continue;
                        }

                        // A null LimiteMaximo makes this lifted comparison false, so a deductible
                        // layer without a limit passes this check.
                        if (capa1.LimiteMaximo > ValorAsegurable)
                        {
                            validador.ResetErrors();
                            poliza.IsValid = false;
                            _applicationDbContext.Entry(poliza).State = EntityState.Modified;
                            continue;
                        }

                        // Se extrae la primera capa si es de tipo colectiva. A layer without a
                        // limit sorts first and counts as a deductible of 0, as on import.
                        deducible = capa1.LimiteMaximo ?? 0;
                        // Removing it shifts the remaining layers down, so capas[0] in the loop
                        // below is the second-smallest layer of the original list.
                        capas.Remove(capa1);
                    }

                    // Validación de los campos de Capas
                    for (int i = 0; i < capas.Count; i++)
                    {
                        // Every failing check in this loop marks the policy invalid and breaks
                        // out, so at most one layer problem is acted on per policy. The
                        // ResetErrors after the loop then runs as well.
                        TB_Capa capa = capas[i];

                        // The policy number is tested inside the layer loop, so an empty NumPoliza
                        // fails the policy at the first layer visited.
                        if (String.IsNullOrEmpty(poliza.NumPoliza))
                        {
                            validador.ResetErrors();
                            poliza.IsValid = false;
                            _applicationDbContext.Entry(poliza).State = EntityState.Modified;
                            break;
                        }

                        // Each layer, the deductible excepted, needs its own number; the
                        // deductible's number was already tested above.
                        if (String.IsNullOrEmpty(capa.NumeroCapa))
                        {
                            validador.ResetErrors();
                            poliza.IsValid = false;
                            _applicationDbContext.Entry(poliza).State = EntityState.Modified;
                            break;
                        }

                        // Coinsurance is required only for AGRUPADA, as a percentage
                        // from 0 to 100 inclusive.
                        if (tipo == TIPO_POLIZA.AGRUPADA)
                        {
                            // The null test must come first: with a null Coaseguro both range
                            // comparisons below are false and the layer would pass.
                            if (capa.Coaseguro == null)
                            {
                                validador.ResetErrors();
                                poliza.IsValid = false;
                                _applicationDbContext.Entry(poliza).State = EntityState.Modified;
                                break;
                            }

                            if (capa.Coaseguro < 0 || capa.Coaseguro > 100)
                            {
                                validador.ResetErrors();
                                poliza.IsValid = false;
                                _applicationDbContext.Entry(poliza).State = EntityState.Modified;
                                break;
                            }
                        }

                        // Retention is required for both collective types, unlike coinsurance. The
                        // null test comes first for the same reason as with Coaseguro: a null
                        // value passes both range comparisons.
                        if (capa.Retencion == null)
                        {
                            validador.ResetErrors();
                            poliza.IsValid = false;
                            _applicationDbContext.Entry(poliza).State = EntityState.Modified;
                            break;
                        }

                        if (capa.Retencion < 0 || capa.Retencion > 100)
                        {
                            validador.ResetErrors();
                            poliza.IsValid = false;
                            _applicationDbContext.Entry(poliza).State = EntityState.Modified;
                            break;
                        }

                        // La primera capa del tipo colectiva se compara con el deducible.
                        if (i == 0 && tipo == TIPO_POLIZA.AGRUPADA)
                        {
                            // Example: a deductible of 1,000 and a first layer limit of 1,000
                            // fail, because equal is not allowed, while 1,001 passes. A null limit
                            // makes the comparison false and passes.
                            if (capa.LimiteMaximo <= deducible)
                            {
                                validador.ResetErrors();
                                poliza.IsValid = false;
                                _applicationDbContext.Entry(poliza).State = EntityState.Modified;
                                break;
                            }
                        }

                        // Si no es la última, se comparan los Límite Máximo
                        if (i < capas.Count - 1)
                        {
                            if (capa.LimiteMaximo > capas[i + 1].LimiteMaximo)
                            {
                                validador.ResetErrors();
                                poliza.IsValid = false;
                                _applicationDbContext.Entry(poliza).State = EntityState.Modified;
                                break;
                            }
                        }

                        // A layer limit equal to the summed insurable value passes; only a
                        // strictly larger one fails.
                        if (capa.LimiteMaximo > ValorAsegurable)
                        {
                            validador.ResetErrors();
                            poliza.IsValid = false;
                            _applicationDbContext.Entry(poliza).State = EntityState.Modified;
                            break;
                        }
                    }
                }

                // Se limpian los errores encontrados en la validación del assembly.
                validador.ResetErrors();
            }
        }

        // Writes every IsValid = false mark made above in one save.
        await _applicationDbContext.SaveChangesAsync();
    }

    /// <summary>
    /// Maps the portfolio type to its validator, each built on the same database context. Any value
    /// outside the four listed cases throws ArgumentException, so ValidaCartera never starts on an
    /// unknown type.
    /// </summary>
    private IValidador GetValidador(TIPO_CARTERA tipo_cartera)
    {
        switch (tipo_cartera)
        {
            case TIPO_CARTERA.ACTUALIZADA:
                return new AValidador(_applicationDbContext);
            case TIPO_CARTERA.REGULATORIA:
                return new RValidador(_applicationDbContext);
            case TIPO_CARTERA.CUMULOS:
                return new CValidador(_applicationDbContext);
            case TIPO_CARTERA.RNV:
                return new RNVValidador(_applicationDbContext);
            default:
                {
                    throw new ArgumentException("El tipo de cartera no es válido.");
                }
        }
    }

    /// <summary>
    /// En un sola póliza (Colectiva o Individual), Misma lógica que <seealso cref="ValidaCartera" /> con una sola póliza
    /// </summary>
    /// <param name="poliza"><seealso cref="TB_Poliza" /> a Evaluar</param>
    /// <param name="cotizacion">Flag que se utiliza para inspeccionar las reservas de la cotización en caso de ser necesario</param>
    /// <returns>Si la póliza es validada correctamente</returns>
    public async Task<DataBaseResponse> ValidaPolizaActualizada(TB_Poliza poliza, bool cotizacion = false)
    {
        // Only changes the wording of messages: "Cotización" for quotes and "Póliza" otherwise,
        // lower- or upper-cased where it is inserted.
        var TipoPoliza = cotizacion ? "Cotización" : "Póliza";
        // A new validator per call, so its fields list holds only this policy's messages.
        // ValidaPoliza's findings stay in the list and are returned with every later error
        // response, including NOT_INCISOS.
        var validadorRetail = new AValidador(_applicationDbContext);
        validadorRetail.ValidaPoliza(poliza);

        if (poliza.Incisos == null || poliza.Incisos.Count == 0)
        {
            // The passed object is not marked directly. The row is reloaded by PolizaId through
            // the context and that entity is updated, and FirstAsync throws if no row has that id.
            // Each exit path below repeats this reload, mark and save.
            TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
            poliza_.IsValid = false;
            _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
            await _applicationDbContext.SaveChangesAsync();

            // Returns before any inciso or layer check, with NOT_INCISOS so callers can tell this
            // case apart from ordinary validation errors.
            return new DataBaseResponse() { dataBaseState = DataBaseState.NOT_INCISOS, Mensaje = $"La {TipoPoliza.ToLower()} no tiene Incisos.", RawData = validadorRetail.fields };
        }

        // En caso de cotizaciones que incluyen incisos fuera de reserva
        if (cotizacion && poliza.Incisos.Count(i => (i.RESERVA ?? 0) == 3 || (i.RESERVA ?? 0) == 0) == 0)
        {
            // Only for quotes: at least one inciso must have RESERVA 0 or 3, and a null RESERVA
            // counts as 0. Example: incisos with RESERVA 1 and 2 give a count of 0 and end here,
            // while adding one with a null RESERVA lets validation go on.
            TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
            poliza_.IsValid = false;
            _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
            await _applicationDbContext.SaveChangesAsync();

            return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR, Mensaje = "No existen incisos a evaluar. Coloque algún inciso fuera de reserva.", RawData = validadorRetail.fields };
        }

        foreach (TB_Inciso inciso in poliza.Incisos)
        {
            // Suprime la lista de errores en caso de que se exceda
            if (validadorRetail.fields.Count > 100)
            {
                // The limit is checked before each inciso, so the list can pass 100 before the
                // loop stops. Example: at 4 errors per inciso the list holds 100 after 25 incisos,
                // which is not over 100, so the 26th runs (104). The 27th then adds this INFO
                // entry and stops, leaving 105 entries.
                validadorRetail.fields.Add(new FieldValidator("-", "Existen más errores de los que se pueden mostrar. Por favor, de revisar la estructura completa", RVALIDACION.INFO));
                break;
            }
            // Unlike ValidaCartera, errors never stop this loop early. Every inciso up to the cap
            // is checked and all messages come back together.
            validadorRetail.ValidaFinancieros(poliza, inciso);
            validadorRetail.ValidaLocalizacion(inciso);
            validadorRetail.ValidaEstructura(inciso);
        }

        // Cuando existen errores al validar la estructura
        if (validadorRetail.fields.Count > 0)
        {
            // Any collected entry makes the policy invalid and skips the layer checks,
            // ValidaPoliza's own messages included.
            TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
            poliza_.IsValid = false;
            _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
            await _applicationDbContext.SaveChangesAsync();

            return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR, Mensaje = $"Se encontraron diversos errores.", RawData = validadorRetail.fields };
        }

        // Comprobación de capas en pólizas colectivas
        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA || poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)
        {
            // AGRUPADA needs at least two layers, because the first is taken as the
            // deductible and at least one coverage layer must remain. The VALIDATION_CAPAS_ERROR response
            // carries no error list.
            if (poliza.Capas == null || poliza.Capas.Count == 0 || poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && poliza.Capas.Count == 1)
            {
                TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
                poliza_.IsValid = false;
                _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
                await _applicationDbContext.SaveChangesAsync();

                return new DataBaseResponse() { dataBaseState = DataBaseState.VALIDATION_CAPAS_ERROR, Mensaje = $"No existen capas para la {TipoPoliza.ToLower()} colectiva.", };
            }
            else
            {
                // Se reordena en orden creciente respecto al Límite Máximo
                List<TB_Capa> capas = poliza.Capas.OrderBy(i => i.LimiteMaximo).ToList();
                // Same ordering rule as in ValidaCartera: the smallest limit comes first and is
                // the deductible for AGRUPADA.
                TB_Capa capa1 = capas.First();
                TIPO_POLIZA tipo = poliza.TipoPoliza;
                double ValorAsegurable = poliza.Incisos.Sum(i => i.INM_VALOR_ASEGURABLE
                                                            + i.CONT_VALOR_ASEGURABLE
                                                            + i.CONSEC_VALOR_ASEGURABLE
                                                            + i.CONVENIO_VALOR_ASEGURABLE);

                // Stays 0 for SEMIAGRUPADA. It also stays 0 for AGRUPADA when the first layer
                // exceeds ValorAsegurable, because the else below is then skipped, and the next
                // layer is then only compared against 0.
                double deducible = 0;
                // Primer capa de tipo colectiva
                if (tipo == TIPO_POLIZA.AGRUPADA)
                {
                    // Failures are added to fields and checking goes on, unlike ValidaCartera,
                    // which stops at the first failure. One response can therefore list several
                    // layer problems.
                    if (String.IsNullOrEmpty(capa1.NumeroCapa)) validadorRetail.fields.Add(new FieldValidator("NumeroCapa", $"El campo se encuentra vacío, {TipoPoliza.ToUpper()} {capa1.NumeroCapa}.", RVALIDACION.ERROR));
                    if (capa1.LimiteMaximo > ValorAsegurable) { validadorRetail.fields.Add(new FieldValidator("Capa0", $"El deducible no puede ser mayor al Valor Asegurable de la {TipoPoliza.ToUpper()}.", RVALIDACION.ERROR)); }
                    else deducible = capa1.LimiteMaximo ?? 0;
                    // The first layer is removed even when it failed a check above, so the loop
                    // still starts at the second-smallest layer.
                    capas.Remove(capa1);
                }

                // Validación de las demas capas
                for (int i = 0; i < capas.Count; i++)
                {
                    TB_Capa capa = capas[i];

                    // The policy-level NumPoliza test sits inside the loop, so an empty number
                    // adds one identical entry for each remaining layer.
                    if (String.IsNullOrEmpty(poliza.NumPoliza)) validadorRetail.fields.Add(new FieldValidator("NumeroPoliza", "El campo se encuentra vacío.", RVALIDACION.ERROR));
                    if (String.IsNullOrEmpty(capa.NumeroCapa)) validadorRetail.fields.Add(new FieldValidator("NumeroCapa", $"El campo se encuentra vacío, {TipoPoliza.ToUpper()} {poliza.NumPoliza}.", RVALIDACION.ERROR));

                    if (tipo == TIPO_POLIZA.AGRUPADA)
                    {
                        // Because of the else-if, an empty coinsurance reports only the
                        // missing-value message and never a range message as well; 0 and 100 both
                        // pass the range.
                        if (capa.Coaseguro == null) validadorRetail.fields.Add(new FieldValidator("Coaseguro", $"El campo Coaseguro se encuentra vacío, {TipoPoliza.ToUpper()} {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                        else if (capa.Coaseguro < 0 || capa.Coaseguro > 100) validadorRetail.fields.Add(new FieldValidator("Coaseguro", $"El valor del campo Coaseguro no puede ser menor a 0 o mayor a 100, Póliza {poliza.NumPoliza},Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                    }

                    if (capa.Retencion == null) validadorRetail.fields.Add(new FieldValidator("Retencion", $"El campo Retencion se encuentra vacío, {TipoPoliza.ToUpper()} {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                    else if (capa.Retencion < 0 || capa.Retencion > 100) validadorRetail.fields.Add(new FieldValidator("Retencion", $"El valor del campo Retencion no puede ser menor a 0 o mayor a 100, {TipoPoliza.ToUpper()} {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));

                    // Only index 0, the first coverage layer after the deductible was removed, is
                    // compared with it. Example: a deductible of 500 and a layer limit of 500 add
                    // an error.
                    if (i == 0 && tipo == TIPO_POLIZA.AGRUPADA)
                        if (capa.LimiteMaximo <= deducible) validadorRetail.fields.Add(new FieldValidator("LimiteMaximo", $"El Límite Máximo de la capa no puede ser igual o menor al deducible, {TipoPoliza.ToUpper()} {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));

                    if (i < capas.Count - 1)
                        if (capa.LimiteMaximo > capas[i + 1].LimiteMaximo) validadorRetail.fields.Add(new FieldValidator("LimiteMaximo", $"El Límite Máximo de la capa no puede ser mayor al Limite Máximo de la siguiente capa., {TipoPoliza.ToUpper()} {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));

                    // Also applies to SEMIAGRUPADA layers, which kept their smallest layer in the
                    // list.
                    if (capa.LimiteMaximo > ValorAsegurable) validadorRetail.fields.Add(new FieldValidator("LimiteMaximo", $"El Límite Máximo de la capa no puede ser mayor al Valor Asegurable de la {TipoPoliza.ToUpper()}, {TipoPoliza.ToUpper()} {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                }

                // Only layer errors can be present here, since any earlier entry already caused a
                // return. The response carries every layer problem found.
                if (validadorRetail.fields.Count > 0)
                {
                    TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
                    poliza_.IsValid = false;
                    _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
                    await _applicationDbContext.SaveChangesAsync();

                    return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR, Mensaje = $"Se encontraron diversos errores.", RawData = validadorRetail.fields };
                }
            }
        }

        // Cuando la validación es correcta
        TB_Poliza poliza__ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
        // Reached by individual policies once the structural checks pass, and by collective ones
        // once the layer checks also pass. This is the only path that sets IsValid to true.
        poliza__.IsValid = true;
        _applicationDbContext.Entry(poliza__).State = EntityState.Modified;

        // A save that reports no affected rows is returned as ERROR, even though all
        // checks passed.
        return await _applicationDbContext.SaveChangesAsync() <= 0 ? new DataBaseResponse() { dataBaseState = DataBaseState.ERROR } : new DataBaseResponse() { dataBaseState = DataBaseState.OK };
    }


    /// <summary>
    /// En un sola póliza (Colectiva o Individual) que pertenece a un cúmulo, Misma lógica que <seealso cref="ValidaCartera" /> con una sola póliza
    /// </summary>
    /// <param name="poliza"><seealso cref="TB_Poliza" /> a Evaluar</param>
    /// <returns>Si la póliza es validada correctamente</returns>
    public async Task<DataBaseResponse> ValidaPolizaCumulo(TB_Poliza poliza)
    {
        // Used only in the missing-layers message; the other layer messages say "Póliza".
        var TipoPoliza = "Cúmulo";

        // Same flow as ValidaPolizaActualizada but with the cúmulo validator. There is no quote
        // flag, no RESERVA check and no ValidaLocalizacion call per inciso.
        var validadorCumulos = new CValidador(_applicationDbContext);
        validadorCumulos.ValidaPoliza(poliza);

        if (poliza.Incisos == null || poliza.Incisos.Count == 0)
        {
            TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
            poliza_.IsValid = false;
            _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
            await _applicationDbContext.SaveChangesAsync();

            return new DataBaseResponse() { dataBaseState = DataBaseState.NOT_INCISOS, Mensaje = $"La póliza no tiene Incisos.", RawData = validadorCumulos.fields };
        }

        foreach (TB_Inciso inciso in poliza.Incisos)
        {
            // Suprime la lista de errores en caso de que se exceda
            if (validadorCumulos.fields.Count > 100)
            {
                // Same cap as in ValidaPolizaActualizada: it is checked before each inciso, so the
                // list may run past 100 entries before this INFO entry is added.
                validadorCumulos.fields.Add(new FieldValidator("-", "Existen más errores de los que se pueden mostrar. Por favor, de revisar la estructura completa", RVALIDACION.INFO));
                break;
            }
            // Only financial and structural checks run for each inciso here, and errors do not
            // stop the loop before the cap.
            validadorCumulos.ValidaFinancieros(poliza, inciso);
            validadorCumulos.ValidaEstructura(inciso);
        }

        // Cuando existen errores al validar la estructura
        if (validadorCumulos.fields.Count > 0)
        {
            // Any collected entry, ValidaPoliza's included, marks the policy invalid and skips the
            // layer checks.
            TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
            poliza_.IsValid = false;
            _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
            await _applicationDbContext.SaveChangesAsync();

            return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR, Mensaje = $"Se encontraron diversos errores.", RawData = validadorCumulos.fields };
        }

        // Comprobación de capas en pólizas colectivas
        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA || poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)
        {
            // No existen capas en cúmulo
            if (poliza.Capas == null || poliza.Capas.Count == 0 || poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && poliza.Capas.Count == 1)
            {
                TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
                poliza_.IsValid = false;
                _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
                await _applicationDbContext.SaveChangesAsync();

                return new DataBaseResponse() { dataBaseState = DataBaseState.VALIDATION_CAPAS_ERROR, Mensaje = $"No existen capas para la {TipoPoliza} colectiva.", };
            }
            else
            {
                // Se reordena en orden creciente respecto al Límite Máximo
                List<TB_Capa> capas = poliza.Capas.OrderBy(i => i.LimiteMaximo).ToList();
                TB_Capa capa1 = capas.First();
                TIPO_POLIZA tipo = poliza.TipoPoliza;
                double ValorAsegurable = poliza.Incisos.Sum(i => i.INM_VALOR_ASEGURABLE
                                                            + i.CONT_VALOR_ASEGURABLE
                                                            + i.CONSEC_VALOR_ASEGURABLE
                                                            + i.CONVENIO_VALOR_ASEGURABLE);

                // Stays 0 when the first AGRUPADA layer exceeds ValorAsegurable, so the first
                // remaining layer then only has to be above 0.
                double deducible = 0;
                // Primer capa de tipo colectiva
                if (tipo == TIPO_POLIZA.AGRUPADA)
                {
                    // Failures are collected rather than stopping the checks, so several layer
                    // messages can come back in one response.
                    if (string.IsNullOrEmpty(capa1.NumeroCapa)) validadorCumulos.fields.Add(new FieldValidator("NumeroCapa", $"El campo se encuentra vacío, Póliza {capa1.NumeroCapa}.", RVALIDACION.ERROR));
                    if (capa1.LimiteMaximo > ValorAsegurable) { validadorCumulos.fields.Add(new FieldValidator("Capa0", "El deducible no puede ser mayor al Valor Asegurable de la Póliza.", RVALIDACION.ERROR)); }
                    else deducible = capa1.LimiteMaximo ?? 0;
                    // Removed whether or not it passed, so index 0 below is always the first
                    // coverage layer.
                    capas.Remove(capa1);
                }

                // Validación de las demas capas
                for (int i = 0; i < capas.Count; i++)
                {
                    TB_Capa capa = capas[i];

                    if (string.IsNullOrEmpty(poliza.NumPoliza)) validadorCumulos.fields.Add(new FieldValidator("NumeroPoliza", "El campo se encuentra vacío.", RVALIDACION.ERROR));
                    if (string.IsNullOrEmpty(capa.NumeroCapa)) validadorCumulos.fields.Add(new FieldValidator("NumeroCapa", $"El campo se encuentra vacío, Póliza {poliza.NumPoliza}.", RVALIDACION.ERROR));

                    if (tipo == TIPO_POLIZA.AGRUPADA)
                    {
                        if (capa.Coaseguro == null) validadorCumulos.fields.Add(new FieldValidator("Coaseguro", $"El campo Coaseguro se encuentra vacío, Póliza {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                        else if (capa.Coaseguro < 0 || capa.Coaseguro > 100) validadorCumulos.fields.Add(new FieldValidator("Coaseguro", $"El valor del campo Coaseguro no puede ser menor a 0 o mayor a 100, Póliza {poliza.NumPoliza},Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                    }

                    if (capa.Retencion == null) validadorCumulos.fields.Add(new FieldValidator("Retencion", $"El campo Retencion se encuentra vacío, Póliza {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                    else if (capa.Retencion < 0 || capa.Retencion > 100) validadorCumulos.fields.Add(new FieldValidator("Retencion", $"El valor del campo Retencion no puede ser menor a 0 o mayor a 100, Póliza {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));

                    if (i == 0 && tipo == TIPO_POLIZA.AGRUPADA)
                        if (capa.LimiteMaximo <= deducible) validadorCumulos.fields.Add(new FieldValidator("LimiteMaximo", $"El Límite Máximo de la capa no puede ser igual o menor al deducible, Póliza {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));

                    if (i < capas.Count - 1)
                        if (capa.LimiteMaximo > capas[i + 1].LimiteMaximo) validadorCumulos.fields.Add(new FieldValidator("LimiteMaximo", $"El Límite Máximo de la capa no puede ser mayor al Limite Máximo de la siguiente capa., Póliza Póliza {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));

                    if (capa.LimiteMaximo > ValorAsegurable) validadorCumulos.fields.Add(new FieldValidator("LimiteMaximo", $"El Límite Máximo de la capa no puede ser mayor al Valor Asegurable de la Póliza, Póliza Póliza {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                }

                // Only layer errors can be present here, since structural errors already caused a
                // return earlier.
                if (validadorCumulos.fields.Count > 0)
                {
                    TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
                    poliza_.IsValid = false;
                    _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
                    await _applicationDbContext.SaveChangesAsync();

                    return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR, Mensaje = $"Se encontraron diversos errores.", RawData = validadorCumulos.fields };
                }
                
            }
        }

        // The only path that marks the cúmulo policy valid. As in ValidaPolizaActualizada, a save
        // with no affected rows comes back as ERROR.
        TB_Poliza poliza__ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
        poliza__.IsValid = true;
        _applicationDbContext.Entry(poliza__).State = EntityState.Modified;
        return await _applicationDbContext.SaveChangesAsync() <= 0 ? new DataBaseResponse() { dataBaseState = DataBaseState.ERROR } : new DataBaseResponse() { dataBaseState = DataBaseState.OK };
    }

    /// <summary>
    /// Validates one policy with the RNV validator: ValidaPoliza, then financial and structural
    /// checks per inciso under the same 100-entry cap. There are no layer checks, so collective RNV
    /// policies are judged like individual ones, and no RESERVA rule applies.
    /// </summary>
    public async Task<DataBaseResponse> ValidaPolizaRNV(TB_Poliza poliza)
    {
        var validadorRNV = new RNVValidador(_applicationDbContext);
        validadorRNV.ValidaPoliza(poliza);

        if (poliza.Incisos == null || poliza.Incisos.Count == 0)
        {
            TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
            poliza_.IsValid = false;
            _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
            await _applicationDbContext.SaveChangesAsync();

            // ValidaPoliza's messages are returned with the NOT_INCISOS response.
            return new DataBaseResponse() { dataBaseState = DataBaseState.NOT_INCISOS, Mensaje = $"La póliza no tiene Incisos.", RawData = validadorRNV.fields };
        }

        foreach (TB_Inciso inciso in poliza.Incisos)
        {
            // Suprime la lista de errores en caso de que se exceda
            if (validadorRNV.fields.Count > 100)
            {
                // Same pre-check cap as the other single-policy methods; the list can exceed 100
                // entries before this entry is added.
                validadorRNV.fields.Add(new FieldValidator("-", "Existen más errores de los que se pueden mostrar. Por favor, de revisar la estructura completa", RVALIDACION.INFO));
                break;
            }
            validadorRNV.ValidaFinancieros(poliza, inciso);
            validadorRNV.ValidaEstructura(inciso);
        }

        // Cuando existen errores al validar la estructura
        if (validadorRNV.fields.Count > 0)
        {
            // Any collected entry marks the policy invalid and is returned in RawData.
            TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
            poliza_.IsValid = false;
            _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
            await _applicationDbContext.SaveChangesAsync();

            return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR, Mensaje = $"Se encontraron diversos errores.", RawData = validadorRNV.fields };
        }

        // A save with no affected rows is reported as ERROR instead of success.
        TB_Poliza poliza__ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
        poliza__.IsValid = true;
        _applicationDbContext.Entry(poliza__).State = EntityState.Modified;
        return await _applicationDbContext.SaveChangesAsync() <= 0 ? new DataBaseResponse() { dataBaseState = DataBaseState.ERROR } : new DataBaseResponse() { dataBaseState = DataBaseState.OK };
    }


    /// <summary>
    /// En un sola póliza (Colectiva o Individual) Regulatoria (No sigue los mismos puntos que una póliza REGULATORIA), Misma lógica que <seealso cref="ValidaCartera" /> con una sola póliza
    /// </summary>
    /// <param name="poliza"><seealso cref="TB_Poliza" /> a Evaluar</param>
    /// <param name="cotizacion">Flag que se utiliza para inspeccionar las reservas de la cotización en caso de ser necesario</param>
    /// <returns>Si la póliza es validada correctamente</returns>
    public async Task<DataBaseResponse> ValidaPolizaRegulatoria(TB_Poliza poliza, bool cotizacion = false)
    {
        // Only affects the wording of messages, as in ValidaPolizaActualizada.
        var TipoPoliza = cotizacion ? "Cotización" : "Póliza";
        // Same flow as ValidaPolizaActualizada, including the RESERVA rule for quotes and the
        // localization check per inciso, but with the regulatory validator.
        var validadorRegulatorio = new RValidador(_applicationDbContext);
        validadorRegulatorio.ValidaPoliza(poliza);

        if (poliza.Incisos == null || poliza.Incisos.Count == 0)
        {
            TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
            poliza_.IsValid = false;
            _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
            await _applicationDbContext.SaveChangesAsync();
            return new DataBaseResponse() { dataBaseState = DataBaseState.NOT_INCISOS, Mensaje = $"La {TipoPoliza.ToLower()} no tiene Incisos.", RawData = validadorRegulatorio.fields };
        }

        // En caso de cotizaciones que incluyen incisos fuera de reserva
        if (cotizacion && poliza.Incisos.Count(i => (i.RESERVA ?? 0) == 3 || (i.RESERVA ?? 0) == 0) == 0)
        {
            // For quotes, at least one inciso needs RESERVA 0, 3 or null. Otherwise the quote is
            // marked invalid before any inciso is validated.
            TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
            poliza_.IsValid = false;
            _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
            await _applicationDbContext.SaveChangesAsync();

            return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR, Mensaje = "No existen incisos a evaluar. Coloque algún inciso fuera de reserva.", RawData = validadorRegulatorio.fields };
        }

        foreach (TB_Inciso inciso in poliza.Incisos)
        {
            // Suprime la lista de errores en caso de que se exceda
            if (validadorRegulatorio.fields.Count > 100)
            {
                validadorRegulatorio.fields.Add(new FieldValidator("-", "Existen más errores de los que se pueden mostrar. Por favor, de revisar la estructura completa", RVALIDACION.INFO));
                break;
            }
            // All three inciso checks run, and errors never end the loop before the cap.
            validadorRegulatorio.ValidaFinancieros(poliza, inciso);
            validadorRegulatorio.ValidaLocalizacion(inciso);
            validadorRegulatorio.ValidaEstructura(inciso);
        }

        // Cuando existen errores al validar la estructura
        if (validadorRegulatorio.fields.Count > 0)
        {
            TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
            poliza_.IsValid = false;
            _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
            await _applicationDbContext.SaveChangesAsync();

            return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR, Mensaje = $"Se encontraron diversos errores.", RawData = validadorRegulatorio.fields };
        }

        // The layer rules match ValidaPolizaActualizada: sort by limit, take the AGRUPADA
        // deductible off the front, then collect every layer problem.
        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA || poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)
        {
            // One layer is not enough for AGRUPADA because that layer becomes the
            // deductible.
            if (poliza.Capas == null || poliza.Capas.Count == 0 || poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && poliza.Capas.Count == 1)
            {
                TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
                poliza_.IsValid = false;
                _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
                await _applicationDbContext.SaveChangesAsync();

                return new DataBaseResponse() { dataBaseState = DataBaseState.VALIDATION_CAPAS_ERROR, Mensaje = $"No existen capas para la {TipoPoliza.ToLower()} colectiva.", };
            }
            else
            {
                // Se reordena en orden creciente respecto al Límite Máximo
                List<TB_Capa> capas = poliza.Capas.OrderBy(i => i.LimiteMaximo).ToList();
                TB_Capa capa1 = capas.First();
                TIPO_POLIZA tipo = poliza.TipoPoliza;
                double ValorAsegurable = poliza.Incisos.Sum(i => i.INM_VALOR_ASEGURABLE
                                                            + i.CONT_VALOR_ASEGURABLE
                                                            + i.CONSEC_VALOR_ASEGURABLE
                                                            + i.CONVENIO_VALOR_ASEGURABLE);

                double deducible = 0;
                // Primer capa de tipo colectiva
                if (tipo == TIPO_POLIZA.AGRUPADA)
                {
                    if (String.IsNullOrEmpty(capa1.NumeroCapa)) validadorRegulatorio.fields.Add(new FieldValidator("NumeroCapa", $"El campo se encuentra vacío, {TipoPoliza.ToUpper()} {capa1.NumeroCapa}.", RVALIDACION.ERROR));
                    // When the deductible exceeds ValorAsegurable, it is still removed below, but
                    // deducible stays 0.
                    if (capa1.LimiteMaximo > ValorAsegurable) { validadorRegulatorio.fields.Add(new FieldValidator("Capa0", $"El deducible no puede ser mayor al Valor Asegurable de la {TipoPoliza.ToUpper()}.", RVALIDACION.ERROR)); }
                    else deducible = capa1.LimiteMaximo ?? 0;
                    capas.Remove(capa1);
                }

                // Validación de las demas capas
                for (int i = 0; i < capas.Count; i++)
                {
                    TB_Capa capa = capas[i];

                    if (String.IsNullOrEmpty(poliza.NumPoliza)) validadorRegulatorio.fields.Add(new FieldValidator("NumeroPoliza", "El campo se encuentra vacío.", RVALIDACION.ERROR));
                    if (String.IsNullOrEmpty(capa.NumeroCapa)) validadorRegulatorio.fields.Add(new FieldValidator("NumeroCapa", $"El campo se encuentra vacío, {TipoPoliza.ToUpper()} {poliza.NumPoliza}.", RVALIDACION.ERROR));


                    if (tipo == TIPO_POLIZA.AGRUPADA)
                    {
                        if (capa.Coaseguro == null) validadorRegulatorio.fields.Add(new FieldValidator("Coaseguro", $"El campo Coaseguro se encuentra vacío, {TipoPoliza.ToUpper()} {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                        else if (capa.Coaseguro < 0 || capa.Coaseguro > 100) validadorRegulatorio.fields.Add(new FieldValidator("Coaseguro", $"El valor del campo Coaseguro no puede ser menor a 0 o mayor a 100, Póliza {poliza.NumPoliza},Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                    }

                    if (capa.Retencion == null) validadorRegulatorio.fields.Add(new FieldValidator("Retencion", $"El campo Retencion se encuentra vacío, {TipoPoliza.ToUpper()} {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                    else if (capa.Retencion < 0 || capa.Retencion > 100) validadorRegulatorio.fields.Add(new FieldValidator("Retencion", $"El valor del campo Retencion no puede ser menor a 0 o mayor a 100, {TipoPoliza.ToUpper()} {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));

                    if (i == 0 && tipo == TIPO_POLIZA.AGRUPADA)
                        if (capa.LimiteMaximo <= deducible) validadorRegulatorio.fields.Add(new FieldValidator("LimiteMaximo", $"El Límite Máximo de la capa no puede ser igual o menor al deducible, {TipoPoliza.ToUpper()} {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));

                    if (i < capas.Count - 1)
                        if (capa.LimiteMaximo > capas[i + 1].LimiteMaximo) validadorRegulatorio.fields.Add(new FieldValidator("LimiteMaximo", $"El Límite Máximo de la capa no puede ser mayor al Limite Máximo de la siguiente capa., {TipoPoliza.ToUpper()} {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));

                    if (capa.LimiteMaximo > ValorAsegurable) validadorRegulatorio.fields.Add(new FieldValidator("LimiteMaximo", $"El Límite Máximo de la capa no puede ser mayor al Valor Asegurable de la {TipoPoliza.ToUpper()}, {TipoPoliza.ToUpper()} {poliza.NumPoliza}, Capa {capa.NumeroCapa}.", RVALIDACION.ERROR));
                }

                // Only layer errors can be present at this point.
                if (validadorRegulatorio.fields.Count > 0)
                {
                    TB_Poliza poliza_ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
                    poliza_.IsValid = false;
                    _applicationDbContext.Entry(poliza_).State = EntityState.Modified;
                    await _applicationDbContext.SaveChangesAsync();

                    return new DataBaseResponse() { dataBaseState = DataBaseState.ERROR, Mensaje = $"Se encontraron diversos errores.", RawData = validadorRegulatorio.fields };
                }
                
            }
        }

        // The only path that marks the regulatory policy valid; a save with no affected rows still
        // reports ERROR.
        TB_Poliza poliza__ = await _applicationDbContext.TB_Poliza.FirstAsync(i => i.PolizaId == poliza.PolizaId);
        poliza__.IsValid = true;
        _applicationDbContext.Entry(poliza__).State = EntityState.Modified;
        return await _applicationDbContext.SaveChangesAsync() <= 0 ? new DataBaseResponse() { dataBaseState = DataBaseState.ERROR } : new DataBaseResponse() { dataBaseState = DataBaseState.OK };
    }
}
