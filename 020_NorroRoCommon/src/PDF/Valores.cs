/*
 * Declares Valores, an internal class with no members.
 */
namespace NorroRo.Common.PDF
{
    class Valores
    {
    }
}
