// Stand-in for the Jet OLE DB provider (Microsoft.Jet.OLEDB.4.0) that ExcelHelper reads and writes
// workbooks through, which can't be had here: Mono's System.Data.OleDb throws NotImplementedException.
// These internal classes take the place of the members of System.Data.OleDb that ExcelHelper calls,
// and no others; the 002 project compiles this file into itself only where the build is not on
// Windows. The workbook at the connection's Data Source is kept in the stand-in's own form, not as
// an Excel file: a DataSet written as XML with its schema, a table a sheet.
using System.Collections.Generic;
using System.Data.Common;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace System.Data.OleDb
{
    internal static class OleDbSchemaGuid
    {
        public static readonly Guid Tables = Guid.NewGuid();
    }

    internal sealed class OleDbConnection : IDisposable
    {
        private readonly string _File;

        public OleDbConnection(string connectionString)
        {
            _File = (string)new DbConnectionStringBuilder { ConnectionString = connectionString }["Data Source"];
            // HDR sits inside Extended Properties; the provider takes a header row unless told NO.
            Header = !Regex.IsMatch(connectionString, @"HDR\s*=\s*NO", RegexOptions.IgnoreCase);
        }

        internal bool Header { get; }
        internal DataSet Workbook { get; private set; }
        internal bool Changed { get; set; }

        public void Open()
        {
            Workbook = new DataSet("Workbook");
            if (File.Exists(_File))
                Workbook.ReadXml(_File, XmlReadMode.ReadSchema);
        }

        public void Close()
        {
            if (Changed)
                Workbook.WriteXml(_File, XmlWriteMode.WriteSchema);
            Changed = false;
        }

        public void Dispose() => Close();

        /// <summary>Answers the Tables schema: a row a sheet, its name in Table_Name.</summary>
        public DataTable GetOleDbSchemaTable(Guid schema, object[] restrictions)
        {
            var tables = new DataTable("Tables");
            tables.Columns.Add("Table_Name", typeof(string));
            foreach (DataTable sheet in Workbook.Tables)
                tables.Rows.Add(sheet.TableName);
            return tables;
        }

        internal DataTable Sheet(string name) =>
            Workbook.Tables[name] ?? throw new InvalidOperationException("The workbook has no sheet " + name + ".");
    }

    /// <summary>The values of a command, which the provider binds to its ? marks by position.</summary>
    internal sealed class OleDbParameterCollection : List<object>
    {
        public void AddWithValue(string parameterName, object value) => Add(value);
    }

    internal sealed class OleDbCommand : IDisposable
    {
        public OleDbCommand()
        {
        }

        public OleDbCommand(string commandText)
        {
            CommandText = commandText;
        }

        public OleDbConnection Connection { get; set; }
        public string CommandText { get; set; }
        public OleDbParameterCollection Parameters { get; } = new OleDbParameterCollection();

        /// <summary>Runs CREATE TABLE name ([column] type, …) or INSERT INTO name ([column], …) VALUES (?, …).</summary>
        public int ExecuteNonQuery()
        {
            var create = Regex.Match(CommandText, @"^CREATE TABLE (.+?) \((.*)\)$");
            if (create.Success)
            {
                var sheet = new DataTable(create.Groups[1].Value);
                foreach (Match column in Regex.Matches(create.Groups[2].Value, @"\[([^\]]*)\]\s*(\w+)"))
                    sheet.Columns.Add(column.Groups[1].Value, ColumnType(column.Groups[2].Value));
                Connection.Workbook.Tables.Add(sheet);
                Connection.Changed = true;
                return 0;
            }

            var insert = Regex.Match(CommandText, @"^INSERT INTO (.+?) \((.*)\) VALUES \(([?,\s]*)\)$");
            if (!insert.Success)
                throw new NotSupportedException("The Jet stand-in runs CREATE TABLE and INSERT INTO only: " + CommandText);
            var table = Connection.Sheet(insert.Groups[1].Value);
            var row = table.NewRow();
            var names = Regex.Matches(insert.Groups[2].Value, @"\[([^\]]*)\]");
            for (int i = 0; i < names.Count; i++)
            {
                var column = table.Columns[names[i].Groups[1].Value];
                row[column] = Stored(Parameters[i], column.DataType);
            }
            table.Rows.Add(row);
            Connection.Changed = true;
            return 1;
        }

        public void Dispose()
        {
        }

        private static Type ColumnType(string name)
        {
            switch (name.ToLowerInvariant())
            {
                case "integer": return typeof(int);
                case "datetime": return typeof(DateTime);
                case "string": return typeof(string);
                default: throw new NotSupportedException("The Jet stand-in has no column type " + name + ".");
            }
        }

        /// <summary>
        /// A value in its column's type: a null stays empty, a date comes as US text, and a text
        /// that its column's type can't read, an empty one among them, is a type mismatch.
        /// </summary>
        private static object Stored(object value, Type type)
        {
            if (value is DBNull)
                return value;
            if (value is string text && type == typeof(DateTime))
                return DateTime.Parse(text, CultureInfo.InvariantCulture);
            return Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
        }
    }

    internal sealed class OleDbDataAdapter : IDisposable
    {
        private readonly string _SelectCommandText;
        private readonly OleDbConnection _Connection;

        public OleDbDataAdapter(string selectCommandText, OleDbConnection selectConnection)
        {
            _SelectCommandText = selectCommandText;
            _Connection = selectConnection;
        }

        /// <summary>
        /// Fills from SELECT * FROM [sheet]: with a header the columns keep their names and types;
        /// without, they are F1, F2, … and the names are the first row, all as text.
        /// </summary>
        public int Fill(DataTable dataTable)
        {
            var select = Regex.Match(_SelectCommandText, @"^SELECT \* FROM \[(.+)\]$");
            if (!select.Success)
                throw new NotSupportedException("The Jet stand-in reads SELECT * FROM [sheet] only: " + _SelectCommandText);
            var sheet = _Connection.Sheet(select.Groups[1].Value);
            var columns = sheet.Columns.Cast<DataColumn>().ToList();
            foreach (var column in columns)
            {
                if (_Connection.Header)
                    dataTable.Columns.Add(column.ColumnName, column.DataType);
                else
                    dataTable.Columns.Add("F" + (column.Ordinal + 1), typeof(string));
            }
            if (!_Connection.Header)
                dataTable.Rows.Add(columns.Select(c => (object)c.ColumnName).ToArray());
            foreach (DataRow row in sheet.Rows)
                dataTable.Rows.Add(row.ItemArray);
            return dataTable.Rows.Count;
        }

        public void Dispose()
        {
        }
    }
}
