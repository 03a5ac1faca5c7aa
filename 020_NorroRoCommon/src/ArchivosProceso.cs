/*
 * Carries up to three process file paths and tells whether a usable input path is set.
 */
namespace NorroRo.Common
{
    public class ArchivosProceso
    {
        public string? Path_Colectiva { get; set; }
        public string Path_Independiente { get; set; }
        public string? Path_Escenario { get; set; }
        /// <summary>
        /// Path_Escenario plays no part here: a non-empty Path_Colectiva or Path_Independiente
        /// alone makes this true.
        /// </summary>
        public bool isValid => !string.IsNullOrEmpty(Path_Colectiva) || !string.IsNullOrEmpty(Path_Independiente);
    }
}
