/*
 * Pairs a portfolio file name with its portfolioType kind.
 */
using System;

namespace Sistema_R_Core.Common
{
    class Portfolio
    {
        public portfolioType Type { get; set; }
        public string FileName { get; set; }
    }
}
