using NorroRo.Database.Models.Entity;

namespace NorroRo.Core.Validator;

/// <summary>
/// Collects errors as it validates; read them with CountErrors and clear them with ResetErrors
/// between inputs.
/// </summary>
public interface IValidador
{
    void ValidaEstructura(TB_Inciso incisos);
    void ValidaFinancieros(TB_Poliza poliza, TB_Inciso incisos);
    void ValidaLocalizacion(TB_Inciso incisos);
    void ValidaPoliza(TB_Poliza poliza);
    int CountErrors();
    void ResetErrors();
}
