/*
 * Up builds the whole starting schema in one pass. Tables with no foreign key come first, then the
 * tables that point at them, each after the table it references, and every index comes last. A
 * foreign key needs its principal table, so reordering can make the migration fail. Most
 * references cascade, so deleting a portfolio removes its evaluations and their results, its
 * policies with their layers and locations, and the inspections of those locations. Portfolio,
 * user and reference ids in the queue, notification and campaign tables have no foreign key, so
 * the database checks nothing about them.
 */
using System;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Migrations;
using Npgsql.EntityFrameworkCore.PostgreSQL.Metadata;
using NorroRo.Database.Models;

#nullable disable

namespace NorroRo.Database.Migrations
{
    /// <summary>
    /// Creates the 20 tables that Down drops. Column types are left to the provider that applies
    /// the migration; key columns are identities on SQL Server, SQLite and PostgreSQL.
    /// </summary>
    [DbContext(typeof(ApplicationDbContext))]
    [Migration("20261214233152_InitialCreate")]
    public partial class InitialCreate : Migration
    {
        /// <inheritdoc />
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // Id is a Guid with no value-generation annotation, so the database does not fill it,
            // and every insert must carry its own value.
            migrationBuilder.CreateTable(
                name: "AspNetRoles",
                columns: table => new
                {
                    Id = table.Column<Guid>(nullable: false),
                    Name = table.Column<string>(maxLength: 256, nullable: true),
                    NormalizedName = table.Column<string>(maxLength: 256, nullable: true),
                    ConcurrencyStamp = table.Column<string>(nullable: true)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_AspNetRoles", x => x.Id);
                });

            // Every text column is nullable, so a user row can exist without a name, email or
            // password hash. Besides the Guid key, the required columns are Estatus, IsLogin (an
            // int, not a bool), the four booleans and AccessFailedCount. LastLogin and LockoutEnd
            // stay null until set.
            migrationBuilder.CreateTable(
                name: "AspNetUsers",
                columns: table => new
                {
                    Id = table.Column<Guid>(nullable: false),
                    Nombre = table.Column<string>(nullable: true),
                    Apellido = table.Column<string>(nullable: true),
                    Iniciales = table.Column<string>(nullable: true),
                    Telefono = table.Column<string>(nullable: true),
                    Estatus = table.Column<int>(nullable: false),
                    IsLogin = table.Column<int>(nullable: false),
                    LastLogin = table.Column<DateTime>(nullable: true),
                    UserName = table.Column<string>(maxLength: 256, nullable: true),
                    NormalizedUserName = table.Column<string>(maxLength: 256, nullable: true),
                    Email = table.Column<string>(maxLength: 256, nullable: true),
                    NormalizedEmail = table.Column<string>(maxLength: 256, nullable: true),
                    EmailConfirmed = table.Column<bool>(nullable: false),
                    PasswordHash = table.Column<string>(nullable: true),
                    SecurityStamp = table.Column<string>(nullable: true),
                    ConcurrencyStamp = table.Column<string>(nullable: true),
                    PhoneNumber = table.Column<string>(nullable: true),
                    PhoneNumberConfirmed = table.Column<bool>(nullable: false),
                    TwoFactorEnabled = table.Column<bool>(nullable: false),
                    LockoutEnd = table.Column<DateTimeOffset>(nullable: true),
                    LockoutEnabled = table.Column<bool>(nullable: false),
                    AccessFailedCount = table.Column<int>(nullable: false)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_AspNetUsers", x => x.Id);
                });

            // CP is an int and its index at the end is not unique, so one code can have several
            // rows, and each row needs both coordinate pairs. On PostgreSQL the key is generated
            // by default, so an insert may still supply an Id. On SQL Server an explicit Id is
            // refused unless identity insert is switched on.
            migrationBuilder.CreateTable(
                name: "TB_CodigoPostal",
                columns: table => new
                {
                    Id = table.Column<int>(nullable: false)
                        .Annotation("SqlServer:Identity", "1, 1")
                        .Annotation("Sqlite:Autoincrement", true)
                        .Annotation("Npgsql:ValueGenerationStrategy", NpgsqlValueGenerationStrategy.IdentityByDefaultColumn),
                    CP = table.Column<int>(nullable: false),
                    LongitudFPL = table.Column<double>(nullable: false),
                    LatitudFPL = table.Column<double>(nullable: false),
                    LongitudEPL = table.Column<double>(nullable: false),
                    LatitudEPL = table.Column<double>(nullable: false)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_TB_CodigoPostal", x => x.Id);
                });

