namespace NorroRo.Common
{
    /// <summary>
    /// Folders and settings of one engine run: the user's working folder, the engine folder that
    /// was taken (WorkingPATM), the results folder, the settings file name (FileConfig, with {0}
    /// for the chunk), the cut-off date and the return periods and sub-perils to compute.
    /// </summary>
    public class RutasPATM
    {
        public string User { get; set; }
        public string WorkingPATM { get; set; }
        public string PathSystem { get; set; }
        public string PathEventos { get; set; }
        public string Resultados { get; set; }
        public string FileConfig { get; set; }
        public string FechaCorte { get; set; }
        public bool ResultadosRegulatorios { get; set; }
        public int[] Tr { get; set; }
        public int[] SubPerils { get; set; }
    }
}
