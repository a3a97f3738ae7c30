Imports VelmeNex.StrataFrame.DataManagement
Imports VelmeNex.Stubs

''' <summary>
''' Prints the places of one zip code in one country, with each place's province.
''' </summary>
Module Program

    ''' <summary>
    ''' Expects a database file, a zip code and a numeric country key. Any other argument count
    ''' prints usage to stderr and returns 2. Returns 0 after printing.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: mono VelmeNexGlobal.Example.exe DATABASE-FILE ZIP-CODE COUNTRY-KEY")
            Return 2
        End If

        ' The connection must be registered before any business object is filled. It uses the key
        ' that those objects report as their DataSourceKey.
        DataSources.Add("VelmeNexGlobal", SqlServerStandIn.Open(args(0)))

        Dim zips As New ZipCodesBO()
        Dim provinces As New ProvinceBO()
        zips.FillByZipCode(args(1), CInt(args(2)))
        For Each zip As ZipCodesBO In zips.GetEnumerable()
            ' Passing the row's country narrows the lookup, because one province code can belong
            ' to provinces in two countries.
            Dim provincePk As Integer = provinces.GetProvincePrimaryKeyByCodeOrAbbv(zip.zip_State, zip.zip_country_pk)
            Console.WriteLine("{0}, {1} ({2}): {3} - province {4} ({5})", zip.zip_City, zip.zip_State, zip.zip_Type, zip.zip_Street,
                              provinces.GetProvinceName(provincePk), provinces.GetProvinceAbbv(provincePk))
        Next
        Return 0
    End Function

End Module