            // Both columns are nullable and Key has no unique index, so two rows may share a key
            // and a lookup by key can match several rows. Configuration holds up to 20000
            // characters.
            migrationBuilder.CreateTable(
                name: "TB_Configuracion",
                columns: table => new
                {
                    ConfiguracionId = table.Column<int>(nullable: false)
                        .Annotation("SqlServer:Identity", "1, 1")
                        .Annotation("Sqlite:Autoincrement", true)
                        .Annotation("Npgsql:ValueGenerationStrategy", NpgsqlValueGenerationStrategy.IdentityByDefaultColumn),
                    Key = table.Column<string>(maxLength: 250, nullable: true),
                    Configuration = table.Column<string>(maxLength: 20000, nullable: true)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_TB_Configuracion", x => x.ConfiguracionId);
                });

            // Only the key, Latitud and Longitud are required; every text part of the address is
            // optional. CP here is text of up to 50 characters, while TB_CodigoPostal stores it as
            // an int. Matching the two needs a conversion, and the int side cannot keep leading
            // zeros.
            migrationBuilder.CreateTable(
                name: "TB_Localizacion",
                columns: table => new
                {
                    LocalizacionId = table.Column<int>(nullable: false)
                        .Annotation("SqlServer:Identity", "1, 1")
                        .Annotation("Sqlite:Autoincrement", true)
                        .Annotation("Npgsql:ValueGenerationStrategy", NpgsqlValueGenerationStrategy.IdentityByDefaultColumn),
                    DireccionQuery = table.Column<string>(maxLength: 500, nullable: true),
                    Direccion = table.Column<string>(maxLength: 250, nullable: true),
                    Latitud = table.Column<double>(nullable: false),
                    Longitud = table.Column<double>(nullable: false),
                    Calle = table.Column<string>(maxLength: 250, nullable: true),
                    Numero = table.Column<string>(maxLength: 50, nullable: true),
                    Colonia = table.Column<string>(maxLength: 250, nullable: true),
                    CP = table.Column<string>(maxLength: 50, nullable: true),
                    Localidad = table.Column<string>(maxLength: 250, nullable: true),
                    Estado = table.Column<string>(maxLength: 250, nullable: true),
                    Pais = table.Column<string>(maxLength: 250, nullable: true),
                    Confiabilidad = table.Column<string>(maxLength: 50, nullable: true)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_TB_Localizacion", x => x.LocalizacionId);
                });

            // CarteraId is optional and IdReferencia is required, and neither has a foreign key,
            // so a notification stays after the row it names is deleted. NotificacionId is a Guid
            // that the inserting side must provide.
            migrationBuilder.CreateTable(
                name: "TB_Notificacion",
                columns: table => new
                {
                    NotificacionId = table.Column<Guid>(nullable: false),
                    TipoNotificacion = table.Column<int>(nullable: false),
                    Mensaje = table.Column<string>(nullable: true),
                    FechaCreacion = table.Column<DateTime>(nullable: false),
                    IdReferencia = table.Column<int>(nullable: false),
                    CarteraId = table.Column<int>(nullable: true)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_TB_Notificacion", x => x.NotificacionId);
                });

            // Every column but PATM and Core is required. CarteraId, ReferenceId and AppUserId are
            // plain values with no foreign key, so deleting the portfolio or the user leaves the
            // queue entry in place.
            migrationBuilder.CreateTable(
                name: "TB_Queue",
                columns: table => new
                {
                    QueueId = table.Column<Guid>(nullable: false),
                    Porcentaje = table.Column<double>(nullable: false),
                    FechaInicio = table.Column<DateTime>(nullable: false),
                    FechaUpdate = table.Column<DateTime>(nullable: false),
                    Tipo = table.Column<int>(nullable: false),
                    CarteraId = table.Column<int>(nullable: false),
                    ReferenceId = table.Column<int>(nullable: false),
                    AppUserId = table.Column<Guid>(nullable: false),
                    ProcesoPID = table.Column<int>(nullable: false),
                    PATM = table.Column<string>(nullable: true),
                    Ramo = table.Column<int>(nullable: false),
                    Core = table.Column<int>(nullable: true),
                    TipoCartera = table.Column<int>(nullable: false)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_TB_Queue", x => x.QueueId);
                });

            // Claim ids are ints generated by the database, unlike the Guid keys of roles and
            // users.
            migrationBuilder.CreateTable(
                name: "AspNetRoleClaims",
                columns: table => new
                {
                    Id = table.Column<int>(nullable: false)
                        .Annotation("SqlServer:Identity", "1, 1")
                        .Annotation("Sqlite:Autoincrement", true)
                        .Annotation("Npgsql:ValueGenerationStrategy", NpgsqlValueGenerationStrategy.IdentityByDefaultColumn),
                    RoleId = table.Column<Guid>(nullable: false),
                    ClaimType = table.Column<string>(nullable: true),
                    ClaimValue = table.Column<string>(nullable: true)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_AspNetRoleClaims", x => x.Id);
                    // Deleting a role deletes its claim rows with it.
                    table.ForeignKey(
                        name: "FK_AspNetRoleClaims_AspNetRoles_RoleId",
                        column: x => x.RoleId,
                        principalTable: "AspNetRoles",
                        principalColumn: "Id",
                        onDelete: ReferentialAction.Cascade);
                });

