/*
 * Wraps ASP.NET Core Identity's user, role and sign-in managers and the EF Core context to handle
 * sign-in, user and role upkeep, license counting and a concurrent-session flag. Nearly every
 * method returns a DataBaseResponse: dataBaseState gives the outcome (OK, ERROR, DUPLICATED,
 * NOT_EXIST or DISABLED), RawData carries an IdentityResult or an entity, and Mensaje carries a
 * message. Which managers are set depends on the constructor used, so a caller must build the
 * service with the managers that the methods it calls touch. The session methods share two AppUser
 * columns. LoginConcurrent sets IsLogin to ACTIVO and stamps LastLogin, UpdateLoginConcurrent
 * refreshes the stamp, IsLoginConcurrent treats a stamp under 30 minutes old as a live session,
 * and LogoutConcurrent ends it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Claims;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Identity;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Config;
using WELTEZO.WebAuth.Models;
using WELTEZO.WebAuth.Models.Entities;
using NorroRo.Database.Models;
using NorroRo.Common.ViewsModels;

namespace NorroRo.Core.Services
{
    public class AuthService : BaseService
    {
        /// <summary>
        /// Set by the first three constructors; used by every method that calls a UserManager API,
        /// including CheckLicenses, Usuarios, the password and role updates, and LogoutConcurrent.
        /// </summary>
        readonly UserManager<AppUser> _userManager;
        /// <summary>
        /// Set only by the first two constructors; AddRoleAsync, UpdateRol and UpdateRoles need it.
        /// </summary>
        readonly RoleManager<IdentityRole<Guid>> _roleManager;
        readonly ILogger _logger;
        /// <summary>
        /// Set only by the first and third constructors, and read only by LogIn.
        /// </summary>
        readonly SignInManager<AppUser> _signInManager;

        /// <summary>
        /// The context goes to the base constructor and is read through _applicationDbContext by
        /// the query methods.
        /// </summary>
        public AuthService(ILogger logger, UserManager<AppUser> userManager, RoleManager<IdentityRole<Guid>> roleManager, ApplicationDbContext applicationDbContext, SignInManager<AppUser> signInManager) : base(applicationDbContext)
        {
            _userManager = userManager;
            _roleManager = roleManager;
            _signInManager = signInManager;
            _logger = logger;
        }

        public AuthService(ILogger logger, UserManager<AppUser> userManager, RoleManager<IdentityRole<Guid>> roleManager, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            _userManager = userManager;
            _roleManager = roleManager;
            _logger = logger;
        }

        public AuthService(ILogger logger, UserManager<AppUser> userManager, SignInManager<AppUser> signInManager, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            _userManager = userManager;
            _signInManager = signInManager;
            _logger = logger;
        }

        /// <summary>
        /// With only the logger and context, the methods that work are those that touch no manager:
        /// the GetUser lookups, UserActive and the concurrent-session methods.
        /// </summary>
        public AuthService(ILogger logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            _logger = logger;
        }

        public async Task<DataBaseResponse> LogIn(LoginViewModel model)
        {
            // isPersistent is false, so the sign-in cookie does not outlive the browser session.
            // lockoutOnFailure counts each wrong password toward Identity's lockout.
            var result = await _signInManager.PasswordSignInAsync(model.Username, model.Password, false, lockoutOnFailure: true);
            if (result.Succeeded)
            {
                _logger.LogInformation("User logged in.");

                return new DataBaseResponse { dataBaseState = DataBaseState.OK };
            }
            // Results other than success and lockout, such as two-factor or not-allowed, all fall
            // through to the "Invalid login attempt." message.
            if (result.IsLockedOut)
            {
                return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, Mensaje = "User account locked out." };
            }
            else
            {
                return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, Mensaje = "Invalid login attempt." };
            }
        }

        public async Task<DataBaseResponse> AddRoleAsync(string NameRole)
        {
            // An existing role name returns DUPLICATED without creating anything. On failure
            // RawData holds the IdentityResult with its errors.
            var rol = await _roleManager.FindByNameAsync(NameRole);
            if (rol == null)
            {
                var role = new IdentityRole<Guid>
                {
                    Name = NameRole
                };

                var result = await _roleManager.CreateAsync(role);
                if (result.Succeeded)
                {
                    return new DataBaseResponse { dataBaseState = DataBaseState.OK };
                }
                return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, RawData = result };
            }
            return new DataBaseResponse { dataBaseState = DataBaseState.DUPLICATED };
        }

        public async Task<DataBaseResponse> CheckLicenses()
        {
            // A license count of 0 means no limit, so the user query is skipped.
            if (ConfigManager.GetConfig().NumeroLicencias == 0) return new DataBaseResponse { dataBaseState = DataBaseState.OK };
            var users = await this._applicationDbContext.Users.Where(i => i.Estatus == ESTATUS.ACTIVO).ToListAsync();
            var removeAdmin = new List<AppUser>();
            foreach (var user in users)
            {
                // Users holding NorroRo_Admin or NorroRo_UserManager do not use a license. The
                // second role is only checked when the first is absent.
                bool r = await this._userManager.IsInRoleAsync(user, "NorroRo_Admin");
                if(!r) r = await this._userManager.IsInRoleAsync(user, "NorroRo_UserManager");
                if(r) removeAdmin.Add(user);
            }
            foreach (var user in removeAdmin)
            {
                users.Remove(user);
            }
            // ERROR means no license is left for one more user. With 5 licenses and 7 ACTIVO
            // users, 2 of them admins, the count is 5 and 5 >= 5 gives ERROR; with 4 counted users
            // it gives OK.
            if (users.Count >= ConfigManager.GetConfig().NumeroLicencias)
            {
                return new DataBaseResponse { dataBaseState = DataBaseState.ERROR };
            }
            return new DataBaseResponse { dataBaseState = DataBaseState.OK };
        }

        public async Task<DataBaseResponse> CreateUser(AppUser appUser, string password)
        {
            // Username match ignores case, so "Ana" and "ana" count as the same user. A match
            // returns DUPLICATED without calling CreateAsync.
            var user = await this._applicationDbContext.Users.FirstOrDefaultAsync(i => i.UserName.ToLower() == appUser.UserName.ToLower());
            if (user == null)
            {
                var result = await _userManager.CreateAsync(appUser, password);
                if (result.Succeeded)
                {
                    return new DataBaseResponse { dataBaseState = DataBaseState.OK };
                }
                return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, RawData = result };
            }
            return new DataBaseResponse { dataBaseState = DataBaseState.DUPLICATED };
        }

        public async Task<DataBaseResponse> AsingRoleToUser(string Role, string email)
        {
            // The user is found by email. The role itself is not created here, so adding a role
            // that does not exist fails with ERROR. A user who already holds the role gets
            // DUPLICATED.
            var user = await _userManager.FindByEmailAsync(email);
            if (!await _userManager.IsInRoleAsync(user, Role))
            {
                _logger.LogInformation("Adding " + email + " to " + Role + " role");
                var result = await _userManager.AddToRoleAsync(user, Role);
                if (result.Succeeded)
                {
                    return new DataBaseResponse { dataBaseState = DataBaseState.OK };
                }
                return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, RawData = result };
            }
            return new DataBaseResponse { dataBaseState = DataBaseState.DUPLICATED, Mensaje = "El usuario ya tiene el rol" };
        }

        public async Task<DataBaseResponse> Usuarios(bool isAdmin)
        {
            // Loads every user, then calls GetRolesAsync once per user, so the cost grows with the
            // user count.
            var result = _userManager.Users;
            var usuarios = await result.ToListAsync();
            List<UserViewModel> usuarios_ = new List<UserViewModel>();
            foreach (var usuario in usuarios)
            {
                var roles = await _userManager.GetRolesAsync(usuario);

                // This branch hides ELIMINADO users from non-admin callers, unless the user holds
                // both NorroRo_Admin and NorroRo_UserManager.
                if (!(roles.Contains("NorroRo_Admin") && roles.Contains("NorroRo_UserManager")) && !isAdmin && (usuario.Estatus == ESTATUS.ELIMINADO))
                {
                    continue;
                }
                else if (roles.Contains("NorroRo_Admin") && !isAdmin)
                {
                    continue;
                }

                usuarios_.Add(new UserViewModel
                {
                    Apellido = usuario.Apellido,
                    Estatus = usuario.Estatus,
                    Iniciales = usuario.Iniciales,
                    Nombre = usuario.Nombre,
                    Roles = roles.ToArray(),
                    Telefono = usuario.Telefono,
                    UserId = usuario.Id,
                    UserName = usuario.UserName
                });
            }
            // RawData is a List<UserViewModel>, with Roles copied into an array per user.
            return new DataBaseResponse { dataBaseState = DataBaseState.OK, RawData = usuarios_ };
        }

        public async Task<DataBaseResponse> UpdateStatusUser(string email, ESTATUS estatus)
        {
            //Recuperamos el usuario
            var user = await _userManager.FindByEmailAsync(email);
            // Estatus is the field that CheckLicenses and UserActive filter on, so changing it
            // here changes license use and who passes UserActive.
            user.Estatus = estatus;
            //Realizar el cambio.
            var result = await _userManager.UpdateAsync(user);
            if (result.Succeeded)
            {
                return new DataBaseResponse { dataBaseState = DataBaseState.OK };
            }
            return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, RawData = result };
        }

        public async Task<DataBaseResponse> UpdatePasswordUser(string email, string newPassword)
        {
            //Recuperamos el usuario
            var user = await _userManager.FindByEmailAsync(email);
            //Generamos el token para actualizar la contraseña
            string token = await _userManager.GeneratePasswordResetTokenAsync(user);
            //Realizar el cambio.
            var result = await _userManager.ResetPasswordAsync(user, token, newPassword);
            //Finalizar
            if (result.Succeeded)
            {
                return new DataBaseResponse { dataBaseState = DataBaseState.OK };
            }
            return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, RawData = result };
        }

        /// <summary>
        /// Same reset flow as the email overload, for a caller that already holds the AppUser.
        /// </summary>
        public async Task<DataBaseResponse> UpdatePasswordUser(AppUser user, string newPassword)
        {
            //Generamos el token para actualizar la contraseña
            string token = await _userManager.GeneratePasswordResetTokenAsync(user);
            //Realizar el cambio.
            var result = await _userManager.ResetPasswordAsync(user, token, newPassword);
            //Finalizar
            if (result.Succeeded)
            {
                return new DataBaseResponse { dataBaseState = DataBaseState.OK };
            }
            return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, RawData = result };
        }

        public async Task<DataBaseResponse> UpdatePasswordUser(string email, string oldPassword, string newPassword)
        {
            var user = await _userManager.FindByEmailAsync(email);
            // Unlike the reset overloads, ChangePasswordAsync fails unless oldPassword matches the
            // current password.
            var result = await _userManager.ChangePasswordAsync(user, oldPassword, newPassword);
            if (result.Succeeded)
            {
                return new DataBaseResponse { dataBaseState = DataBaseState.OK };
            }
            return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, RawData = result };
        }

        public async Task<DataBaseResponse> UpdateRol(string email, string rol)
        {
            var user = await _userManager.FindByEmailAsync(email);
            // Leaves the user with a single role. A user in [A, B] asked for C ends with [C]. If
            // the user already holds the requested role, OK returns early and the other roles
            // stay, so [A, B] asked for A keeps [A, B].
            if (await _userManager.IsInRoleAsync(user, rol)) return new DataBaseResponse { dataBaseState = DataBaseState.OK };
            // The result of creating a missing role is not checked; any failure shows up through
            // AddToRoleAsync below.
            if (!await _roleManager.RoleExistsAsync(rol)) await _roleManager.CreateAsync(new IdentityRole<Guid> { Name = rol});
            await _userManager.RemoveFromRolesAsync(user, await _userManager.GetRolesAsync(user));
            var result = await _userManager.AddToRoleAsync(user, rol);
            if (result.Succeeded)
            {
                return new DataBaseResponse { dataBaseState = DataBaseState.OK };
            }
            return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, RawData = result };
        }

        public async Task<DataBaseResponse> UpdateRol(AppUser user, string rol)
        {
            // Same single-role replacement as the email overload, on an AppUser already loaded.
            if (await _userManager.IsInRoleAsync(user, rol)) return new DataBaseResponse { dataBaseState = DataBaseState.OK };
            if (!await _roleManager.RoleExistsAsync(rol)) await _roleManager.CreateAsync(new IdentityRole<Guid> { Name = rol });
            await _userManager.RemoveFromRolesAsync(user, await _userManager.GetRolesAsync(user));
            var result = await _userManager.AddToRoleAsync(user, rol);
            if (result.Succeeded)
            {
                return new DataBaseResponse { dataBaseState = DataBaseState.OK };
            }
            return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, RawData = result };
        }

        public async Task<DataBaseResponse> UpdateRoles(AppUser user, string[] roles)
        {
            // This list of roles is read before any missing roles are created. The removal loop
            // therefore walks every role that existed before the call, and a role created by this
            // call cannot be held yet anyway.
            var roles_ = await _roleManager.Roles.ToListAsync();
            foreach (var rol in roles)
            {
                if (!await _roleManager.RoleExistsAsync(rol)) await _roleManager.CreateAsync(new IdentityRole<Guid> { Name = rol });
            }
            IdentityResult? result = null;
            foreach(var rol in roles_)
            {
                // Each removal result is overwritten, so failures from roles the user did not hold
                // have no effect. Only the AddToRolesAsync result decides OK or ERROR.
                result = await _userManager.RemoveFromRoleAsync(user, rol.Name);
            }
            result = await _userManager.AddToRolesAsync(user, roles);
            if(result.Succeeded) return new DataBaseResponse { dataBaseState = DataBaseState.OK };
            return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, RawData = result };
        }

        public async Task<DataBaseResponse> GetRole(AppUser user)
        {
            var roles = await _userManager.GetRolesAsync(user);
            if (roles.Count == 0) return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, Mensaje = "El usuario no pertenece a ningun rol" };
            // With several roles only the first in GetRolesAsync's list is returned, and it goes
            // in Mensaje rather than RawData.
            string rol = roles.First();
            return new DataBaseResponse { dataBaseState = DataBaseState.OK, Mensaje = rol};
        }

        public async Task<DataBaseResponse> UpdatedUser(AppUser appUser)
        {
            // Saves whatever fields the caller changed on appUser through UserManager, and reports
            // Identity errors in RawData.
            var result = await _userManager.UpdateAsync(appUser);
            if (result.Succeeded)
            {
                return new DataBaseResponse { dataBaseState = DataBaseState.OK };
            }
            return new DataBaseResponse { dataBaseState = DataBaseState.ERROR, RawData = result };
        }

        public async Task<DataBaseResponse> GetUserByEmail(string email)
        {
            // The match ignores case, and AsNoTracking means the returned entity is not tracked.
            // Edits to it are not picked up by SaveChangesAsync on this context.
            var user = await this._applicationDbContext.Users.AsNoTracking().FirstOrDefaultAsync(i => i.Email.ToLower() == email.ToLower());
            if (user == null) return new DataBaseResponse { dataBaseState = DataBaseState.NOT_EXIST, Mensaje = "Usurio no existe" };
            return new DataBaseResponse { dataBaseState = DataBaseState.OK, RawData = user };
        }

        public async Task<DataBaseResponse> UserActive(string userName)
        {
            try
            {
                // The query already keeps only ACTIVO users, so an INACTIVO user gives
                // NOT_EXIST here rather than DISABLED. Any exception is logged
                // and also reported as NOT_EXIST.
                var user = await this._applicationDbContext.Users.AsNoTracking().FirstOrDefaultAsync(i => i.NormalizedUserName == userName.ToUpper() && i.Estatus == ESTATUS.ACTIVO);
                if (user == null) return new DataBaseResponse { dataBaseState = DataBaseState.NOT_EXIST, Mensaje = "Usuario no válido" };
                if (user.Estatus == ESTATUS.INACTIVO) return new DataBaseResponse { dataBaseState = DataBaseState.DISABLED, RawData = user };
                return new DataBaseResponse { dataBaseState = DataBaseState.OK, RawData = user };
            }
            catch (Exception ex)
            {
                this._logger.LogError(ex, "UserActive");
                return new DataBaseResponse { dataBaseState = DataBaseState.NOT_EXIST, Mensaje = "Usuario no válido" };
            }
        }

        public async Task<DataBaseResponse> GetUserById(Guid id)
        {
            // Unlike GetUserByEmail, this query tracks the entity, so changes to RawData can be
            // saved through the same context.
            var user = await this._applicationDbContext.Users.FirstOrDefaultAsync(i => i.Id.Equals(id));
            if (user == null) return new DataBaseResponse { dataBaseState = DataBaseState.NOT_EXIST, Mensaje = "Usurio no existe" };
            return new DataBaseResponse { dataBaseState = DataBaseState.OK, RawData = user };
        }

        public async Task<AppUser> GetUserByIdDirect(Guid id)
        {
            var user = await this._applicationDbContext.Users.FirstOrDefaultAsync(i => i.Id.Equals(id));
            // A missing user yields an empty AppUser instead of null, so callers cannot use a null
            // check to tell that no user was found.
            if (user == null) return new AppUser();
            return user;
        }

        public async Task<DataBaseResponse> GetUserByUserName(string userName)
        {
            // The username match ignores case, as in CreateUser; this query tracks the entity.
            var user = await this._applicationDbContext.Users.FirstOrDefaultAsync(i => i.UserName.ToLower() == userName.ToLower());
            if (user == null) return new DataBaseResponse { dataBaseState = DataBaseState.NOT_EXIST, Mensaje = "Usurio no existe" };
            return new DataBaseResponse { dataBaseState = DataBaseState.OK, RawData = user };
        }

        /// <summary>
        /// Marks the session as ended by setting IsLogin to INACTIVO. LastLogin is also stamped,
        /// so it records the logout time.
        /// </summary>
        public async Task<bool> LogoutConcurrent(ClaimsPrincipal User) 
        {
            // The user is resolved from the claims principal through UserManager.
            var user = await this._userManager.GetUserAsync(User);
            user.IsLogin = ESTATUS.INACTIVO;
            user.LastLogin = DateTime.Now;
            // Marking the entry Modified makes SaveChangesAsync write all of its columns. The
            // method returns true when at least one row was saved.
            this._applicationDbContext.Entry<AppUser>(user).State = EntityState.Modified;
            return (await this._applicationDbContext.SaveChangesAsync()) > 0;
        }

        public async Task<bool> LoginConcurrent(string userName)
        {
            // Sets the flag that IsLoginConcurrent reads, and stamps LastLogin as the start of the
            // 30-minute window.
            var user = await this._applicationDbContext.Users.FirstOrDefaultAsync(i => i.UserName.ToLower() == userName.ToLower());
            user.IsLogin = ESTATUS.ACTIVO;
            user.LastLogin= DateTime.Now;
            this._applicationDbContext.Entry<AppUser>(user).State = EntityState.Modified;
            return (await this._applicationDbContext.SaveChangesAsync()) > 0;
        }

        public bool IsLoginConcurrent(AppUser user)
        {
            if (user.IsLogin == null || user.IsLogin == ESTATUS.INACTIVO) return false;
            // Counts as a live session only while the stamp is under 30 minutes old. A stamp 20
            // minutes old gives true; one 45 minutes old gives false, so a login that is no longer
            // refreshed expires without a logout.
            return (DateTime.Now - user.LastLogin.Value).TotalMinutes < 30;
        }

        /// <summary>
        /// Called with the current principal to slide the 30-minute window forward. It returns
        /// false for an unauthenticated principal or a user whose IsLogin is not ACTIVO.
        /// </summary>
        public bool UpdateLoginConcurrent(ClaimsPrincipal user) 
        {
            if (user.Identity.IsAuthenticated)
            { 
                var appUser = this._applicationDbContext.Users.FirstOrDefault(i => i.UserName.ToLower() == user.Identity.Name.ToLower());
                if (appUser.IsLogin == ESTATUS.ACTIVO)
                {
                    appUser.LastLogin = DateTime.Now;
                    this._applicationDbContext.Entry<AppUser>(appUser).State = EntityState.Modified;
                    // Uses the synchronous SaveChanges, unlike the async login and logout methods;
                    // true means at least one row was written.
                    return this._applicationDbContext.SaveChanges() > 0;
                }
            }
            return false;
        }
    }
}
