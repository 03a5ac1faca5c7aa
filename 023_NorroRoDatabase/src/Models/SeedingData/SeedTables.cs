/*
 * Internal class with only an empty constructor and no members.
 */
using Microsoft.EntityFrameworkCore;
using Newtonsoft.Json;

namespace NorroRo.Database.Models.SeedingData
{
    internal class SeedTables
    {
        public SeedTables()
        {
        }
    }
}
