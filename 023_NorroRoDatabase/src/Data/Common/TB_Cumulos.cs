/*
 * Declares an internal class with no fields and an empty constructor.
 */
namespace NorroRo.Database.Data.Common
{
    class TB_Cumulos
    {
        public TB_Cumulos()
        {
        }
    }
}
