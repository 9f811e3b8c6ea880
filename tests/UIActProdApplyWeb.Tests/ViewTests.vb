''' <summary>
''' Checks a saved voucher opened without Add or Edit. Each grid list holds only the stored choice,
''' labelled with its code and name, money is grouped, and the next-year line shows ticked. Every
''' grid input and select is disabled, and the header shows the budget unit rather than the work
''' unit. Opened under /alt, plan labels use alias numbers instead of plan codes.
''' </summary>
Public Class ViewTests

    <Fact>
    Public Sub ViewListsSavedLinesWithNamesAllDisabled()
        Dim b As Browser = Browser.Open(1)

        Assert.Equal(3, b.LineCount())
        Assert.Equal({"2026:P001", "P001 行政管理"}, b.Options(Browser.Row(0, "DDLdgPlan")).Single())
        Assert.Equal({"2026:020301", "020301 郵資"}, b.Options(Browser.Row(0, "DDLdgOul")).Single())
        Assert.Equal({"10", "本年度預算"}, b.Options(Browser.Row(0, "DDLdgbgtSource")).Single())
        Assert.Equal({"2026:B02", "資訊推動"}, b.Options(Browser.Row(1, "DDLdgBiz")).Single())
        Assert.Contains("value=""12,345.68""", b.Tag(Browser.Row(0, "TBdgAcvMoney")))
        ' Line 3 is kept in actVisaMore.
        Assert.Contains("checked=", b.Tag(Browser.Row(2, "CBNextYearFlag")))
        Assert.Contains("value=""500""", b.Tag(Browser.Row(2, "TBdgAcvMoney")))
        ' The pattern matches every input and select named inside the grid, so a single enabled
        ' control fails the test.
        For Each objTag As Match In Regex.Matches(b.Html, "<(input|select)\b[^>]*name=""UCVisa\$DataGrid2\$[^>]*>")
            Assert.Contains("disabled=""disabled""", objTag.Value)
        Next
        ' The budget unit, not the work unit D02.
        Assert.Equal({"D01", "總務處"}, b.Options("UCVisa$DDLBgtDep").Single())
    End Sub

    <Fact>
    Public Sub ViewShowsPlanAliasNumbersWithShowCodeStyle1()
        Dim b As Browser = Browser.Open(1, , , "/alt")
        Assert.Equal({"2026:P001", "A-01 行政管理"}, b.Options(Browser.Row(0, "DDLdgPlan")).Single())
    End Sub

End Class
