/*
 * Declares a class with no members beyond an empty parameterless constructor.
 */
namespace Sistema_R_Core.Load
{
    class LoadPortfolios
    {
        public LoadPortfolios() 
        {
            
        }
    }
}
