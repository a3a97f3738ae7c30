// Stand-in for the SQL Server database behind the data source key VelmeNexGlobal, which can't be
// had here: a SQLite database file, opened through Mono.Data.Sqlite and attached again AS dbo, so
// that the business objects' SQL (Province, [dbo].[Province], @name parameters) runs unchanged.
using System.Data.Common;
using Mono.Data.Sqlite;

namespace VelmeNex.Stubs
{
    public static class SqlServerStandIn
    {
        /// <summary>An open connection to the database file, which answers as main and as dbo.</summary>
        public static DbConnection Open(string databaseFile)
        {
            var connection = new SqliteConnection("Data Source=" + databaseFile);
            connection.Open();
            using (var attach = connection.CreateCommand())
            {
                attach.CommandText = "ATTACH DATABASE @file AS dbo";
                attach.Parameters.AddWithValue("@file", databaseFile);
                attach.ExecuteNonQuery();
            }
            return connection;
        }
    }
}
