Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Public Class ZipCodesBOTests

    <Fact>
    Public Sub SerializationKeepsRowsAndDataSourceKeyAndFieldsReadThroughTypeDescriptor()
        Dim zips As New ZipCodesBO()
        zips.NewRow()
        zips.zip_pk = 1
        zips.zip_City = "Springfield"
        zips.zip_Type = ZipCodeTypes.Military
        zips.NewRow()
        zips.zip_pk = 2
        zips.zip_City = "Shelbyville"

        Dim stream As New MemoryStream()
        Dim formatter As New BinaryFormatter()
        formatter.Serialize(stream, zips)
        stream.Position = 0
        Dim copy As ZipCodesBO = CType(formatter.Deserialize(stream), ZipCodesBO)

        Assert.Equal("VelmeNexGlobal", copy.DataSourceKey)
        Assert.Equal(2, copy.CurrentDataTable.Rows.Count)
        Assert.Equal(2, copy.zip_pk)
        Dim props As PropertyDescriptorCollection = TypeDescriptor.GetProperties(copy)
        Assert.Equal(9, props.Count)
        Assert.Equal("Shelbyville", props("zip_City").GetValue(copy))
        props("zip_City").SetValue(copy, "Capital City")
        Assert.Equal("Capital City", copy.zip_City)
        Assert.Equal(GetType(ZipCodeTypes), props("zip_Type").PropertyType)
    End Sub

End Class
