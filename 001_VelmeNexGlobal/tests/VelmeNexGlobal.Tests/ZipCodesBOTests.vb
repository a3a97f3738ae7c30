Imports System.ComponentModel
Imports System.Linq
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Public Class ZipCodesBOTests

    Public Sub New()
        TestDatabase.Register()
    End Sub

    <Fact>
    Public Sub FillByZipCodeKeepsRowsOfThatCodeAndCountryWithAProvinceState()
        Dim zips As New ZipCodesBO()
        zips.FillByZipCode("98101", 1)

        ' Only zip_pk 1 qualifies; its state WA is the code of two provinces, so it comes once per match.
        Assert.Equal(New Object() {1, 1}, zips.CurrentDataTable.AsEnumerable().Select(Function(r) r("zip_pk")).ToArray())
        ' Both rows are the same zip_pk 1 record, so the field properties give these values
        ' whichever row is current.
        Assert.Equal("Seattle", zips.zip_City)
        Assert.Equal("WA", zips.zip_State)
        Assert.Equal("Pike Street", zips.zip_Street)
        Assert.Equal(ZipCodeTypes.Military, zips.zip_Type)

        ' Setters write back through the same properties, including the enum-typed zip_Type.
        zips.zip_Type = ZipCodeTypes.PostOffice
        zips.zip_City = "Tacoma"
        Assert.Equal(ZipCodeTypes.PostOffice, zips.zip_Type)
        Assert.Equal("Tacoma", zips.zip_City)
    End Sub

    <Fact>
    Public Sub FilledRowsSurviveSerializationAndReadThroughTypeDescriptor()
        Dim zips As New ZipCodesBO()
        zips.FillByZipCode("97201", 1)

        Dim stream As New MemoryStream()
        Dim formatter As New BinaryFormatter()
        ' The binary round trip must carry the data source key and the filled table along with the
        ' object.
        formatter.Serialize(stream, zips)
        stream.Position = 0
        Dim copy As ZipCodesBO = CType(formatter.Deserialize(stream), ZipCodesBO)

        Assert.Equal("VelmeNexGlobal", copy.DataSourceKey)
        Assert.Equal(1, copy.CurrentDataTable.Rows.Count)
        Dim props As PropertyDescriptorCollection = TypeDescriptor.GetProperties(copy)
        ' Nine properties, one per column of a ZipCodes row, are expected. They must read and
        ' write the copy the same way the typed properties do.
        Assert.Equal(9, props.Count)
        Assert.Equal("Portland", props("zip_City").GetValue(copy))
        Assert.Equal(ZipCodeTypes.PostOffice, props("zip_Type").GetValue(copy))
        props("zip_City").SetValue(copy, "Salem")
        Assert.Equal("Salem", copy.zip_City)
    End Sub

End Class
