/*
 * Reverses this migration by dropping each table it creates, one DropTable call at a time. EF Core
 * runs Down when the database is rolled back past this migration. The call order matters: a table
 * that another table still refers to cannot be dropped, so referring tables go first.
 */
using Microsoft.EntityFrameworkCore.Migrations;

#nullable disable

#pragma warning disable CA1814 // Prefer jagged arrays over multidimensional

namespace NorroRo.Database.Migrations
{
    /// <inheritdoc />
    public partial class InitialCreate : Migration
    {
        /// <inheritdoc />
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // The ASP.NET Core Identity claim, login, user-role and token tables hold keys to
            // AspNetUsers or AspNetRoles, so they are dropped before those two tables.
            migrationBuilder.DropTable(
                name: "AspNetRoleClaims");

            migrationBuilder.DropTable(
                name: "AspNetUserClaims");

            migrationBuilder.DropTable(
                name: "AspNetUserLogins");

            migrationBuilder.DropTable(
                name: "AspNetUserRoles");

            migrationBuilder.DropTable(
                name: "AspNetUserTokens");

            // The TB_ tables are dropped in this listed order; moving one earlier can make its
            // drop fail if a table not yet dropped still refers to it.
            migrationBuilder.DropTable(
                name: "TB_Capa");

            migrationBuilder.DropTable(
                name: "TB_CodigoPostal");

            migrationBuilder.DropTable(
                name: "TB_Configuracion");

            migrationBuilder.DropTable(
                name: "TB_Inspeccion");

            migrationBuilder.DropTable(
                name: "TB_Localizacion");

            migrationBuilder.DropTable(
                name: "TB_Notificacion");

            migrationBuilder.DropTable(
                name: "TB_Queue");

            migrationBuilder.DropTable(
                name: "TB_Resultado");

            // AspNetRoles can go now that AspNetRoleClaims and AspNetUserRoles are gone.
            migrationBuilder.DropTable(
                name: "AspNetRoles");

            migrationBuilder.DropTable(
                name: "TB_Campania");

            migrationBuilder.DropTable(
                name: "TB_Inciso");

            migrationBuilder.DropTable(
                name: "TB_Evaluacion");

            migrationBuilder.DropTable(
                name: "TB_Poliza");

            migrationBuilder.DropTable(
                name: "TB_Cartera");

            // AspNetUsers is dropped last, after every Identity table that refers to it.
            migrationBuilder.DropTable(
                name: "AspNetUsers");
        }
    }
}
