/*
 * Declares GeoLOCModels, an internal class with no members.
 */
namespace NorroRo.Common.GeoLOC

{
    class GeoLOCModels
    {
    }
}
