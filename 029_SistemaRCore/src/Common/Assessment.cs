/*
 * Holds the settings for one analysis run: system and results folders, cut-off date, peril string,
 * the portfolio list and many option switches. The two filling constructors set only the core
 * fields. The parameterless one leaves every property at its default, so Portfolios is null.
 * Utilities.InitializeLog builds its log file name from ResultsPath, ProcessType and pIni, so
 * those must be set before it is called.
 */
using System;
using System.Collections.Generic;

namespace Sistema_R_Core.Common
{
    class Assessment
    {
        public string ProcessType { get; set; }
        public int pIni { get; set; }
        public int pTot { get; set; }
        public string Perils { get; set; }
        public DateTime CutOffDate { get; set; }
        public portfolioType PortfolioType { get; set; }
        public List<Portfolio> Portfolios { get; set; }
        public string ResultsPath { get; set; }
        public string SystemPath { get; set; }
        /// <summary>
        /// No constructor sets this property or any property below it, so these lists stay null and
        /// these flags stay false until a caller assigns them.
        /// </summary>
        public int DisasterCash { get; set; }
        public List<shpZAGR> shapefiles { get; set; }
        public List<string> extraFields { get; set; }
        public bool pmlZAGR { get; set; }
        public bool lifes { get; set; }
        public string Tr { get; set; }
        public string SubPerils { get; set; }
        public string Scenario { get; set; }
        public bool reserve { get; set; }
        public bool reportProgress { get; set; }
        public bool AEP { get; set; }
        public bool pctRet { get; set; }
        public bool evalDetCont { get; set; }
        public bool lossEscPol { get; set; }
        public bool SP { get; set; }
        public bool HumanLosses { get; set; }
        public bool conseqLosses { get; set; }
        public string newContract { get; set; }
        public bool reportDetailedProgress { get; set; }
        public bool lossEscDetail { get; set; }
        public Scenario ScenarioInfo { get; set; }
        public List<CustomPeril> CustomPerils { get; set; }
        public List<int> CountriesAvailable { get; set; }

        /// <summary>
        /// Builds a run with one portfolio. The int portfType is cast to portfolioType without a
        /// range check, so a value outside 1–10 is stored without error. The single portfolio gets
        /// the same type as PortfolioType.
        /// </summary>
        public Assessment(string systemFolder, int ini, int tot, string peril, DateTime cutoff, int portfType, string results, string portf1, string proc) 
        {
            Portfolios = new List<Portfolio>();
            PortfolioType = (portfolioType)portfType;
            pIni = ini;
            pTot = tot;
            Perils = peril;
            ResultsPath = results;
            Portfolios.Add(new Portfolio() { Type = (portfolioType)portfType, FileName = portf1 });
            ProcessType = proc;
            SystemPath = systemFolder;
            CutOffDate = cutoff;
        }

        /// <summary>
        /// Builds a run with two portfolios. portf1 is always tagged ind and portf2 is always
        /// tagged col, whatever portfType is. For example, portfType 3 sets PortfolioType to
        /// cluster while the list holds ind and col.
        /// </summary>
        public Assessment(string systemFolder, int ini, int tot, string peril, DateTime cutoff, int portfType, string results, string portf1, string portf2, string proc)
        {
            Portfolios = new List<Portfolio>();
            PortfolioType = (portfolioType)portfType;
            pIni = ini;
            pTot = tot;
            Perils = peril;
            ResultsPath = results;
            Portfolios.Add(new Portfolio() { Type = portfolioType.ind, FileName = portf1 } );
            Portfolios.Add(new Portfolio() { Type = portfolioType.col, FileName = portf2 });
            ProcessType = proc;
            SystemPath = systemFolder;
            CutOffDate = cutoff;
        }
        /// <summary>
        /// Sets nothing, so Portfolios is null and must be created before anything is added to it.
        /// </summary>
        public Assessment() 
        {
            
        }
    }
}