            migrationBuilder.CreateTable(
                name: "AspNetUserClaims",
                columns: table => new
                {
                    Id = table.Column<int>(nullable: false)
                        .Annotation("SqlServer:Identity", "1, 1")
                        .Annotation("Sqlite:Autoincrement", true)
                        .Annotation("Npgsql:ValueGenerationStrategy", NpgsqlValueGenerationStrategy.IdentityByDefaultColumn),
                    UserId = table.Column<Guid>(nullable: false),
                    ClaimType = table.Column<string>(nullable: true),
                    ClaimValue = table.Column<string>(nullable: true)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_AspNetUserClaims", x => x.Id);
                    // Likewise, a user's claims are deleted with the user.
                    table.ForeignKey(
                        name: "FK_AspNetUserClaims_AspNetUsers_UserId",
                        column: x => x.UserId,
                        principalTable: "AspNetUsers",
                        principalColumn: "Id",
                        onDelete: ReferentialAction.Cascade);
                });

            migrationBuilder.CreateTable(
                name: "AspNetUserLogins",
                columns: table => new
                {
                    LoginProvider = table.Column<string>(nullable: false),
                    ProviderKey = table.Column<string>(nullable: false),
                    ProviderDisplayName = table.Column<string>(nullable: true),
                    UserId = table.Column<Guid>(nullable: false)
                },
                constraints: table =>
                {
                    // The key is the provider and the provider's key, not the user. One external
                    // login can belong to at most one user, while a user may have several, found
                    // through the UserId index.
                    table.PrimaryKey("PK_AspNetUserLogins", x => new { x.LoginProvider, x.ProviderKey });
                    table.ForeignKey(
                        name: "FK_AspNetUserLogins_AspNetUsers_UserId",
                        column: x => x.UserId,
                        principalTable: "AspNetUsers",
                        principalColumn: "Id",
                        onDelete: ReferentialAction.Cascade);
                });

            migrationBuilder.CreateTable(
                name: "AspNetUserRoles",
                columns: table => new
                {
                    UserId = table.Column<Guid>(nullable: false),
                    RoleId = table.Column<Guid>(nullable: false)
                },
                constraints: table =>
                {
                    // Because the pair is the key, a user can hold a given role only once, and a
                    // second insert fails. Lookups by user use the key's leading column; the
                    // RoleId index created later serves lookups from the role side.
                    table.PrimaryKey("PK_AspNetUserRoles", x => new { x.UserId, x.RoleId });
                    // Both links cascade. Deleting a role removes it from every user, and deleting
                    // a user drops all its role links.
                    table.ForeignKey(
                        name: "FK_AspNetUserRoles_AspNetRoles_RoleId",
                        column: x => x.RoleId,
                        principalTable: "AspNetRoles",
                        principalColumn: "Id",
                        onDelete: ReferentialAction.Cascade);
                    table.ForeignKey(
                        name: "FK_AspNetUserRoles_AspNetUsers_UserId",
                        column: x => x.UserId,
                        principalTable: "AspNetUsers",
                        principalColumn: "Id",
                        onDelete: ReferentialAction.Cascade);
                });

            migrationBuilder.CreateTable(
                name: "AspNetUserTokens",
                columns: table => new
                {
                    UserId = table.Column<Guid>(nullable: false),
                    LoginProvider = table.Column<string>(nullable: false),
                    Name = table.Column<string>(nullable: false),
                    Value = table.Column<string>(nullable: true)
                },
                constraints: table =>
                {
                    // A user holds one value per provider and name. Storing the same triple again
                    // must update the row, because a second insert breaks the key.
                    table.PrimaryKey("PK_AspNetUserTokens", x => new { x.UserId, x.LoginProvider, x.Name });
                    table.ForeignKey(
                        name: "FK_AspNetUserTokens_AspNetUsers_UserId",
                        column: x => x.UserId,
                        principalTable: "AspNetUsers",
                        principalColumn: "Id",
                        onDelete: ReferentialAction.Cascade);
                });

            // Identificador is required, up to 255 characters, and has no unique index. CarteraId
            // is required but has no foreign key, so a campaign keeps the value after its
            // portfolio is deleted.
            migrationBuilder.CreateTable(
                name: "TB_Campania",
                columns: table => new
                {
                    CampaniaId = table.Column<int>(nullable: false)
                        .Annotation("SqlServer:Identity", "1, 1")
                        .Annotation("Sqlite:Autoincrement", true)
                        .Annotation("Npgsql:ValueGenerationStrategy", NpgsqlValueGenerationStrategy.IdentityByDefaultColumn),
                    Identificador = table.Column<string>(maxLength: 255, nullable: false),
                    Inicio = table.Column<DateTime>(nullable: false),
                    Fin = table.Column<DateTime>(nullable: false),
                    Estatus = table.Column<int>(nullable: false),
                    AppUserId = table.Column<Guid>(nullable: false),
                    CarteraId = table.Column<int>(nullable: false)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_TB_Campania", x => x.CampaniaId);
                    table.ForeignKey(
                        name: "FK_TB_Campania_AspNetUsers_AppUserId",
                        column: x => x.AppUserId,
                        principalTable: "AspNetUsers",
                        principalColumn: "Id",
                        onDelete: ReferentialAction.Cascade);
                });

