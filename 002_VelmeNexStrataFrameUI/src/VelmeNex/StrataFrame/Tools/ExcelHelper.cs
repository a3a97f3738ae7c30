using VelmeNex.StrataFrame.Business;
using System;
using System.Globalization;
using System.Text;
using System.Data.OleDb;
using System.Data;
using System.IO;

namespace VelmeNex.StrataFrame.Tools
{
    /// <summary>
    /// Excel Helper - Use to import/export a DataTable To Excel DataBase.
    /// Use Xls or Xlsx file.
    /// A license free environment.
    /// Support low amount of data.
    /// Use JET Engine and not SQL.
    /// </summary>
    public static class ExcelHelper
    {
        /// <summary>
        /// Add the row for the Excel Database
        /// </summary>
        /// <param name="connection">Excel Connection</param>
        private static void ExportToExcel_AddRows(OleDbConnection connection, BusinessLayer businessObject)
        {

            // Replaced for every row before use; this first buffer is never read.
            StringBuilder insertQuery = new StringBuilder(1024);
            Type colType;
            DataColumn currentColumn;
            OleDbCommand command = new OleDbCommand();

            // Add rows into my excel file
            foreach (BusinessLayer row in businessObject.GetEnumerable())
            {
                //New Insert Query
                insertQuery = new StringBuilder(1024);
                // The command object is shared across rows, so parameters from the previous row
                // must be cleared or they would pile up and misalign with the placeholders.
                command.Parameters.Clear();

                // The table and column names are spliced into the SQL text unescaped, while values
                // go through parameters; a name containing a closing bracket breaks the statement.
                insertQuery.Append("INSERT INTO ");
                insertQuery.Append(businessObject.TableName);
                insertQuery.Append(" (");

                // Insert the current column titles
                for (int colId = 0; colId < businessObject.CurrentDataTable.Columns.Count; colId++)
                {
                    // Insert a coma only if this a second or more column
                    if (colId != 0)
                        insertQuery.Append(",");

                    insertQuery.Append("[");
                    insertQuery.Append(businessObject.CurrentDataTable.Columns[colId].ColumnName);
                    insertQuery.Append("] ");
                }

                // Column order here must match the order of the "?" placeholders below, because
                // OLE DB binds parameters by position, not by name.
                insertQuery.Append(") VALUES (");

                // Insert the data to its columns
                for (int colId = 0; colId < businessObject.CurrentDataTable.Columns.Count; colId++)
                {
                    // Insert a coma only if this a second or more column
                    if (colId != 0)
                        insertQuery.Append(",");

                    currentColumn = businessObject.CurrentDataTable.Columns[colId];
                    colType = currentColumn.DataType;

                    object value;

                    // Null integers are written as 0 rather than left empty, so a blank and a real
                    // zero become indistinguishable after export.
                    if (colType == typeof(int) || colType == typeof(long))
                    {
                        // Check for null value
                        if (row.CurrentRow.IsNull(currentColumn))
                            value = 0;
                        else
                            value = row.CurrentRow[currentColumn];
                    }
                    else if (colType == typeof(DateTime))
                    {
                        // Check for null value; an empty date goes in as a null, which a date
                        // column takes, and a date as invariant text, whatever the culture.
                        if (row.CurrentRow.IsNull(currentColumn))
                            value = DBNull.Value;
                        else
                            value = ((DateTime)row.CurrentRow[currentColumn]).ToString("MM/dd/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture);
                    }
                    else
                    {
                        // Check for null value
                        if (row.CurrentRow.IsNull(currentColumn))
                            value = string.Empty;
                        else
                            value = row.CurrentRow[currentColumn].ToString();
                    }

                    // The "@p" names are only labels; the positional "?" is what the provider
                    // binds, so the parameter count must equal the column count.
                    insertQuery.Append("?");
                    command.Parameters.AddWithValue("@p" + colId, value);
                }

                insertQuery.Append(")");

                // Update the query
                command.CommandText = insertQuery.ToString();
                command.Connection = connection;

                // Excute the command
                command.ExecuteNonQuery();

            }
        }

        /// <summary>
        /// // Create the Columns title for the Excel Table  
        /// </summary>
        /// <param name="connection">Excel Connection</param>
        private static void ExportToExcel_CreateTable(OleDbConnection connection, BusinessLayer businessObject)
        {
            // The column type mapping here must stay in step with the value conversion in
            // ExportToExcel_AddRows: integer, datetime, otherwise string.
            StringBuilder createQuery = new StringBuilder(1024);
            createQuery.Append("CREATE TABLE ");
            createQuery.Append(businessObject.TableName);
            createQuery.Append(" (");

            Type colType;
            for (int colId = 0; colId < businessObject.CurrentDataTable.Columns.Count; colId++)
            {
                // Insert a coma only if this a second or more column
                if (colId != 0)
                    createQuery.Append(",");

                createQuery.Append("[");
                createQuery.Append(businessObject.CurrentDataTable.Columns[colId].ColumnName);
                createQuery.Append("] ");

                colType = businessObject.CurrentDataTable.Columns[colId].DataType;

                // Transfer int / long data type to a Excel Int
                if (colType == typeof(int) || colType == typeof(long))
                    createQuery.Append("integer");

                // Transfer from datetime to Excel datetime
                else if (colType == typeof(DateTime))
                    createQuery.Append("datetime");

                // Transfer all unknown type to Excel string
                else
                    createQuery.Append("string");


            }

            // With no columns this produces "CREATE TABLE name ()", which the provider rejects.
            createQuery.Append(")");

            // Create the Headers
            OleDbCommand command = new OleDbCommand(createQuery.ToString());
            command.Connection = connection;

            // Create the Table
            command.ExecuteNonQuery();
        }

        /// <summary>
        /// Export a business object To Excel File
        /// </summary>
        /// <param name="businessObject">The business object to export</param>
        /// <param name="outputPathAndFileName">Excel File Path and Name</param>
        public static void ExportToExcel(BusinessLayer businessObject, string outputPathAndFileName)
        {
            // Defaults to the Jet 4.0 provider, which only handles the older Excel 8.0 workbook
            // format named in the connection string.
            ExportToExcel(businessObject, outputPathAndFileName, "Microsoft.Jet.OLEDB.4.0");
        }
        public static void ExportToExcel(BusinessLayer businessObject, string outputPathAndFileName, string providerName)
        {
            // The path is concatenated straight into the connection string, so a semicolon in it
            // changes the connection properties.
            string ConnectionString = "Provider=" + providerName + ";Data Source=" + outputPathAndFileName + ";Extended Properties=Excel 8.0;";

            // Remove the file if exits
            if (File.Exists(outputPathAndFileName))
                File.Delete(outputPathAndFileName);

            //Create a new OLEDB connection object; it is released even if a statement fails
            using (OleDbConnection connection = new OleDbConnection(ConnectionString))
            {
                // Open connection to excel
                connection.Open();

                // Create the headers
                ExportToExcel_CreateTable(connection, businessObject);

                // Add the rows
                ExportToExcel_AddRows(connection, businessObject);

                // Close the connection
                connection.Close();
            }
        }

        /// <summary>
        /// Import a Excel File into a DataTable
        /// </summary>
        /// <param name="ExcelFilename">Excel File Path and Name</param>
        /// <param name="hasHeader">
        /// Is the Excel file have headers. 
        /// If it's true the first row will be the titles.
        /// If false the titles will be the name of the Excel columns
        /// </param>
        /// <param name="sheetIndex">
        /// The index of the sheet to import
        /// </param>
        /// <returns>DataTable filled from the Excel file</returns>
        public static DataTable ImportExcel(string ExcelFilename, bool hasHeader, int sheetIndex)
        {
            OleDbConnection connection;
            OleDbCommand cmdSelect = new OleDbCommand();
            DataTable retTable = new DataTable();
            string sheetName = null;
            DataTable dtTablesList = null;
            OleDbDataAdapter dataAdapter = null;

            //open the excel connection
            connection = new OleDbConnection(string.Format(@"Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties='Excel 8.0;HDR={1};IMEX=1'", ExcelFilename, hasHeader ? "YES" : "NO"));

            try
            {
                // Open the connection
                connection.Open();

                cmdSelect.Connection = connection;

                //get the table name of the requested worksheet
                dtTablesList = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, null);

                // sheetIndex indexes the schema rows as returned by the provider, which need not
                // match the tab order in the workbook; an index past the end throws.
                sheetName = (string)dtTablesList.Rows[sheetIndex]["Table_Name"];

                // Open a new dataAdapter
                dataAdapter = new OleDbDataAdapter(string.Format(@"SELECT * FROM [{0}]", sheetName), connection);

                // Get all the data
                dataAdapter.Fill(retTable);
            }
            finally
            {
                // Clean up, also when Open, Fill or the schema lookup throws
                connection.Close();
                connection.Dispose();
                dataAdapter?.Dispose();
                cmdSelect.Dispose();
                dtTablesList?.Dispose();
            }

            return retTable;
        }
    }
}
