using System;
using System.Collections.Generic;

namespace NorroRo.Common.Evaluacion
{
    /// <summary>
    /// Reports whether core validation succeeded, with two lists of integer identifiers that were
    /// not found.
    /// </summary>
    public class ValidacionCoreResponse
    {
        public Boolean Success { get; set; }
        public List<int> NoProccessFound { get; set; }
        public List<int> PerilNotFound { get; set; }
    }
}