            // Cartera (the name) is required, and the unique index at the end makes it unique
            // across all users. CustomFields holds up to 20000 characters, and IsAQuote must be
            // set on insert.
            migrationBuilder.CreateTable(
                name: "TB_Cartera",
                columns: table => new
                {
                    CarteraId = table.Column<int>(nullable: false)
                        .Annotation("SqlServer:Identity", "1, 1")
                        .Annotation("Sqlite:Autoincrement", true)
                        .Annotation("Npgsql:ValueGenerationStrategy", NpgsqlValueGenerationStrategy.IdentityByDefaultColumn),
                    Cartera = table.Column<string>(maxLength: 255, nullable: false),
                    Cliente = table.Column<string>(maxLength: 255, nullable: true),
                    TipoCartera = table.Column<int>(nullable: false),
                    FechaCreacion = table.Column<DateTime>(nullable: false),
                    Moneda = table.Column<int>(nullable: false),
                    Estatus = table.Column<int>(maxLength: 50, nullable: false),
                    AppUserId = table.Column<Guid>(nullable: false),
                    CustomFields = table.Column<string>(maxLength: 20000, nullable: true),
                    IsAQuote = table.Column<bool>(nullable: false)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_TB_Cartera", x => x.CarteraId);
                    // No onDelete is given here, which leaves no referential action. A user who
                    // still owns portfolios cannot be deleted until those portfolios are removed,
                    // whereas the user's evaluations, policies and campaigns cascade.
                    table.ForeignKey(
                        name: "FK_TB_Cartera_AspNetUsers_AppUserId",
                        column: x => x.AppUserId,
                        principalTable: "AspNetUsers",
                        principalColumn: "Id");
                });

            // PolizasId, Temporalidades, Periodos, Escenario and Amenaza are text with no length
            // limit. The two result files are stored as byte arrays in the row itself. Recargo,
            // FechaCorte and FechaFinalizacion are optional; the other dates and every int column
            // are required.
            migrationBuilder.CreateTable(
                name: "TB_Evaluacion",
                columns: table => new
                {
                    EvaluacionId = table.Column<int>(nullable: false)
                        .Annotation("SqlServer:Identity", "1, 1")
                        .Annotation("Sqlite:Autoincrement", true)
                        .Annotation("Npgsql:ValueGenerationStrategy", NpgsqlValueGenerationStrategy.IdentityByDefaultColumn),
                    Identificador = table.Column<string>(nullable: true),
                    Recargo = table.Column<double>(nullable: true),
                    AppUserId = table.Column<Guid>(nullable: false),
                    FechaCreacion = table.Column<DateTime>(nullable: false),
                    FechaEvaluacion = table.Column<DateTime>(nullable: false),
                    FechaCorte = table.Column<DateTime>(nullable: true),
                    FechaFinalizacion = table.Column<DateTime>(nullable: true),
                    CarteraId = table.Column<int>(nullable: false),
                    PolizasId = table.Column<string>(nullable: true),
                    TipoEvaluacion = table.Column<int>(nullable: false),
                    Estatus = table.Column<int>(nullable: false),
                    Scope = table.Column<int>(nullable: false),
                    Temporalidades = table.Column<string>(nullable: true),
                    Periodos = table.Column<string>(nullable: true),
                    Escenario = table.Column<string>(nullable: true),
                    Amenaza = table.Column<string>(nullable: true),
                    Ramos = table.Column<int>(nullable: false),
                    ArchivoResultadosSismo = table.Column<byte[]>(nullable: true),
                    ArchivoResultadosHidro = table.Column<byte[]>(nullable: true),
                    Resultados = table.Column<string>(maxLength: 20000, nullable: true),
                    Regulatoria = table.Column<int>(nullable: false),
                    ZonaAgrupacionSismo = table.Column<string>(nullable: true),
                    ZonaAgrupacionHidro = table.Column<string>(nullable: true)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_TB_Evaluacion", x => x.EvaluacionId);
                    // Two cascade paths lead here: deleting the user or deleting the portfolio
                    // removes the evaluation, and with it its TB_Resultado rows.
                    table.ForeignKey(
                        name: "FK_TB_Evaluacion_AspNetUsers_AppUserId",
                        column: x => x.AppUserId,
                        principalTable: "AspNetUsers",
                        principalColumn: "Id",
                        onDelete: ReferentialAction.Cascade);
                    table.ForeignKey(
                        name: "FK_TB_Evaluacion_TB_Cartera_CarteraId",
                        column: x => x.CarteraId,
                        principalTable: "TB_Cartera",
                        principalColumn: "CarteraId",
                        onDelete: ReferentialAction.Cascade);
                });

