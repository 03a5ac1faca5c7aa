/*
 * Groups a named custom peril with its list of Peril entries, each holding an Id, a Model and an
 * AMEFile name.
 */
using System.Collections.Generic;

namespace Sistema_R_Core.Common
{
    class CustomPeril
    {
        public string Name { get; set; }
        public List<Peril> PerilsList { get; set; }
    }

    class Peril
    {
        public int Id { get; set; }
        public string Model { get; set; }
        public string AMEFile { get; set; }
    }
}
