''' <summary>
''' Drives a voucher's line grid through Browser and checks the database through Stored, whose lines
''' compare as number|amount strings. It covers the lists a new line offers, how the plan choice and
''' the kid parameter decide the outlay list, and how the add-row quantity is bounded. It also
''' covers copying and tick-deleting lines, and what save, edit, cancel and delete leave stored. The
''' shared Plan and Outlay names point at row 0's lists, and SaveTwoLines gives several tests the
''' same two saved lines to start from.
''' </summary>
Public Class EntryTests

    Private Shared ReadOnly Plan As String = Browser.Row(0, "DDLdgPlan")
    Private Shared ReadOnly Outlay As String = Browser.Row(0, "DDLdgOul")

    <Fact>
    Public Sub AddGivesOneBlankLineWithItsLists()
        Dim b As Browser = Browser.Open(5)
        b.Click("BtnAdd")

        Assert.Equal(1, b.LineCount())
        ' Line-number labels use the id form ctl(row+1)_LBdgAcvNo_row, so row 0 is ctl01_..._0 and
        ' row 9 further on is ctl10_..._9.
        Assert.Equal("1", b.Text("UCVisa_DataGrid2_ctl01_LBdgAcvNo_0"))
        Assert.Equal("2026", b.Fields(Browser.Row(0, "TBdgAcvBgtYear")))
        Assert.Equal("3", b.Fields(Browser.Row(0, "TBdgAcvBgtMonth")))
        Assert.DoesNotContain("disabled", b.Tag("UCVisa$BtnAddRow"))
        Assert.Equal({"D01"}, b.OptionValues("UCVisa$DDLBgtDep"))
        Assert.Equal({"1", "2"}, b.OptionValues(Browser.Row(0, "DDLdgKind")))
        Assert.Equal({"10", "20", "30"}, b.OptionValues(Browser.Row(0, "DDLdgbgtSource")))
        Assert.Equal({"D01"}, b.OptionValues(Browser.Row(0, "DDLdgBgtDepCode")))
        ' Business values put the year before the code, in the same year:code form as the plan and
        ' outlay values.
        Assert.Equal({"2026:B01", "2026:B02"}, b.OptionValues(Browser.Row(0, "DDLdgBiz")))
        Assert.Equal({"1_1", "1_2", "2_2"}, b.OptionValues(Browser.Row(0, "DDLdgPlanCate")))
        ' Plans of categories like '%_2' only, and none stopped.
        Assert.Equal({"", "2026:P001", "2026:P002"}, b.OptionValues(Plan))
        ' With no plan chosen, the outlay list holds only the blank entry, and choosing P001 fills
        ' it.
        Assert.Equal({""}, b.OptionValues(Outlay))

        b.Change(Plan, "2026:P001")
        Assert.Equal({"", "2026:020301", "2026:020302"}, b.OptionValues(Outlay))
    End Sub

    <Fact>
    Public Sub OutlayListFollowsPlanAndKind()
        ' The kid parameter changes which outlays a plan offers: under TCase, P001 gives 025101
        ' and 047501 instead of the default 020301 and 020302, and P002 gives none.
        Dim b As Browser = Browser.Open(5, "&kid=TCase")
        b.Click("BtnAdd")
        b.Change(Plan, "2026:P001")
        Assert.Equal({"", "2026:025101", "2026:047501"}, b.OptionValues(Outlay))
        b.Change(Plan, "2026:P002")
        Assert.Equal({""}, b.OptionValues(Outlay))

        b = Browser.Open(5, "&kid=Other")
        b.Click("BtnAdd")
        b.Change(Plan, "2026:P002")
        Assert.Equal({"", "2026:031901"}, b.OptionValues(Outlay))
        ' Whether a plan change posts back depends on kid: the plan tag carries a postback call
        ' under Other and none under Travel.
        Assert.Contains("__doPostBack", b.Tag(Plan))

        b = Browser.Open(5, "&kid=Travel")
        b.Click("BtnAdd")
        Assert.DoesNotContain("__doPostBack", b.Tag(Plan))
    End Sub

    <Fact>
    Public Sub AddRowTakesOneToFiveLines()
        Dim b As Browser = Browser.Open(5)
        b.Click("BtnAdd")
        ' Each case gives the quantity typed, the expected line count and the quantity shown
        ' afterwards: blank and 0 each add one line and reset the box to 1 (1 to 2, then 3), 9 is
        ' held to 5 (3 to 8), and 2 adds two (8 to 10).
        For Each objCase As String() In {New String() {"", "2", "1"}, New String() {"0", "3", "1"}, New String() {"9", "8", "5"}, New String() {"2", "10", "2"}}
            b.SetField("UCVisa$TBQty", objCase(0)).Click("UCVisa$BtnAddRow")
            Assert.Equal(CInt(objCase(1)), b.LineCount())
            Assert.Equal(objCase(2), b.Fields("UCVisa$TBQty"))
        Next
        ' The tenth line sits in row 9, uses the ctl10 id and is numbered 10.
        Assert.Equal("10", b.Text("UCVisa_DataGrid2_ctl10_LBdgAcvNo_9"))
    End Sub

    <Fact>
    Public Sub CopyTakesTheHighestLineAndTickedLinesGo()
        Dim b As Browser = Browser.Open(5)
        b.Click("BtnAdd")
        b.Click("UCVisa$BtnAddRow")
        b.FillLine(0, "2026:P001", "2026:020301", "100")
        b.FillLine(1, "2026:P002", "2026:031901", "200")
        b.SetField(Browser.Row(1, "DDLdgKind"), "2").SetField("UCVisa$CBCopy", "on").SetField("UCVisa$TBQty", "2")
        b.Click("UCVisa$BtnAddRow")

        Assert.Equal(4, b.LineCount())
        For k As Integer = 2 To 3
            Assert.Equal("2026:P002", b.Fields(Browser.Row(k, "DDLdgPlan")))
            Assert.Equal("2026:031901", b.Fields(Browser.Row(k, "DDLdgOul")))
            Assert.Equal("2", b.Fields(Browser.Row(k, "DDLdgKind")))
            Assert.Equal("", b.Fields(Browser.Row(k, "TBdgAcvMoney")))
        Next
        Assert.Equal("4", b.Text("UCVisa_DataGrid2_ctl04_LBdgAcvNo_3"))

        b.SetField(Browser.Row(0, "CBdgDel"), "on").Click("UCVisa$Btn1")
        Assert.Equal(3, b.LineCount())
        Assert.Equal("2", b.Text("UCVisa_DataGrid2_ctl01_LBdgAcvNo_0"))
    End Sub

    <Fact>
    Public Sub AddRowWorksWithoutBudgetSources()
        ' The budget sources are moved aside into keptBgtSource and put back in Finally, so the
        ' shared database is restored even when an assert fails.
        Stored.Rows("CREATE TABLE keptBgtSource AS SELECT * FROM codBgtSource; DELETE FROM codBgtSource")
        Try
            Dim b As Browser = Browser.Open(5)
            b.Click("BtnAdd")
            b.Click("UCVisa$BtnAddRow")
            Assert.Equal(2, b.LineCount())
        Finally
            Stored.Rows("INSERT INTO codBgtSource SELECT * FROM keptBgtSource; DROP TABLE keptBgtSource")
        End Try
    End Sub

    <Fact>
    Public Sub SaveStoresTheNewLinesAndShowsThem()
        Dim b As Browser = Browser.Open(2, , "D02")
        b.Click("BtnAdd")
        b.FillLine(0, "2026:P101", "2026:020301", "1,234.5")
        b.Click("BtnSave")

        ' An empty alert string means the save raised no message.
        Assert.Equal("", b.Alerts())
        ' Money typed as 1,234.5 is stored as 1234.50 but shown back as typed, in a disabled box.
        Assert.Equal({"1|1234.50"}, Stored.Lines(2))
        Assert.Equal(1, b.LineCount())
        Assert.Contains("disabled=""disabled""", b.Tag(Browser.Row(0, "TBdgAcvMoney")))
        Assert.Contains("value=""1,234.5""", b.Tag(Browser.Row(0, "TBdgAcvMoney")))
        ' Voucher 2 has no budget unit: its work unit shows.
        Assert.Equal({"D02", "會計室"}, b.Options("UCVisa$DDLBgtDep").Single())
    End Sub

    <Fact>
    Public Sub SaveNumbersAfterTheTopWordNumbersHighestLine()
        ' Under top T100 the three new lines are saved as 8, 9 and 10, numbering on after the
        ' highest line that T100 already numbers.
        Dim b As Browser = Browser.Open(4, "&top=T100")
        b.Click("BtnAdd")
        b.SetField("UCVisa$TBQty", "2").Click("UCVisa$BtnAddRow")
        For k As Integer = 0 To 2
            b.FillLine(k, "2026:P001", "2026:020302", "10")
        Next
        b.Click("BtnSave")

        Assert.Equal({"8|10.00", "9|10.00", "10|10.00"}, Stored.Lines(4))
    End Sub

    <Fact>
    Public Sub NextYearLineIsKeptInActVisaMore()
        ' The second line, ticked for next year, is stored in actVisaMore while the first stays in
        ' the main table, and the grid still shows both.
        Dim b As Browser = SaveTwoLines(10, True)

        Assert.Equal({"1|10.00"}, Stored.Lines(10))
        Assert.Equal({"2|20.00"}, Stored.Lines(10, "actVisaMore"))
        Assert.Equal(2, b.LineCount())
        Assert.Contains("checked=", b.Tag(Browser.Row(1, "CBNextYearFlag")))
    End Sub

    <Fact>
    Public Sub EditReplacesTheStoredLines()
        Dim b As Browser = SaveTwoLines(6, False)
        Assert.Equal({"1|10.00", "2|20.00"}, Stored.Lines(6))

        b.Click("BtnEdit")
        b.SetField(Browser.Row(0, "TBdgAcvMoney"), "150").SetField(Browser.Row(1, "CBdgDel"), "on").Click("UCVisa$BtnAddRow")
        b.FillLine(1, "2026:P001", "2026:020302", "300")
        b.Click("BtnSave")

        Assert.Equal("", b.Alerts())
        Assert.Equal({"1|150.00", "2|300.00"}, Stored.Lines(6))
    End Sub

    <Fact>
    Public Sub EditKeepsStoredCodesTheListsNoLongerOffer()
        ' Voucher 3's line has department D01, and a plan and outlay stopped since.
        Dim b As Browser = Browser.Open(3, , "D02")
        b.Click("BtnEdit")

        Assert.Equal("D01", b.Fields(Browser.Row(0, "DDLdgBgtDepCode")))
        Assert.Equal("2026:P004", b.Fields(Plan))
        Assert.Equal("2026:020309", b.Fields(Outlay))
    End Sub

    <Fact>
    Public Sub CancelStoresNothing()
        Dim b As Browser = Browser.Open(1)
        b.Click("BtnEdit")
        ' The business list holds year:code; the stored code alone finds it.
        Assert.Equal("2026:B02", b.Fields(Browser.Row(1, "DDLdgBiz")))
        b.SetField(Browser.Row(0, "TBdgAcvMoney"), "99").Click("BtnCancel")

        ' Cancel drops the 99 that was typed, shows the stored 12,345.68 again in a disabled box,
        ' and leaves the stored rows unchanged.
        Assert.Contains("value=""12,345.68""", b.Tag(Browser.Row(0, "TBdgAcvMoney")))
        Assert.Contains("disabled=""disabled""", b.Tag(Browser.Row(0, "TBdgAcvMoney")))
        Assert.Equal({"1|12345.68", "2|2000.00"}, Stored.Lines(1))
    End Sub

    <Fact>
    Public Sub DeleteRemovesEveryLine()
        Dim b As Browser = SaveTwoLines(7, True)
        Assert.Equal(2, b.LineCount())

        b.Click("BtnDelete")
        ' Delete clears the voucher from both the main table and actVisaMore and leaves the grid
        ' empty.
        Assert.Empty(Stored.Lines(7))
        Assert.Empty(Stored.Lines(7, "actVisaMore"))
        Assert.Equal(0, b.LineCount())
    End Sub

    ''' <summary>
    ''' Enters two lines in voucher parNo, 10 and 20 under plan P001, the second for next year when
    ''' parNextYear, and saves them.
    ''' </summary>
    Private Shared Function SaveTwoLines(ByVal parNo As Integer, ByVal parNextYear As Boolean) As Browser
        Dim b As Browser = Browser.Open(parNo)
        b.Click("BtnAdd")
        b.Click("UCVisa$BtnAddRow")
        b.FillLine(0, "2026:P001", "2026:020301", "10")
        b.FillLine(1, "2026:P001", "2026:020302", "20")
        ' Passing Nothing leaves the next-year box unticked, so both lines stay in the main table.
        b.SetField(Browser.Row(1, "CBNextYearFlag"), If(parNextYear, "on", Nothing)).Click("BtnSave")
        Return b
    End Function

End Class