            // NumPoliza is optional and has no unique index, so the same number can repeat within
            // a portfolio or across portfolios. TipoPoliza and Ramo are required ints. The XML
            // writer uses them to split independent from collective policies and to filter by
            // line.
            migrationBuilder.CreateTable(
                name: "TB_Poliza",
                columns: table => new
                {
                    PolizaId = table.Column<int>(nullable: false)
                        .Annotation("SqlServer:Identity", "1, 1")
                        .Annotation("Sqlite:Autoincrement", true)
                        .Annotation("Npgsql:ValueGenerationStrategy", NpgsqlValueGenerationStrategy.IdentityByDefaultColumn),
                    NumPoliza = table.Column<string>(maxLength: 250, nullable: true),
                    TipoPoliza = table.Column<int>(nullable: false),
                    Ramo = table.Column<int>(nullable: false),
                    FechaInicio = table.Column<DateTime>(nullable: false),
                    FechaFin = table.Column<DateTime>(nullable: false),
                    IsValid = table.Column<bool>(nullable: false),
                    ValidationResumen = table.Column<string>(nullable: true),
                    AppUserId = table.Column<Guid>(nullable: false),
                    CarteraId = table.Column<int>(nullable: false)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_TB_Poliza", x => x.PolizaId);
                    table.ForeignKey(
                        name: "FK_TB_Poliza_AspNetUsers_AppUserId",
                        column: x => x.AppUserId,
                        principalTable: "AspNetUsers",
                        principalColumn: "Id",
                        onDelete: ReferentialAction.Cascade);
                    // As with evaluations, a policy is removed with its user and with its
                    // portfolio, and its layers and locations then follow through their own
                    // cascades.
                    table.ForeignKey(
                        name: "FK_TB_Poliza_TB_Cartera_CarteraId",
                        column: x => x.CarteraId,
                        principalTable: "TB_Cartera",
                        principalColumn: "CarteraId",
                        onDelete: ReferentialAction.Cascade);
                });

            // NUMREG and NUM_POLIZA are plain values with no key to TB_Poliza or TB_Inciso, so
            // deleting a policy leaves its results in place. Every double except the coordinates
            // is required; only ZAGR, NUM_POLIZA, LONGITUD and LATITUD may be null.
            migrationBuilder.CreateTable(
                name: "TB_Resultado",
                columns: table => new
                {
                    ResultadosId = table.Column<int>(nullable: false)
                        .Annotation("SqlServer:Identity", "1, 1")
                        .Annotation("Sqlite:Autoincrement", true)
                        .Annotation("Npgsql:ValueGenerationStrategy", NpgsqlValueGenerationStrategy.IdentityByDefaultColumn),
                    Tipo = table.Column<int>(nullable: false),
                    Ramo = table.Column<int>(nullable: false),
                    Asegurable = table.Column<double>(nullable: false),
                    Asegurada = table.Column<double>(nullable: false),
                    Retenida = table.Column<double>(nullable: false),
                    NUMREG = table.Column<int>(nullable: false),
                    ZAGR = table.Column<string>(nullable: true),
                    NUM_POLIZA = table.Column<string>(nullable: true),
                    PR_T = table.Column<double>(nullable: false),
                    PR_R = table.Column<double>(nullable: false),
                    PR_T_AM = table.Column<double>(nullable: false),
                    PR_R_AM = table.Column<double>(nullable: false),
                    PR_T_DEV = table.Column<double>(nullable: false),
                    PR_R_DEV = table.Column<double>(nullable: false),
                    PR_T_NODEV = table.Column<double>(nullable: false),
                    PR_R_NODEV = table.Column<double>(nullable: false),
                    PMAX_T = table.Column<double>(nullable: false),
                    PMAX_R = table.Column<double>(nullable: false),
                    GroundUp = table.Column<double>(nullable: false),
                    EvaluacionId = table.Column<int>(nullable: false),
                    LONGITUD = table.Column<double>(nullable: true),
                    LATITUD = table.Column<double>(nullable: true)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_TB_Resultado", x => x.ResultadosId);
                    // The only link on this table: deleting an evaluation deletes its results.
                    table.ForeignKey(
                        name: "FK_TB_Resultado_TB_Evaluacion_EvaluacionId",
                        column: x => x.EvaluacionId,
                        principalTable: "TB_Evaluacion",
                        principalColumn: "EvaluacionId",
                        onDelete: ReferentialAction.Cascade);
                });

