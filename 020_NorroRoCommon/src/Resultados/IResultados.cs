
/*
 * A contract for storing TarifaTecnica and ResultadoEscenario results; only scenario insertion
 * returns a boolean outcome.
 */
namespace NorroRo.Common.Resultados
{
    public interface IResultados
    {
        void InsertaResultado(TarifaTecnica tarifa, bool generic);
        bool InsertaResultadoEscenario(ResultadoEscenario resultado);
        void TotalIncisos(int total);
    }
}
