/*
 * Two helpers over Entity Framework Core. The first marks every row of a DbSet for deletion. The
 * second runs raw SQL on the context's connection and copies each result row into a new T by
 * matching column names to property names.
 */
using Microsoft.EntityFrameworkCore;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;

namespace NorroRo.Database.Models
{
    public static class EntityExtensions
    {
        public static void Clear<T>(this DbSet<T> dbSet) where T : class
        {
            // RemoveRange enumerates the set, which loads every row from the database, and only
            // marks the rows deleted; they are removed when SaveChanges runs.
            dbSet.RemoveRange(dbSet);
        }


        public static List<T> ExecuteQuery<T>(this ApplicationDbContext db, string query) where T : class, new()
        {
            using (var command = db.Database.GetDbConnection().CreateCommand())
            {
                command.CommandText = query;
                command.CommandType = System.Data.CommandType.Text;

                db.Database.OpenConnection();

                using (var result = command.ExecuteReader())
                {
                    var entities = new List<T>();
                    // Non-public instance properties are included, so they are matched too.
                    var properties = (new T()).GetType().GetProperties(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance).ToList();

                    while (result.Read())
                    {
                        var entity = new T();
                        for (int i = 0; i < result.FieldCount; i++)
                        {
                            var name = result.GetName(i);
                            // Matching ignores case, so a column named "carteraid" fills
                            // CarteraId; a column with no matching property is skipped.
                            var property = properties.FirstOrDefault(a => a.Name.ToLower().Equals(name.ToLower()));
                            if (property != null)
                            {
                                var value = result.IsDBNull(i) ? null : (result[i]);
                                // A bigint column read as Int64 cannot be set on an int property,
                                // so it is narrowed first; a value outside the Int32 range makes
                                // Convert.ToInt32 throw OverflowException.
                                if (value != null && value.GetType() == typeof(System.Int64) && property.PropertyType == typeof(System.Int32))
                                {
                                    property.SetValue(entity, Convert.ToInt32(value), null);
                                }
                                else
                                    property.SetValue(entity, value, null);
                            }
                        }
                        entities.Add(entity);
                    }
                    return entities;
                }
            }
        }
    }


}
