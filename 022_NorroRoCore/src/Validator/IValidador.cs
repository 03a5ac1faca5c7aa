/*
 * Declares void checks on TB_Poliza and TB_Inciso values, alongside an int-returning CountErrors
 * and a ResetErrors call.
 */
using NorroRo.Database.Models.Entity;

namespace NorroRo.Core.Validator;

public interface IValidador
{
    void ValidaEstructura(TB_Inciso inciso);
    void ValidaFinancieros(TB_Poliza poliza, TB_Inciso inciso);
    void ValidaLocalizacion(TB_Inciso inciso);
    void ValidaPoliza(TB_Poliza poliza);
    int CountErrors();
    void ResetErrors();
}
