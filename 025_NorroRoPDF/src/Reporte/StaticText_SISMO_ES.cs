/*
 * Supplies the same IReporteText cover-page strings for the earthquake report; only Portada_Titulo
 * differs from the hydrometeorological class.
 */
namespace NorroRo.PDF.Reporte
{
    public class StaticText_SISMO_ES : IReporteText
    {
        public string Portada_Titulo
        { get{return "Reporte de Evaluación de Riesgo por Sismo"; } }

        public string WELTEZO
        { get { return "Grupo Consultor Ejemplo"; } }

        public string Division
        { get { return "División de Sistemas Expertos"; } }
        
        public string Portada_Nombre_Cartera
        { get{return "Cartera ?"; } }
    }
}
