Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports VelmeNex.StrataFrame.Tools

Public Class ExcelHelperTests

    Public Sub New()
        TestDatabase.Register()
    End Sub

    ''' <summary>
    ''' Returns the column names in table order, so two tables' headers can be compared as arrays.
    ''' </summary>
    Private Shared Function ColumnNames(ByVal table As DataTable) As String()
        Return table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray()
    End Function

    <Fact>
    Public Sub ExportedZipCodesImportWithTheirHeaderOrWithItAsTheFirstRow()
        Dim zips As New ZipCodesBO()
        zips.FillByZipCode("98101", 1)
        ' A unique name in the temp folder keeps repeated or parallel runs from sharing a
        ' workbook. The file is deleted once both imports have been read.
        Dim workbook As String = Path.Combine(Path.GetTempPath(), "velmenex-tests-" & Guid.NewGuid().ToString("N") & ".xls")

        ExcelHelper.ExportToExcel(zips, workbook)
        Dim withHeader As DataTable = ExcelHelper.ImportExcel(workbook, True, 0)
        ' The second argument sets whether the first row is read as column names or kept as data.
        Dim withoutHeader As DataTable = ExcelHelper.ImportExcel(workbook, False, 0)
        File.Delete(workbook)

        Assert.Equal(ColumnNames(zips.CurrentDataTable), ColumnNames(withHeader))
        Assert.Equal(zips.CurrentDataTable.AsEnumerable().Select(Function(r) r.ItemArray).ToArray(),
                     withHeader.AsEnumerable().Select(Function(r) r.ItemArray).ToArray())

        ' Without a header row, columns are named F1, F2 and so on up to the column count. The
        ' exported header then comes back as row 0 of the data.
        Assert.Equal(Enumerable.Range(1, zips.CurrentDataTable.Columns.Count).Select(Function(i) "F" & i).ToArray(), ColumnNames(withoutHeader))
        Assert.Equal(ColumnNames(zips.CurrentDataTable), withoutHeader.Rows(0).ItemArray)
        ' Three rows: the header plus the two rows FillByZipCode returns for 98101 in country 1,
        ' which are zip_pk 1 matched twice. Row 2 is therefore the second Pike Street copy, in the
        ' ninth column.
        Assert.Equal(3, withoutHeader.Rows.Count)
        Assert.Equal("Pike Street", withoutHeader.Rows(2)("F9"))
    End Sub

    <Fact>
    Public Sub AnAfternoonDateExportedWithoutDayPeriodsKeepsItsTimeAndAnEmptyDateStaysEmpty()
        Dim provinces As New ProvinceBO()
        provinces.NewRow()
        provinces.pv_created = New DateTime(2026, 12, 16, 14, 5, 9)
        provinces.NewRow()
        Dim workbook As String = Path.Combine(Path.GetTempPath(), "velmenex-tests-" & Guid.NewGuid().ToString("N") & ".xls")
        ' This clone of the invariant culture has empty AM and PM designators, so any time text
        ' formatted under it carries no day period. The round trip must still keep 14:05:09.
        Dim culture As CultureInfo = CType(CultureInfo.InvariantCulture.Clone(), CultureInfo)
        culture.DateTimeFormat.AMDesignator = ""
        culture.DateTimeFormat.PMDesignator = ""
        Dim saved As CultureInfo = Thread.CurrentThread.CurrentCulture

        ' The culture is swapped only around the export and restored in Finally, so a failure
        ' cannot leave other tests on it. The import then runs under the saved culture.
        Thread.CurrentThread.CurrentCulture = culture
        Try
            ExcelHelper.ExportToExcel(provinces, workbook)
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
        Dim imported As DataTable = ExcelHelper.ImportExcel(workbook, True, 0)
        File.Delete(workbook)

        Assert.Equal(New DateTime(2026, 12, 16, 14, 5, 9), imported.Rows(0)("pv_created"))
        ' The second row's date was never set, so it must come back as DBNull rather than as a
        ' default date.
        Assert.Equal(DBNull.Value, imported.Rows(1)("pv_created"))
    End Sub

End Class
