// Stand-in for EFCore.BulkExtensions (not served here): the members parts 022 and 023 call.
// The rows go in through EF Core's own insert, one SaveChanges per call.
using System.Collections.Generic;
using System.Linq;
using Microsoft.EntityFrameworkCore;

namespace EFCore.BulkExtensions
{
    public class BulkConfig
    {
        public bool PreserveInsertOrder { get; set; }
        /// <summary>When true, each entity gets back the key the database generated.</summary>
        public bool SetOutputIdentity { get; set; }
    }

    public static class DbContextBulkExtensions
    {
        /// <summary>
        /// Inserts the given entities, in list order, and no related entities reachable from them;
        /// like a bulk copy, the context does not keep tracking them afterwards.
        /// </summary>
        public static void BulkInsert<T>(this DbContext context, IList<T> entities, BulkConfig bulkConfig = null) where T : class
        {
            var detectChanges = context.ChangeTracker.AutoDetectChangesEnabled;
            context.ChangeTracker.AutoDetectChangesEnabled = false;
            try
            {
                var entries = entities.Select(e => context.Entry(e)).ToList();
                foreach (var entry in entries)
                    entry.State = EntityState.Added;
                context.SaveChanges();
                foreach (var entry in entries)
                    entry.State = EntityState.Detached;
            }
            finally
            {
                context.ChangeTracker.AutoDetectChangesEnabled = detectChanges;
            }
        }
    }
}
