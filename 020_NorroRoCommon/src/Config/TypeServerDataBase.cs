/*
 * Lists the supported database server kinds, with explicit values starting at one.
 */
namespace NorroRo.Common.Config
{
    public enum TypeServerDataBase
    {
        SQLSERVER = 1,
        ORACLE = 2,
        POSTGRESQL = 3,
        SQLITE = 4,
        MYSQL = 5,
        HANA = 6,
        HIVE = 7
    }
}
