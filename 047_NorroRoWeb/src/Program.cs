using Microsoft.AspNetCore.Identity;
using Microsoft.EntityFrameworkCore;
using NorroRo.Common;
using NorroRo.Common.Config;
using NorroRo.Config;
using NorroRo.Core.Middleware;
using NorroRo.Core.Services;
using NorroRo.Core.ServicesHub;
using NorroRo.Database.Models;
using NorroRo.Database.Models.SeedingData;
using NorroRo.Web;
using WELTEZO.WebAuth.Models;
using WELTEZO.WebAuth.Models.Entities;

// SQLite through Debian's libsqlite3, which takes the double-quoted strings of 022's SQLite writers.
SQLitePCL.raw.SetProvider(new SQLitePCL.SQLite3Provider_sqlite3());

// 023's model stores local times (DateTime.Now), which Npgsql takes only with its legacy timestamps.
AppContext.SetSwitch("Npgsql.EnableLegacyTimestampBehavior", true);

var builder = WebApplication.CreateBuilder(args);

// The database on the server that 021 names (NORRORO_DB_SERVER, else the installation's own), at
// the connection string NorroRo of the settings.
builder.Services.AddDbContext<ApplicationDbContext>((servicios, opciones) =>
{
    string conexion = servicios.GetRequiredService<IConfiguration>().GetConnectionString("NorroRo");
    switch (ConfigManager.GetConfig().TypeServerDataBase)
    {
        case TypeServerDataBase.POSTGRESQL: opciones.UseNpgsql(conexion); break;
        case TypeServerDataBase.MYSQL: opciones.UseMySQL(conexion); break;
        case TypeServerDataBase.SQLSERVER: opciones.UseSqlServer(conexion); break;
        case TypeServerDataBase.ORACLE: opciones.UseOracle(conexion); break;
        case TypeServerDataBase.SQLITE: opciones.UseSqlite(conexion); break;
        default: throw new NotSupportedException("Servidor de base de datos no soportado: " + ConfigManager.GetConfig().TypeServerDataBase);
    }
});

// Identity on 023's users and roles, signed in by cookie; the hub's policy: a signed-in user in one
// of the roles that the seeding creates.
builder.Services.AddIdentity<AppUser, IdentityRole<Guid>>()
    .AddEntityFrameworkStores<ApplicationDbContext>()
    .AddDefaultTokenProviders();
builder.Services.ConfigureApplicationCookie(cookie => cookie.LoginPath = ConfigManager.GetPathString());
builder.Services.AddAuthorization(opciones => opciones.AddPolicy("NORRORO_USER", politica => politica.RequireAuthenticatedUser()
    .RequireRole("NorroRo_Admin", "NorroRo_Manager", "NorroRo_User", "NorroRo_Inspeccion", "NorroRo_Monitoreo", "NorroRo_Analisis")));

builder.Services.AddSignalR();

// The installation's cultures; the culture cookie is written back by 022's middleware.
builder.Services.Configure<RequestLocalizationOptions>(opciones =>
{
    string[] idiomas = ConfigManager.GetConfig().Idiomas;
    opciones.SetDefaultCulture(idiomas[0]).AddSupportedCultures(idiomas).AddSupportedUICultures(idiomas);
});
builder.Services.AddTransient<RequestLocalizationCookiesMiddleware>();

builder.Services.AddHostedService<QueueWorker>();

var app = builder.Build();

// The folders of the settings, where relative, lie beside the program.
foreach (string clave in new[] { "TMP_SISTEMA", "PATM", "EVENTOS", "MONITOR" })
    app.Configuration[clave] = Path.GetFullPath(app.Configuration[clave], AppContext.BaseDirectory);

DbInitializer.Initialize(app);

// The evaluation core, where the settings name one (CORE_EVALUACION: PATM or RCORE), stored as an
// administrator stores it.
if (Enum.TryParse(app.Configuration["CORE_EVALUACION"], out CORE_EVALUACION core))
{
    using IServiceScope ambito = app.Services.CreateScope();
    await new ConfigurationService(app.Logger, ambito.ServiceProvider.GetRequiredService<ApplicationDbContext>()).SetCoreType(core);
}

app.UseRequestLocalization();
app.UseRequestLocalizationCookies();
app.UseMiddleware<NoCacheMiddleware>();
app.UseAuthentication();
app.UseAuthorization();

// Sign-in and sign-out through AuthService (LoginViewModel as a JSON body).
app.MapPost(ConfigManager.GetPathString(), async (LoginViewModel model, UserManager<AppUser> usuarios, SignInManager<AppUser> sesiones, ApplicationDbContext contexto, ILogger<AuthService> logger) =>
{
    var auth = new AuthService(logger, usuarios, sesiones, contexto);
    DataBaseResponse respuesta = await auth.LogIn(model);
    if (respuesta.dataBaseState != DataBaseState.OK)
        return Results.Problem(respuesta.Mensaje, statusCode: StatusCodes.Status401Unauthorized);
    await auth.LoginConcurrent(model.Username);
    return Results.Ok();
});
app.MapPost("/Account/Logout", async (HttpContext http, UserManager<AppUser> usuarios, SignInManager<AppUser> sesiones, ApplicationDbContext contexto, ILogger<AuthService> logger) =>
{
    await new AuthService(logger, usuarios, sesiones, contexto).LogoutConcurrent(http.User);
    await sesiones.SignOutAsync();
    return Results.Ok();
}).RequireAuthorization();

app.MapHub<NotificationHub>("/notificationHub");

app.Run();
