/*
 * Seeds the database when the web app starts. In a new service scope it creates the schema if
 * absent, adds two default accounts, creates six NorroRo roles and gives each account its role.
 * Every step checks for existing data first, so calling Initialize on each start adds nothing the
 * second time. The order matters: the accounts and roles must exist before the role assignments at
 * the end look them up.
 */
using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Identity;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.DependencyInjection;
using NorroRo.Database;
using NorroRo.Database.Models.Entity;
using System.Linq;
using WELTEZO.WebAuth.Models.Entities;
using Microsoft.AspNetCore.Identity.EntityFrameworkCore;
using NorroRo.Common;
using Microsoft.Extensions.Configuration;

namespace NorroRo.Database.Models.SeedingData
{
    public static class DbInitializer
    {
        public static void Initialize(IApplicationBuilder app)
        {
            // The scope gives scoped services, such as the context and the identity managers, a
            // lifetime that ends with this block.
            using (IServiceScope serviceScope = app.ApplicationServices.CreateScope())
            {
                ApplicationDbContext context = serviceScope.ServiceProvider.GetService<ApplicationDbContext>();
                // EnsureCreated builds the schema from the model only when the database does not
                // exist; an existing database is left as it is.
                context.Database.EnsureCreated();

                UserManager<AppUser> userManager = serviceScope.ServiceProvider.GetService<UserManager<AppUser>>();
                RoleManager<IdentityRole<Guid>> roleManager = serviceScope.ServiceProvider.GetService<RoleManager<IdentityRole<Guid>>>();
                // The two passwords come from the settings ADMIN_PASSWORD and MANAGER_PASSWORD.
                IConfiguration configuration = serviceScope.ServiceProvider.GetService<IConfiguration>();

                // Default admin user
                if (!context.Users.Any(usr => usr.UserName == "norroro_admin"))
                {
                    AppUser user = new AppUser()
                    {
                        UserName = "norroro_admin",
                        Email = "",
                        EmailConfirmed = true, // skip Email Confirmation
                        Nombre = "Ana",
                        Apellido = "Torres",
                        Estatus = NorroRo.Common.ESTATUS.ACTIVO,
                        IsLogin = NorroRo.Common.ESTATUS.INACTIVO
                    };

                    // When configuration is null or has no ADMIN_PASSWORD entry, the literal after
                    // ?? is used instead.
                    userManager.CreateAsync(user, configuration?["ADMIN_PASSWORD"] ?? "<ADMIN_PASSWORD>").Wait();
                }

                // Default regular user
                if (!context.Users.Any(usr => usr.UserName == "norroro_manager"))
                {
                    // Unlike the admin account, this one has no email, and its email is not marked
                    // confirmed.
                    AppUser user = new AppUser()
                    {
                        UserName = "norroro_manager",
                        Email = null,
                        EmailConfirmed = false,
                        Nombre = "NorroRo Manager",
                        Apellido = "",
                        Estatus = NorroRo.Common.ESTATUS.ACTIVO,
                        IsLogin = NorroRo.Common.ESTATUS.INACTIVO
                    };

                    userManager.CreateAsync(user, configuration?["MANAGER_PASSWORD"] ?? "<MANAGER_PASSWORD>").Wait();
                }
                
                // Roles of the system
                if (!roleManager.RoleExistsAsync("NorroRo_Admin").Result)
                    roleManager.CreateAsync(new IdentityRole<Guid> { Name = "NorroRo_Admin" }).Wait();

                if (!roleManager.RoleExistsAsync("NorroRo_Manager").Result)
                    roleManager.CreateAsync(new IdentityRole<Guid> { Name = "NorroRo_Manager" }).Wait();

                if (!roleManager.RoleExistsAsync("NorroRo_User").Result)
                    roleManager.CreateAsync(new IdentityRole<Guid> { Name = "NorroRo_User" }).Wait();

                if (!roleManager.RoleExistsAsync("NorroRo_Inspeccion").Result)
                    roleManager.CreateAsync(new IdentityRole<Guid> { Name = "NorroRo_Inspeccion" }).Wait();

                if (!roleManager.RoleExistsAsync("NorroRo_Monitoreo").Result)
                    roleManager.CreateAsync(new IdentityRole<Guid> { Name = "NorroRo_Monitoreo" }).Wait();

                if (!roleManager.RoleExistsAsync("NorroRo_Analisis").Result)
                    roleManager.CreateAsync(new IdentityRole<Guid> { Name = "NorroRo_Analisis" }).Wait();


                // FindByNameAsync returns null if the account creation above did not succeed, and
                // IsInRoleAsync then rejects the null user with ArgumentNullException.
                var admin = userManager.FindByNameAsync("norroro_admin").Result;
                // The membership check keeps a second start from adding the same role again.
                if (!userManager.IsInRoleAsync(admin, "NorroRo_Admin").Result)
                    userManager.AddToRolesAsync(admin, new string[] { "NorroRo_Admin" }).Wait();

                var manager = userManager.FindByNameAsync("norroro_manager").Result;
                if (!userManager.IsInRoleAsync(manager, "NorroRo_Manager").Result)
                    userManager.AddToRolesAsync(manager, new string[] { "NorroRo_Manager" }).Wait();

                // Writes any changes this context still tracks before the scope disposes it.
                context.SaveChanges();

            }
        }
    }
}