            // Every value column is an optional double and NumeroCapa is free text up to 250
            // characters. Nothing in the schema limits layers to one kind of policy or fixes their
            // order.
            migrationBuilder.CreateTable(
                name: "TB_Capa",
                columns: table => new
                {
                    CapaId = table.Column<int>(nullable: false)
                        .Annotation("SqlServer:Identity", "1, 1")
                        .Annotation("Sqlite:Autoincrement", true)
                        .Annotation("Npgsql:ValueGenerationStrategy", NpgsqlValueGenerationStrategy.IdentityByDefaultColumn),
                    NumeroCapa = table.Column<string>(maxLength: 250, nullable: true),
                    Retencion = table.Column<double>(nullable: true),
                    LimiteMaximo = table.Column<double>(nullable: true),
                    Coaseguro = table.Column<double>(nullable: true),
                    CP = table.Column<double>(nullable: true),
                    X1 = table.Column<double>(nullable: true),
                    X2 = table.Column<double>(nullable: true),
                    FAC = table.Column<double>(nullable: true),
                    PolizaId = table.Column<int>(nullable: false)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_TB_Capa", x => x.CapaId);
                    table.ForeignKey(
                        name: "FK_TB_Capa_TB_Poliza_PolizaId",
                        column: x => x.PolizaId,
                        principalTable: "TB_Poliza",
                        principalColumn: "PolizaId",
                        onDelete: ReferentialAction.Cascade);
                });

            // Of this table's many columns, the required ones are the key, KeyPair, NUM_REGISTRO,
            // RAMO, the four VALOR_ASEGURABLE amounts, CLAVE_PAIS, TIPO_CONSTRUCCION, TARIFA_AMIS
            // and PolizaId. TIPO_CONSTRUCCION is the only required text, up to 50 characters. RAMO
            // is stored per location, which lets the XML writer keep only one line's locations of
            // a policy that covers both.
            migrationBuilder.CreateTable(
                name: "TB_Inciso",
                columns: table => new
                {
                    Id = table.Column<int>(nullable: false)
                        .Annotation("SqlServer:Identity", "1, 1")
                        .Annotation("Sqlite:Autoincrement", true)
                        .Annotation("Npgsql:ValueGenerationStrategy", NpgsqlValueGenerationStrategy.IdentityByDefaultColumn),
                    KeyPair = table.Column<int>(nullable: false),
                    NUM_REGISTRO = table.Column<int>(nullable: false),
                    RAMO = table.Column<int>(nullable: false),
                    IDENTIFICADOR = table.Column<string>(nullable: true),
                    INM_VALOR_ASEGURABLE = table.Column<double>(nullable: false),
                    CONT_VALOR_ASEGURABLE = table.Column<double>(nullable: false),
                    CONSEC_VALOR_ASEGURABLE = table.Column<double>(nullable: false),
                    CONVENIO_VALOR_ASEGURABLE = table.Column<double>(nullable: false),
                    PORCENTAJE_RETENCION = table.Column<double>(nullable: true),
                    TIPO_PRIMER_RIESGO = table.Column<string>(maxLength: 4, nullable: true),
                    COMB_LIMITE_MAXIMO = table.Column<double>(nullable: true),
                    INM_LIMITE_MAXIMO = table.Column<double>(nullable: true),
                    CONT_LIMITE_MAXIMO = table.Column<double>(nullable: true),
                    CONSEC_LIMITE_MAXIMO = table.Column<double>(nullable: true),
                    CONVENIO_LIMITE_MAXIMO = table.Column<double>(nullable: true),
                    COMB_DEDUCIBLE = table.Column<double>(nullable: true),
                    INM_DEDUCIBLE = table.Column<double>(nullable: true),
                    CONT_DEDUCIBLE = table.Column<double>(nullable: true),
                    CONSEC_DEDUCIBLE = table.Column<double>(nullable: true),
                    CONVENIO_DEDUCIBLE = table.Column<double>(nullable: true),
                    COMB_COASEGURO = table.Column<double>(nullable: true),
                    INM_COASEGURO = table.Column<double>(nullable: true),
                    CONT_COASEGURO = table.Column<double>(nullable: true),
                    CONSEC_COASEGURO = table.Column<double>(nullable: true),
                    CONVENIO_COASEGURO = table.Column<double>(nullable: true),
                    CLAVE_PAIS = table.Column<int>(nullable: false),
                    CODIGO_LOCALIZACION = table.Column<int>(nullable: true),
                    LONGITUD = table.Column<double>(nullable: true),
                    LATITUD = table.Column<double>(nullable: true),
                    PRIMERA_LINEA_MAR = table.Column<short>(nullable: true),
                    PRIMERA_LINEA_LAGO = table.Column<short>(nullable: true),
                    TIPO_CONSTRUCCION = table.Column<string>(maxLength: 50, nullable: false),
                    USO_INMUEBLE = table.Column<short>(nullable: true),
                    IRRE_PLANTA = table.Column<short>(nullable: true),
                    NUM_PISOS = table.Column<short>(nullable: true),
                    ANIO_CONSTRUCCION = table.Column<short>(nullable: true),
                    COLUMNAS_CORTAS = table.Column<short>(nullable: true),
                    SOBREPESO = table.Column<short>(nullable: true),
                    GOLPETEO = table.Column<short>(nullable: true),
                    ESQUINA = table.Column<short>(nullable: true),
                    IRRE_ELEVACION = table.Column<short>(nullable: true),
                    HUNDIMIENTOS = table.Column<short>(nullable: true),
                    DANIOS_PREVIOS = table.Column<short>(nullable: true),
                    FUE_REPARADO = table.Column<short>(nullable: true),
                    FUE_REFORZADO = table.Column<short>(nullable: true),
                    ANIO_REFUERZO = table.Column<int>(nullable: true),
                    RUGOSIDAD = table.Column<short>(nullable: true),
                    PISO = table.Column<short>(nullable: true),
                    SOBREELEVACION_DESPLANTE = table.Column<double>(nullable: true),
                    TIPO_CUBIERTA = table.Column<short>(nullable: true),
                    FORMA_CUBIERTA = table.Column<short>(nullable: true),
                    OBJETOS_CERCA = table.Column<short>(nullable: true),
                    AZOTEA = table.Column<short>(nullable: true),
                    TAMANIO_CRISTAL = table.Column<short>(nullable: true),
                    TIPO_VENTANAS = table.Column<short>(nullable: true),
                    TIPO_DOMOS = table.Column<short>(nullable: true),
                    SOPORTE_VENTANA = table.Column<short>(nullable: true),
                    PORCENTAJE_CRISTAL_FACHADAS = table.Column<short>(nullable: true),
                    PORCENTAJE_DOMOS = table.Column<short>(nullable: true),
                    FACHADA = table.Column<short>(nullable: true),
                    MUROS_CONTENCION = table.Column<short>(nullable: true),
                    OCUPANTES = table.Column<int>(nullable: true),
                    RESERVA = table.Column<short>(nullable: true),
                    CP = table.Column<double>(nullable: true),
                    X1 = table.Column<double>(nullable: true),
                    X2 = table.Column<double>(nullable: true),
                    FAC = table.Column<double>(nullable: true),
                    DANO_CONSECUENCIAL = table.Column<int>(nullable: true),
                    DISASTER_CASH = table.Column<int>(nullable: true),
                    ZONA_TARIFA_AMIS = table.Column<string>(nullable: true),
                    TARIFA_AMIS = table.Column<double>(nullable: false),
                    TIPO_INMUEBLE_AMIS = table.Column<string>(nullable: true),
                    EXTRA_DATA = table.Column<string>(maxLength: 20000, nullable: true),
                    PolizaId = table.Column<int>(nullable: false)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_TB_Inciso", x => x.Id);
                    // Deleting a policy deletes its locations, and through TB_Inspeccion's own
                    // cascade, their inspections.
                    table.ForeignKey(
                        name: "FK_TB_Inciso_TB_Poliza_PolizaId",
                        column: x => x.PolizaId,
                        principalTable: "TB_Poliza",
                        principalColumn: "PolizaId",
                        onDelete: ReferentialAction.Cascade);
                });

