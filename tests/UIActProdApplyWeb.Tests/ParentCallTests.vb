''' <summary>
''' Checks what the page shows and takes from its host: the total, count and department labels, and
''' money and a department set from outside the grid. It also checks the trimming of cached outlay
''' lists in view state, and that a budget year and month equal to the mark date are saved as null.
''' </summary>
Public Class ParentCallTests

    <Fact>
    Public Sub PageShowsTotalCountAndDepartment()
        Dim b As Browser = Browser.Open(1)
        ' Voucher 1's three lines, 12,345.68 and 2,000 plus 500 kept in actVisaMore, sum to
        ' 14,845.68.
        Assert.Equal("14,845.68", b.Text("LblTotal"))
        Assert.Equal("3", b.Text("LblCnt"))
        Assert.Equal("D01", b.Text("LblDep"))

        b = Browser.Open(5)
        b.Click("BtnAdd")
        b.SetField("UCVisa$TBQty", "2").Click("UCVisa$BtnAddRow")
        b.FillLine(0, "2026:P001", "2026:020301", "100")
        b.SetField(Browser.Row(1, "TBdgAcvMoney"), "200").SetField(Browser.Row(2, "TBdgAcvMoney"), "1,000.5")
        b.SetField(Browser.Row(1, "CBdgDel"), "on").Click("UCVisa$Btn1")
        Assert.Equal("1,100.5", b.Text("LblTotal"))
        Assert.Equal("2", b.Text("LblCnt"))
    End Sub

    <Fact>
    Public Sub ParentSetsMoneyAndDepartmentAndTrimsTheOutlayCache()
        Dim b As Browser = Browser.Open(5, "&mod=2")
        b.Click("BtnAdd")
        b.Click("UCVisa$BtnAddRow")
        b.FillLine(0, "2026:P001", "2026:020301", "100")
        b.FillLine(1, "2026:P002", "2026:031901", "200")

        ' BtnSetMoney puts 500 into row 0 in place of 100, so the total becomes 500 plus 200.
        b.SetField("TBMoney", "500").Click("BtnSetMoney")
        Assert.Equal("500", b.Fields(Browser.Row(0, "TBdgAcvMoney")))
        Assert.Equal("700", b.Text("LblTotal"))

        Dim intCached As Integer = b.Fields("__VIEWSTATE").Length
        b.Click("BtnClearOul")
        ' Clearing the outlay cache must shrink view state by more than 1000 characters, yet row 0
        ' must still offer P001's outlays afterwards.
        Assert.True(b.Fields("__VIEWSTATE").Length < intCached - 1000)
        Assert.Equal({"", "2026:020301", "2026:020302"}, b.OptionValues(Browser.Row(0, "DDLdgOul")))

        b.SetField("TBDep", "D03").Click("BtnSetDep")
        Assert.Equal("D03", b.Fields("UCVisa$DDLBgtDep"))
    End Sub

    <Fact>
    Public Sub BudgetYearAndMonthOfTheMarkDateAreStoredAsNull()
        Dim b As Browser = Browser.Open(12, "&mark=2026/3")
        b.Click("BtnAdd")
        b.Click("UCVisa$BtnAddRow")
        b.FillLine(0, "2026:P001", "2026:020301", "5")
        b.FillLine(1, "2026:P001", "2026:020302", "5")
        b.SetField(Browser.Row(1, "TBdgAcvBgtMonth"), "4").Click("BtnSave")

        Assert.Equal({"1||", "2||4"}, Stored.Rows("SELECT acvNo, acvBgtYear, acvBgtMonth FROM actVisa WHERE acmYear = 2026 AND acmNo = 12 ORDER BY acvNo"))
        Assert.Contains("value=""2026""", b.Tag(Browser.Row(0, "TBdgAcvBgtYear")))
        Assert.Contains("value=""3""", b.Tag(Browser.Row(0, "TBdgAcvBgtMonth")))
        Assert.Contains("value=""4""", b.Tag(Browser.Row(1, "TBdgAcvBgtMonth")))
        ' Voucher 12 is deleted again so its lines do not remain stored after the test.
        b.Click("BtnDelete")
    End Sub

End Class
