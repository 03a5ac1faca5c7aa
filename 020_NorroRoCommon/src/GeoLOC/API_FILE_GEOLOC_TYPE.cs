/*
 * Two geolocation kinds with implicit values: DIRECCION is zero and COORDENADAS is one.
 */
namespace NorroRo.Common.GeoLOC
{
    public enum API_FILE_GEOLOC_TYPE
    {
        DIRECCION,
        COORDENADAS
    }
}