            // Inspeccion is required text with no length limit. CampaniaId is optional, so an
            // inspection can exist outside any campaign. AppUserId is required but has no foreign
            // key.
            migrationBuilder.CreateTable(
                name: "TB_Inspeccion",
                columns: table => new
                {
                    InspeccionId = table.Column<int>(nullable: false)
                        .Annotation("SqlServer:Identity", "1, 1")
                        .Annotation("Sqlite:Autoincrement", true)
                        .Annotation("Npgsql:ValueGenerationStrategy", NpgsqlValueGenerationStrategy.IdentityByDefaultColumn),
                    Inspeccion = table.Column<string>(nullable: false),
                    CampaniaId = table.Column<int>(nullable: true),
                    TipoInspeccion = table.Column<int>(nullable: false),
                    IncisoId = table.Column<int>(nullable: false),
                    FechaCreacion = table.Column<DateTime>(nullable: false),
                    FechaActualizacion = table.Column<DateTime>(nullable: false),
                    AppUserId = table.Column<Guid>(nullable: false)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_TB_Inspeccion", x => x.InspeccionId);
                    // No onDelete here, unlike the location link below. A campaign that still has
                    // inspections cannot be deleted until they are removed or their CampaniaId is
                    // set to null.
                    table.ForeignKey(
                        name: "FK_TB_Inspeccion_TB_Campania_CampaniaId",
                        column: x => x.CampaniaId,
                        principalTable: "TB_Campania",
                        principalColumn: "CampaniaId");
                    // Deleting a location deletes every inspection of it.
                    table.ForeignKey(
                        name: "FK_TB_Inspeccion_TB_Inciso_IncisoId",
                        column: x => x.IncisoId,
                        principalTable: "TB_Inciso",
                        principalColumn: "Id",
                        onDelete: ReferentialAction.Cascade);
                });

