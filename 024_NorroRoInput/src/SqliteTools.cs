/*
 * Reads SQLite catalog metadata through a connection the caller has opened. GetSchema lists the
 * names of sqlite_master entries of type table, sorted by name. GetColumns lists one table's
 * column names.
 */
using System;
using System.Collections.Generic;

using Microsoft.Data.Sqlite;

namespace NorroRo.Input
{
    public class SqliteTools
    {
        public static List<string> GetSchema(SqliteConnection sqliteConnection)
        {
            List<string> list = new List<string>();
            List<string> result;
            SqliteCommand sqliteCommand = new("Select name From sqlite_master where type='table' order by name;", sqliteConnection);
            SqliteDataReader sqliteDataReader = sqliteCommand.ExecuteReader();
            while (sqliteDataReader.Read())
            {
                list.Add(sqliteDataReader.GetValue(0).ToString());
            }
            sqliteDataReader.Close();
            result = list;
            return result;
        }

        public static List<string> GetColumns(SqliteConnection sqliteConnection, string tableName)
        {
            List<string> list = new List<string>();
            List<string> result;
            SqliteCommand sqliteCommand = new("PRAGMA table_info(\"" + tableName?.Replace("\"", "\"\"") + "\")", sqliteConnection);
            SqliteDataReader sqliteDataReader = sqliteCommand.ExecuteReader();
            while (sqliteDataReader.Read())
            {
                list.Add(sqliteDataReader.GetValue(1).ToString());
            }
            sqliteDataReader.Close();
            result = list;
            return result;
        }
    }
}
