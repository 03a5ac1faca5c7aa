/*
 * Request and response models for a simulation over layers. XLViewModel sends the evaluation id,
 * the layers, the simulation count and seed, the RAMO model and an annual accumulation flag.
 * XLResponseViewModel returns loss curves, a premium table, a PML table, a success flag and a
 * message.
 */
using System.Collections.Generic;

namespace NorroRo.Common.ViewsModels
{
    public class XLViewModel
    {
        public int EvaluacionId { get; set; }
        public List<LayerViewModel> Capas { get; set; }
        public SimulacionConfig Config { get; set; }
        public RAMO Modelo { get; set; }
        public bool PerdidaAcumuladoAnual { get; set; }
    }

    public class SimulacionConfig
    {
        public int NumeroSimulaciones { get; set; }
        /// <summary>
        /// Semilla is a plain int, so it defaults to 0 whenever the caller leaves it unset.
        /// </summary>
        public int Semilla { get; set; }
    }

    public class XLResponseViewModel
    {
        public Curvas Curvas { get; set; }
        public List<ItemTablaPrima> TablaPrimas { get; set; }
        public List<ItemTablaPML> TablaPML { get; set; }
        public bool Sucess { get; set; }
        public string Mensaje { get; set; }
    }

    public class ItemTablaPrima
    {
        public string Legenda { get; set; }
        /// <summary>
        /// The premium amounts are strings while ROL and NoReinst are doubles, so any formatting of
        /// the premiums happens before they are assigned.
        /// </summary>
        public string PrimaNeta { get; set; }
        public string PrimaBruta { get; set; }
        public double ROL { get; set; }
        public double NoReinst { get; set; }
    }

    public class ItemTablaPML
    {
        /// <summary>
        /// All four PML columns, including Year, are strings and are carried exactly as set.
        /// </summary>
        public string Year { get; set; }
        public string AfterPML { get; set; }
        public string BeforePML { get; set; }
        public string Value { get; set; }
    }

    public class Curvas
    {
        public List<Curva> PerdidasBruta { get; set; }
        public List<Curva> PerdidasNeta { get; set; }
        public List<Curva> Acumulada { get; set; }
    }

    public class Curva
    {
        /// <summary>
        /// Each point holds three doubles, and each Curvas list is null until it is filled.
        /// </summary>
        public double X { get; set; }
        public double Y { get; set; }
        public double Z { get; set; }
    }
}
