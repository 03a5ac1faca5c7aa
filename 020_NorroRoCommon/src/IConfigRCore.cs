using NorroRo.Common.GeoLOC;
using System;
using System.Collections.Generic;

namespace NorroRo.Common
{
    /// <summary>
    /// Declares a read-write settings contract for a core run: cut-off date, perils and sub-perils,
    /// process and portfolio types, scenario, paths, shapefiles and extra fields.
    /// </summary>
    public interface IConfigRCore
    {
        string CutOffDate { get; set; }
        int DisasterCash { get; set; }
        List<string> extraFields { get; set; }
        /// <summary>
        /// Perils and SubPerils are each a single string rather than a list.
        /// </summary>
        string Perils { get; set; }
        int pIni { get; set; }
        bool pmlZAGR { get; set; }
        int PortfolioType { get; set; }
        string ProcessType { get; set; }
        int pTot { get; set; }
        string ResultsPath { get; set; }
        string Scenario { get; set; }
        List<ItemShape> shapefiles { get; set; }
        string SubPerils { get; set; }
        string SystemPath { get; set; }
        string Tr { get; set; }
        /// <summary>
        /// A DateTime here, while CutOffDate is a string.
        /// </summary>
        DateTime AnioEscenario { get; set; }
    }
}
