Public Class CheckTests

    <Fact>
    Public Sub SaveRefusesLinesWithoutPlanOutlayOrCount()
        Dim b As Browser = Browser.Open(8, "&mod=5")
        b.Click("BtnAdd")
        b.SetField("UCVisa$TBQty", "2").Click("UCVisa$BtnAddRow")
        b.Change(Browser.Row(1, "DDLdgPlan"), "2026:P001")
        b.FillLine(2, "2026:P001", "2026:020301", "10")
        b.Change(Browser.Row(2, "DDLdgbgtSource"), "30")
        ' Source 30 shows its count box and title; the other sources hide them.
        Assert.Contains("display:block", b.Tag(Browser.Row(2, "TBAcvBgtSourCnt")))
        Assert.Contains("display:none", b.Tag(Browser.Row(1, "TBAcvBgtSourCnt")))
        Assert.Matches("LBAcvBgtSourTitle_2"" style=""display:block", b.Html)
        b.Click("BtnSave")

        Dim strAlerts As String = b.Alerts()
        Assert.Contains("1.計畫不得為空白，請重新選擇計畫。", strAlerts)
        ' SaveEmptyOulFlag 0 gives the message without a number, modify flag 5 with one.
        Assert.Contains(vbCrLf & "用途別不得為空白，請重新選擇用途別。", strAlerts)
        Assert.Contains("2.用途別不得為空白，請重新選擇用途別。", strAlerts)
        Assert.Contains("3預算來源為第二預備金，次數必填且不為0。", strAlerts)
        Assert.Empty(Stored.Lines(8))
        Assert.Equal(3, b.LineCount())
    End Sub

    <Fact>
    Public Sub SaveStopsLinesThatTogetherPassTheBudgetLeft()
        ' D01's P001 has 100,000 under outlay 02; voucher 1 used 12,345.68 of it under 020301.
        Dim b As Browser = Browser.Open(9)
        b.Click("BtnAdd")
        b.Click("UCVisa$BtnAddRow")
        b.FillLine(0, "2026:P001", "2026:020302", "50,000")
        b.FillLine(1, "2026:P001", "2026:020302", "40000")
        b.Click("BtnSave")

        ' Each line alone fits; together they don't. What other tests stored is used too.
        Assert.Matches("^1\.第 1 筆超出預算：預算數 100,000，已使用 12,[3-9][0-9]{2}\.68，本次 90,000。$", b.Alerts())
        Assert.Empty(Stored.Lines(9))
    End Sub

    <Fact>
    Public Sub BudgetCheckTakesEachLinesOutlayYear()
        ' Voucher 13's first line is under 2025's outlays, whose level 1 holds 02 alone; its second
        ' line's 047501 falls under 2026's 04.
        Stored.Rows("INSERT INTO actMain VALUES (2026, 13, 'W013', NULL, NULL, 'D01', 'D01'); " &
                    "INSERT INTO codOutlay VALUES (2025, '02', '業務費', 1, NULL); " &
                    "INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvMoney, acvBgtDepCode) " &
                    "VALUES (2026, 13, 1, 'P001', 2025, '020301', '10', '1', 10, 'D01'), (2026, 13, 2, 'P001', 2026, '047501', '10', '1', 20, 'D01')")
        Dim b As Browser = Browser.Open(13)
        b.Click("BtnEdit")
        b.SetField(Browser.Row(1, "TBdgAcvMoney"), "30").Click("BtnSave")

        Assert.Equal("", b.Alerts())
        Assert.Equal({"1|10.00", "2|30.00"}, Stored.Lines(13))
    End Sub

    <Fact>
    Public Sub OverBudgetSaveFlag1ShowsTheMessageAndStores()
        Dim b As Browser = Browser.Open(12, , , "/alt")
        b.Click("BtnAdd")
        b.FillLine(0, "2026:P001", "2026:020302", "95000")
        b.Click("BtnSave")

        Assert.StartsWith("第 1 筆超出預算：預算數 100,000", b.Alerts())
        Assert.Equal({"1|95000.00"}, Stored.Lines(12))
        b.Click("BtnDelete")
        Assert.Empty(Stored.Lines(12))
    End Sub

    <Fact>
    Public Sub BudgetUsedLeavesOutTheVouchersOwnLines()
        ' D01's P002 has 200,000 under outlay 03 (capital); voucher 1 used 2,000 of it.
        Dim b As Browser = Browser.Open(11)
        b.Click("BtnAdd")
        b.FillLine(0, "2026:P002", "2026:031901", "150000")
        b.SetField(Browser.Row(0, "DDLdgKind"), "2").Click("BtnSave")
        Assert.Equal({"1|150000.00"}, Stored.Lines(11))

        b.Click("BtnEdit")
        b.SetField(Browser.Row(0, "TBdgAcvMoney"), "198000").Click("BtnSave")
        Assert.Equal("", b.Alerts())
        Assert.Equal({"1|198000.00"}, Stored.Lines(11))

        b.Click("BtnDelete")
        Assert.Empty(Stored.Lines(11))
    End Sub

End Class
