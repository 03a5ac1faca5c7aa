
/*
 * A contract that maps a Localization to the InformacionTarifa for one inciso.
 */
namespace NorroRo.Common.Tarifas
{
    public interface ITarifaService
    {
        InformacionTarifa ObtenTarifaInciso(Localization localization);
    }
}
