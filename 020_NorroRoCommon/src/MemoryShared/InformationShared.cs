/*
 * Serializable holders for a Guid-identified record with start and end times and an int Value. It
 * carries a list of ProcessInfo entries, and each entry has its own Guid plus int Total and Actual
 * counters.
 */
using System;
using System.Collections.Generic;

namespace NorroRo.Common.MemoryShared
{
    [Serializable]
    public class InformationShared
    {
        public Guid Identifier { get; set; }
        public List<ProcessInfo> ProcessInfos { get; set; }
        public DateTime Start { get; set; }
        public DateTime End { get; set; }
        public int Value { get; set; }
    }

    [Serializable]
    public class ProcessInfo
    {
        public Guid Identifier { get; set; }
        public int Total { get; set; }
        public int Actual { get; set; }
    }
}
