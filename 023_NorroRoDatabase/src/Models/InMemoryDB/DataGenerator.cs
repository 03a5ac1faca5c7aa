/*
 * Seeds the identity store for unit tests. InitializeUnitTestAsync hands the caller's context and
 * managers to SeedDataAsync, which creates an ADMIN role and one fixed administrator account when
 * they are missing, then saves the context. Each step checks for existing data first, so a second
 * run adds nothing.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.AspNetCore.Identity;
using WELTEZO.WebAuth.Models.Entities;
using Microsoft.AspNetCore.Identity.EntityFrameworkCore;

namespace NorroRo.Database.Models.InMemoryDB
{
    public class DataGenerator
    {
        public static void Initialize(IServiceProvider serviceProvider)
        {
            using (var context = new ApplicationDbContext(serviceProvider.GetRequiredService<DbContextOptions<ApplicationDbContext>>()))
            {
            }
        }

        /// <summary>
        /// Public entry for tests; it only forwards to SeedDataAsync with the given context and
        /// managers.
        /// </summary>
        public static async Task InitializeUnitTestAsync(ApplicationDbContext context, UserManager<AppUser> userManager, RoleManager<IdentityRole<Guid>> roleManager)
        {
            await SeedDataAsync(context, userManager, roleManager);
        }


        private static async Task SeedDataAsync(ApplicationDbContext context, UserManager<AppUser> userManager, RoleManager<IdentityRole<Guid>> roleManager)
        {
            #region Create Users

            // This role is named ADMIN, distinct from the NorroRo_Admin role that DbInitializer
            // creates.
            var adminRole = await roleManager.FindByNameAsync("ADMIN");
            if (adminRole == null)
            {
                var role = new IdentityRole<Guid>
                {
                    Name = "ADMIN"
                };
                roleManager.CreateAsync(role).Wait();
            }

            // The account is looked up by email through the context, not by user name.
            if (await context.Users.FirstOrDefaultAsync(i => i.Email == "ana.torres@company.example") == null)
            {
                var userIdentity = new AppUser
                {
                    UserName = "ana.torres@company.example",
                    Nombre = "Ana",
                    Apellido = "Torres",
                    Email = "ana.torres@company.example"
                };

                var password = "<TEST_USER_PASSWORD>";
                // The user name is the email. The role is added only when CreateAsync succeeds.
                var user = await userManager.CreateAsync(userIdentity, password);
                if (user.Succeeded)
                {
                    // Wait blocks until the role assignment has finished, before SaveChanges below
                    // runs.
                    userManager.AddToRoleAsync(userIdentity, "ADMIN").Wait();
                }
            }
            #endregion

            context.SaveChanges();
        }

    }
}
