Imports System.Data.Common
Imports System.IO
Imports VelmeNex.StrataFrame.DataManagement
Imports VelmeNex.Stubs

''' <summary>
''' One database file for all tests: the shipped schema, the rows below, registered under
''' VelmeNexGlobal through the SQL Server stand-in, as the example program does.
''' </summary>
Friend Module TestDatabase

    ''' <summary>
    ''' _Lock serializes Register when test classes are constructed concurrently. _Registered turns
    ''' every call after the first into a no-op, so the database is built and registered once per
    ''' run.
    ''' </summary>
    Private ReadOnly _Lock As New Object()
    Private _Registered As Boolean

    Friend Sub Register()
        SyncLock _Lock
            If _Registered Then Return
            ' A fresh, uniquely named file keeps rows from earlier runs out of the tests.
            Dim file As String = Path.Combine(Path.GetTempPath(), "velmenex-tests-" & Guid.NewGuid().ToString("N") & ".db")
            Dim connection As DbConnection = SqlServerStandIn.Open(file)
            ' Schema.sql must sit beside the test assembly. The tables must exist before the
            ' inserts below.
            Execute(connection, System.IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql")))
            ' Rows 2 and 3 are near misses for 98101. Row 2's state XX matches no province code,
            ' and row 3 belongs to country 2. WA is deliberately the code of provinces in two
            ' countries.
            Execute(connection,
                "INSERT INTO Province VALUES (1, 1, 'Washington', 'WA', '2026-01-01 00:00:00');" &
                "INSERT INTO Province VALUES (2, 2, 'Western Australia', 'WA', '2026-01-01 00:00:00');" &
                "INSERT INTO Province VALUES (3, 1, 'Oregon', 'OR', '2026-01-01 00:00:00');" &
                "INSERT INTO ZipCodes VALUES (1, '98101', '206', 'Seattle', 'WA', '53033', 3, 1, 'Pike Street');" &
                "INSERT INTO ZipCodes VALUES (2, '98101', '206', 'Seattle', 'XX', '53033', 0, 1, 'No Province Street');" &
                "INSERT INTO ZipCodes VALUES (3, '98101', '206', 'Perth', 'OR', '53033', 0, 2, 'Other Country Street');" &
                "INSERT INTO ZipCodes VALUES (4, '97201', '503', 'Portland', 'OR', '41051', 1, 1, 'Main Street');")
            ' Registration happens only after the schema and rows are in place, so no test sees a
            ' half-built database.
            DataSources.Add("VelmeNexGlobal", connection)
            _Registered = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs a whole script, with several statements, as one non-query command. The command is
    ''' disposed even if execution throws.
    ''' </summary>
    Private Sub Execute(ByVal connection As DbConnection, ByVal sql As String)
        Using command As DbCommand = connection.CreateCommand()
            command.CommandText = sql
            command.ExecuteNonQuery()
        End Using
    End Sub

End Module
