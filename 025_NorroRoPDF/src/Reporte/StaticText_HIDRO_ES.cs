/*
 * Supplies fixed Spanish cover-page text for the hydrometeorological risk report through
 * IReporteText; each property returns a constant literal.
 */
namespace NorroRo.PDF.Reporte
{
    public class StaticText_HIDRO_ES : IReporteText
    {
        public string Portada_Titulo
        { get { return "Reporte de Evaluación de Riesgo por Fenómenos Hidrometeorológicos"; } }
      
        public string WELTEZO
        { get { return "Grupo Consultor Ejemplo"; } }

        public string Division
        { get { return "División de Sistemas Expertos"; } }
        
        /// <summary>
        /// The question mark is part of the literal text; nothing here fills it in.
        /// </summary>
        public string Portada_Nombre_Cartera
        { get{return "Cartera ?"; } }        
    }
}
