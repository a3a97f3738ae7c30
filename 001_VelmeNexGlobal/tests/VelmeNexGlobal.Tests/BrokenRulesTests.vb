''' <summary>
''' Checks that rules added through the CheckRulesOnCurrentRow handler are recorded per field,
''' either by message or by key. It also checks that a later CheckRules call drops rules that no
''' longer apply. The test fills the Portland row, checks it twice, then changes the city and checks
''' again.
''' </summary>
Public Class BrokenRulesTests

    ''' <summary>A zip code object whose rule needs a city other than Portland.</summary>
    Private Class RuledZipCodes
        Inherits ZipCodesBO

        Public Sub New()
            AddHandler CheckRulesOnCurrentRow,
                Sub(e)
                    If zip_City = "Portland" Then
                        AddBrokenRule(ZipCodesBOFieldNames.zip_City, "Not Portland")
                        AddBrokenRuleByKey("zip_Street", "StreetKey")
                    End If
                End Sub
        End Sub
    End Class

    Public Sub New()
        TestDatabase.Register()
    End Sub

    <Fact>
    Public Sub BrokenRulesAreRecordedByFieldAndClearedOnTheNextCheck()
        Dim zips As New RuledZipCodes()
        zips.FillByZipCode("97201", 1)

        Assert.False(zips.CheckRules())
        ' After the second check, zip_City still holds exactly one message, so repeated checks do
        ' not pile up duplicates.
        Assert.False(zips.CheckRules())
        Assert.Equal(New String() {"Not Portland"}, zips.BrokenRules.GetValues("zip_City"))
        Assert.Equal("StreetKey", zips.BrokenRules("zip_Street"))

        zips.zip_City = "Salem"
        Assert.True(zips.CheckRules())
        Assert.Equal(0, zips.BrokenRules.Count)
    End Sub

End Class
