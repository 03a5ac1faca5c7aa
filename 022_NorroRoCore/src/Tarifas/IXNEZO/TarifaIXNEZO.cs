/*
 * Declares an internal class with an empty constructor and no state.
 */
namespace NorroRo.Core.Tarifas.IXNEZO
{
    internal class TarifaIXNEZO
    {
        public TarifaIXNEZO()
        {
            
        }
    }
}
