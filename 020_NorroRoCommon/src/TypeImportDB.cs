namespace NorroRo.Common
{
    /// <summary>
    /// What an import file holds (set by NorroRo.Input.ProcessFile): the file kind, portfolio type,
    /// line of business, the names of its tables and their row counts.
    /// </summary>
    public class TypeImportDB
    {
        public TYPE_FILE TypeFile { get; set; }
        public TIPO_CARTERA TipoCartera { get; set; }
        public RAMO Ramo { get; set; }
        /// <summary>
        /// True when the file has a layers table (a collective portfolio).
        /// </summary>
        public bool Capas { get; set; }
        public string TB_DatosGenerales { get; set; }
        public string TB_Incisos { get; set; }
        public string TB_Capas { get; set; }
        public int TotalDatosGenerales { get; set; }
        public int TotalIncisos { get; set; }
        public int TotalCapas { get; set; }
    }
}
