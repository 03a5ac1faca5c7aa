/*
 * Three reserve kinds, TOTAL, DEVENGADA and NODEVENGADA, with explicit values one through three.
 */
namespace NorroRo.Common.Evaluacion
{
    public enum TipoReserva
    {
        TOTAL = 1,
        DEVENGADA = 2,
        NODEVENGADA = 3
    }
}
