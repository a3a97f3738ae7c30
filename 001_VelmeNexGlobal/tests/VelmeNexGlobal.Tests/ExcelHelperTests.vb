Imports System.IO
Imports System.Linq
Imports VelmeNex.StrataFrame.Tools

Public Class ExcelHelperTests

    Public Sub New()
        TestDatabase.Register()
    End Sub

    Private Shared Function ColumnNames(ByVal table As DataTable) As String()
        Return table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray()
    End Function

    <Fact>
    Public Sub ExportedZipCodesImportWithTheirHeaderOrWithItAsTheFirstRow()
        Dim zips As New ZipCodesBO()
        zips.FillByZipCode("98101", 1)
        Dim workbook As String = Path.Combine(Path.GetTempPath(), "velmenex-tests-" & Guid.NewGuid().ToString("N") & ".xls")

        ExcelHelper.ExportToExcel(zips, workbook)
        Dim withHeader As DataTable = ExcelHelper.ImportExcel(workbook, True, 0)
        Dim withoutHeader As DataTable = ExcelHelper.ImportExcel(workbook, False, 0)
        File.Delete(workbook)

        Assert.Equal(ColumnNames(zips.CurrentDataTable), ColumnNames(withHeader))
        Assert.Equal(zips.CurrentDataTable.AsEnumerable().Select(Function(r) r.ItemArray).ToArray(),
                     withHeader.AsEnumerable().Select(Function(r) r.ItemArray).ToArray())

        Assert.Equal(Enumerable.Range(1, zips.CurrentDataTable.Columns.Count).Select(Function(i) "F" & i).ToArray(), ColumnNames(withoutHeader))
        Assert.Equal(ColumnNames(zips.CurrentDataTable), withoutHeader.Rows(0).ItemArray)
        Assert.Equal(3, withoutHeader.Rows.Count)
        Assert.Equal("Pike Street", withoutHeader.Rows(2)("F9"))
    End Sub

End Class
