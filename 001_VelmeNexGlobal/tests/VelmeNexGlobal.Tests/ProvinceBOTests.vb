''' <summary>
''' Tests ProvinceBO lookups against the shared test rows: key to code or name, name to key, and
''' code to key. WA is the code of Washington in country 1 and of Western Australia in country 2, so
''' only the country argument fixes the key; without it, either key may return.
''' </summary>
Public Class ProvinceBOTests

    Public Sub New()
        TestDatabase.Register()
    End Sub

    <Fact>
    Public Sub LookUpsFindCodeNameAndKey()
        Dim provinces As New ProvinceBO()
        Assert.Equal("OR", provinces.GetProvinceAbbv(3))
        Assert.Equal("Oregon", provinces.GetProvinceName(3))
        Assert.Equal(2, provinces.GetProvincePrimaryKey("Western Australia"))
        Assert.Equal(3, provinces.GetProvincePrimaryKeyByCodeOrAbbv("OR"))
    End Sub

    <Fact>
    Public Sub CodeSharedByTwoCountriesIsToldApartByTheCountry()
        Dim provinces As New ProvinceBO()
        Assert.Equal(1, provinces.GetProvincePrimaryKeyByCodeOrAbbv("WA", 1))
        Assert.Equal(2, provinces.GetProvincePrimaryKeyByCodeOrAbbv("WA", 2))
        Assert.Contains(provinces.GetProvincePrimaryKeyByCodeOrAbbv("WA"), New Integer() {1, 2})
    End Sub

    <Fact>
    Public Sub ProvinceNameIsEmptyWhenTheQueryFails()
        Dim provinces As New ProvinceBO()
        ' No data source is registered under this key, so the lookup's query cannot run.
        provinces.DataSourceKey = "NotRegistered"
        Assert.Equal("", provinces.GetProvinceName(1))
    End Sub

End Class
