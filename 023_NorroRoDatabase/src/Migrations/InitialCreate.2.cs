using Microsoft.EntityFrameworkCore.Migrations;

#nullable disable

namespace NorroRo.Database.Migrations
{
    /// <inheritdoc />
    public partial class InitialCreate : Migration
    {
    }
}