            // Indexes come after all tables because each one names a table that must already
            // exist. A non-unique index on a foreign-key column, like this one, lets lookups and
            // cascading deletes by that column find rows without scanning the whole table.
            migrationBuilder.CreateIndex(
                name: "IX_AspNetRoleClaims_RoleId",
                table: "AspNetRoleClaims",
                column: "RoleId");

            // Unique: no two roles can share a NormalizedName, and inserting a duplicate fails in
            // the database.
            migrationBuilder.CreateIndex(
                name: "RoleNameIndex",
                table: "AspNetRoles",
                column: "NormalizedName",
                unique: true);

            migrationBuilder.CreateIndex(
                name: "IX_AspNetUserClaims_UserId",
                table: "AspNetUserClaims",
                column: "UserId");

            migrationBuilder.CreateIndex(
                name: "IX_AspNetUserLogins_UserId",
                table: "AspNetUserLogins",
                column: "UserId");

            migrationBuilder.CreateIndex(
                name: "IX_AspNetUserRoles_RoleId",
                table: "AspNetUserRoles",
                column: "RoleId");

            // Not unique, so two users may have the same normalized email.
            migrationBuilder.CreateIndex(
                name: "EmailIndex",
                table: "AspNetUsers",
                column: "NormalizedEmail");

            // Unique, unlike the email index, so a user name cannot repeat.
            migrationBuilder.CreateIndex(
                name: "UserNameIndex",
                table: "AspNetUsers",
                column: "NormalizedUserName",
                unique: true);

            migrationBuilder.CreateIndex(
                name: "IX_TB_Campania_AppUserId",
                table: "TB_Campania",
                column: "AppUserId");

            // Layers and locations are both indexed by policy, the column their cascades and the
            // XML writer's loads go through.
            migrationBuilder.CreateIndex(
                name: "IX_TB_Capa_PolizaId",
                table: "TB_Capa",
                column: "PolizaId");

            migrationBuilder.CreateIndex(
                name: "IX_TB_Cartera_AppUserId",
                table: "TB_Cartera",
                column: "AppUserId");

            // Unique across the whole table, not per user. If one user has a portfolio named
            // "Norte", no other user can create one with that name; the insert fails.
            migrationBuilder.CreateIndex(
                name: "IX_TB_Cartera_Cartera",
                table: "TB_Cartera",
                column: "Cartera",
                unique: true);

            // Non-unique, matching the repeated postal codes that TB_CodigoPostal allows.
            migrationBuilder.CreateIndex(
                name: "IX_TB_CodigoPostal_CP",
                table: "TB_CodigoPostal",
                column: "CP");

            // Evaluations are indexed by both columns that cascade into them, the owner user and
            // the portfolio.
            migrationBuilder.CreateIndex(
                name: "IX_TB_Evaluacion_AppUserId",
                table: "TB_Evaluacion",
                column: "AppUserId");

            migrationBuilder.CreateIndex(
                name: "IX_TB_Evaluacion_CarteraId",
                table: "TB_Evaluacion",
                column: "CarteraId");

            migrationBuilder.CreateIndex(
                name: "IX_TB_Inciso_PolizaId",
                table: "TB_Inciso",
                column: "PolizaId");

            // A non-unique index on each location's RAMO value, for queries that pick locations by
            // line.
            migrationBuilder.CreateIndex(
                name: "RAMO_Index",
                table: "TB_Inciso",
                column: "RAMO");

            // Both inspection links are indexed, so deleting a location or checking a campaign
            // finds its inspections without a full scan.
            migrationBuilder.CreateIndex(
                name: "IX_TB_Inspeccion_CampaniaId",
                table: "TB_Inspeccion",
                column: "CampaniaId");

            migrationBuilder.CreateIndex(
                name: "IX_TB_Inspeccion_IncisoId",
                table: "TB_Inspeccion",
                column: "IncisoId");

            // Policies are indexed on both cascade paths into them: the owner user and the
            // portfolio.
            migrationBuilder.CreateIndex(
                name: "IX_TB_Poliza_AppUserId",
                table: "TB_Poliza",
                column: "AppUserId");

            migrationBuilder.CreateIndex(
                name: "IX_TB_Poliza_CarteraId",
                table: "TB_Poliza",
                column: "CarteraId");

            // Results are found, and cascade-deleted, by evaluation through this index.
            migrationBuilder.CreateIndex(
                name: "IX_TB_Resultado_EvaluacionId",
                table: "TB_Resultado",
                column: "EvaluacionId");
        }
    }
}
