''' <summary>
''' Checks the budget-department lists that a voucher page offers through Browser. Without a mod
''' flag, the header list and row 0's line list hold only D01, widen to the active departments while
''' the other-department box is ticked, and narrow back when it is cleared. Under mod 2 or 3 the
''' header list starts wide and stays wide. A separate test checks that switching the header
''' department leaves entered lines in place.
''' </summary>
Public Class DepartmentTests

    <Fact>
    Public Sub OtherDepartmentBoxListsEveryActiveDepartment()
        Dim b As Browser = Browser.Open(5)
        b.Click("BtnAdd")
        Assert.Equal({"D01"}, b.OptionValues("UCVisa$DDLBgtDep"))

        ' D09 is stopped.
        b.Change("UCVisa$CBOtherBgtDep", "on")
        Assert.Equal({"D01", "D02", "D03"}, b.OptionValues("UCVisa$DDLBgtDep"))
        Assert.Equal({"D01", "D02", "D03"}, b.OptionValues(Browser.Row(0, "DDLdgBgtDepCode")))

        b.Change("UCVisa$CBOtherBgtDep", Nothing)
        Assert.Equal({"D01"}, b.OptionValues("UCVisa$DDLBgtDep"))
        Assert.Equal({"D01"}, b.OptionValues(Browser.Row(0, "DDLdgBgtDepCode")))

        ' With mod 2 or 3 the header list is wide from the start, and ticking then clearing the
        ' box does not narrow it, unlike the default case above.
        For Each strModFlag As String In {"2", "3"}
            b = Browser.Open(5, "&mod=" & strModFlag)
            b.Click("BtnAdd")
            Assert.Equal({"D01", "D02", "D03"}, b.OptionValues("UCVisa$DDLBgtDep"))
            b.Change("UCVisa$CBOtherBgtDep", "on")
            b.Change("UCVisa$CBOtherBgtDep", Nothing)
            Assert.Equal({"D01", "D02", "D03"}, b.OptionValues("UCVisa$DDLBgtDep"))
        Next
    End Sub

    <Fact>
    Public Sub ChangingTheHeaderDepartmentKeepsTheLines()
        Dim b As Browser = Browser.Open(5, "&mod=2")
        b.Click("BtnAdd")
        b.Click("UCVisa$BtnAddRow")
        b.SetField(Browser.Row(0, "TBdgAcvMemo"), "甲").SetField(Browser.Row(1, "TBdgAcvMemo"), "乙")
        ' Choosing D02 posts the page back, and the two memos entered on rows 0 and 1 must survive
        ' that post.
        b.Change("UCVisa$DDLBgtDep", "D02")

        Assert.Equal(2, b.LineCount())
        Assert.Equal("甲", b.Fields(Browser.Row(0, "TBdgAcvMemo")))
        Assert.Equal("乙", b.Fields(Browser.Row(1, "TBdgAcvMemo")))
        Assert.Equal("D02", b.Fields("UCVisa$DDLBgtDep"))
    End Sub

End Class
