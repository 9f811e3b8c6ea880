' Keeps an editable grid of money lines for one document, identified by a default year and
' document number, in a DataTable that is both the grid's data source and the source of the
' database writes. On each request, Page_Load rebuilds that table from the posted grid while the
' host has set the status to "add" or "edit". Button and selection handlers then change the table.
' Page_PreRender either reloads it from the database or keeps the edited copy, then binds it and
' fills every row's lists, text boxes and check boxes. The host drives the life cycle through
' AddData, EditData, SaveData, CancelData and DeleteData, and can pass its own SqlTransaction so
' the writes join a larger unit of work. CheckAllInputData validates the rows and totals the
' amounts per budget key before SaveData inserts them, and the host supplies the mark date and
' word number through events.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MyExtensionsTools

Partial Public Class UCActVisa
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Default department code: it filters the restricted department lists and is the fallback
    ''' selection in LoadDDLData when no code is passed.
    ''' </summary>
    Public strCtrlBgtDepNo As String
    ''' <summary>
    ''' Default year and month: together they give the stop date used to filter every code list, and
    ''' they fill the budget year and month of new rows.
    ''' </summary>
    Private intCtrlDefYear As Integer
    Private intCtrlDefMonth As Integer
    ''' <summary>
    ''' Document number; with intCtrlDefYear it selects the rows that are loaded, renumbered,
    ''' inserted and deleted.
    ''' </summary>
    Private intCtrlAcmNo As Integer
    Private intCtrlAcmNoPrv As Integer
    ''' <summary>
    ''' Word number string passed to GetActVisaDT and to the over-budget check; the host can change
    ''' it when GetAcmWordNum is raised.
    ''' </summary>
    Public intCtrlAcmWordNum As String
    ''' <summary>
    ''' Working copy of the grid rows. It is created again on each request, by Page_Load or by a
    ''' handler, and its row i is read together with grid item i, so the two must be in the same
    ''' order.
    ''' </summary>
    Private objGrid2VisaDT As DataTable
    ''' <summary>
    ''' Mode set by the host or by the save methods. "add" and "edit" make the posted grid the
    ''' source of truth and enable the row controls; "save", "cancel" and "" make PreRender reload
    ''' the rows from the database.
    ''' </summary>
    Private strWorkStatus As String
    Private strCtrlAcpMemo As String
    ''' <summary>
    ''' Compared case-insensitively with "Travel", which turns off AutoPostBack on the plan lists,
    ''' and with "TCase", which switches the outlay filter.
    ''' </summary>
    Public strCtrlAcmKidNum As String
    ''' <summary>
    ''' Mode flag: "2" or "3" widens the department lists to all departments, and "2", "3" or "5"
    ''' turns on the stricter outlay check in CheckAllInputData.
    ''' </summary>
    Public strCtrlModFlag As String
    Public strCtrlStageFlag As String

    ''' <summary>
    ''' Controls whether the per-row next-year check box is shown; its value is loaded and saved
    ''' whether or not it is shown.
    ''' </summary>
    Public bolCtrlShowNextYearFlag As Boolean = False
    Public objCn As SqlConnection

    ''' <summary>
    ''' Set by AddData and EditData so that the next BindGrid2Data restores stored department, plan
    ''' and outlay codes through SetItem instead of looking them up; that bind resets it.
    ''' </summary>
    Private bolAddOldFlag As Boolean = False

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' SaveGrid2Data calls Clear on this table and fills it again with NewRow, so a table with
        ' the right columns must exist first; this load supplies it when no earlier call set one
        ' during the request.
        If objGrid2VisaDT Is Nothing Then
            objGrid2VisaDT = DB.BaseSql.DAT.BaseAct.GetActVisaDT(intCtrlDefYear, intCtrlAcmNo, 0, 0, , , , , , , 0, , 1, strCtrlStageFlag)
        End If

        ' Captures the posted grid values into the table during Load, which runs before click and
        ' change handlers, so BtnAddRow_Click and the other handlers append to what the user has
        ' typed rather than to the stored rows.
        If strWorkStatus = "add" OrElse strWorkStatus = "edit" Then
            Call SaveGrid2Data()
        End If

        Dim objDDL As DropDownList = CType(Me.FindControl("DDLBgtDep"), DropDownList)
        If Not objDDL Is Nothing Then
        End If

    End Sub

    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Outside add and edit the grid only displays data, so it is reloaded from the database;
        ' in add or edit the table built from the post and changed by the handlers is kept.
        If strWorkStatus <> "edit" And strWorkStatus <> "add" Then
            objGrid2VisaDT = DB.BaseSql.DAT.BaseAct.GetActVisaDT(intCtrlDefYear, intCtrlAcmNo, 0, 0, , , , , , , 0, , intCtrlAcmWordNum, strCtrlStageFlag)
        End If

        ' Binding must come first: BindGrid2Data walks the grid items that DataBind creates and
        ' pairs item i with table row i.
        Call LoadGrid2Data()
        Call BindGrid2Data()

    End Sub

#Region "Set Private Variable"

    ''' <summary>
    ''' Fills the header department list; parDepCode picks the item to select in add mode.
    ''' </summary>
    Private Sub LoadDDLData(Optional ByVal parDepCode As String = Nothing)
        Dim strDepStopDate As String
        Dim objDDL As DropDownList
        Dim objDT As DataTable

        ' The stop date derived from the default year and month filters out department codes that
        ' are no longer valid for that period.
        strDepStopDate = DB.BaseSql.DAT.BaseFun.GetBasicDataStopDate(intCtrlDefYear, intCtrlDefMonth)

        objDDL = CType(Me.FindControl("DDLBgtDep"), DropDownList)

        ' Mode flag "2" or "3", or a ticked "other department" box, lists every department;
        ' otherwise only strCtrlBgtDepNo is offered.
        If strCtrlModFlag = "2" OrElse strCtrlModFlag = "3" OrElse CBOtherBgtDep.Checked Then
            If objDDL IsNot Nothing Then
                objDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , strDepStopDate)
                ToolsFun.WebDDListFun.SetItems(objDDL, objDT, , , True)

                If strWorkStatus = "add" Then
                    ' For a String, VB treats Nothing as equal to "", so the optional default of
                    ' Nothing also falls back to strCtrlBgtDepNo.
                    If parDepCode = "" Then parDepCode = strCtrlBgtDepNo
                    objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, parDepCode)
                End If
            End If

        Else
            If objDDL IsNot Nothing Then

                ' Restricted list: GetDepDT is given strCtrlBgtDepNo as its filter, so the list
                ' normally holds just that department.
                objDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(, strCtrlBgtDepNo, , strDepStopDate)
                ToolsFun.WebDDListFun.SetItems(objDDL, objDT, , , False)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Read back by the host, and set by it to "add" or "edit" before the request's Load so that
    ''' Page_Load and PreRender treat the grid as editable.
    ''' </summary>
    Public Property SetWorkStatus() As String
        Get
            Return strWorkStatus

        End Get
        Set(ByVal Value As String)
            strWorkStatus = Value
        End Set
    End Property

    Public WriteOnly Property SetDefYear() As Integer
        Set(ByVal Value As Integer)
            intCtrlDefYear = Value
        End Set
    End Property

    Public WriteOnly Property SetDefMonth() As Integer
        Set(ByVal Value As Integer)
            intCtrlDefMonth = Value
        End Set
    End Property

    Public WriteOnly Property SetDefAcmNo() As Integer
        Set(ByVal Value As Integer)
            intCtrlAcmNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the department everywhere it is shown. parDepName is used only when there is no header
    ''' list and the rows carry the department themselves.
    ''' </summary>
    Public WriteOnly Property SetBgtDep(ByVal parDepName As String) As String
        Set(ByVal Value As String)
            Dim objDDL As DropDownList

            objDDL = CType(Me.FindControl("DDLBgtDep"), DropDownList)

            If objDDL IsNot Nothing Then
                objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, Value)
            Else
                ' Changes the per-row lists for the current render. The table rows are overwritten
                ' as well because PreRender binds from the table, and without that the next bind
                ' would bring back the old department.
                For k As Integer = 0 To DataGrid2.Items.Count - 1
                    objDDL = CType(DataGrid2.Items.Item(k).FindControl("DDLdgBgtDepCode"), DropDownList)

                    If objDDL IsNot Nothing Then
                        objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, Value)
                    End If
                Next
                For k As Integer = 0 To objGrid2VisaDT.Rows.Count - 1
                    objGrid2VisaDT.Rows(k).Item("acvBgtDepCode") = Value
                    objGrid2VisaDT.Rows(k).Item("acvBgtDepName") = parDepName
                Next
            End If

        End Set
    End Property

    Public WriteOnly Property SetDefAcmNoPrv() As Integer
        Set(ByVal Value As Integer)
            intCtrlAcmNoPrv = Value
        End Set
    End Property

    ''' <summary>
    ''' Prefers the department selected in the first grid row and falls back to the header list when
    ''' the grid is empty or the first row has no department list or selection; it returns "" when
    ''' neither exists.
    ''' </summary>
    Public ReadOnly Property GetBgtDep() As String
        Get
            Dim strResult As String = ""
            Dim objDDL As DropDownList
            With DataGrid2
                If .Items.Count > 0 Then
                    objDDL = CType(.Items(0).FindControl("DDLdgBgtDepCode"), DropDownList)
                    If objDDL IsNot Nothing Then strResult = objDDL.SelectedValue
                End If
            End With
            If strResult = "" Then
                objDDL = CType(Me.FindControl("DDLBgtDep"), DropDownList)
                If objDDL IsNot Nothing Then strResult = objDDL.SelectedValue
            End If
            Return strResult
        End Get
    End Property

    ''' <summary>
    ''' Counts rows whose delete box is unchecked; every grid item must contain CBdgDel, or the cast
    ''' result is Nothing and reading Checked throws.
    ''' </summary>
    Public ReadOnly Property GetGrid2Cnt() As Integer
        Get
            Dim i As Integer
            Dim intCnt As Integer = 0

            For i = 0 To DataGrid2.Items.Count - 1
                If Not CType(DataGrid2.Items(i).FindControl("CBdgDel"), CheckBox).Checked Then
                    intCnt += 1
                End If
            Next
            Return intCnt

        End Get
    End Property

    ''' <summary>
    ''' Reads the amount text of one row: commas are stripped and Val parses the leading number, so
    ''' "1,234.50" gives 1234.5 and "12x" gives 12. An index outside the grid returns the Double
    ''' default of 0.
    ''' </summary>
    Public ReadOnly Property GetGrid2Money(ByVal parRowIndex As Integer) As Double
        Get
            With DataGrid2
                If parRowIndex > -1 AndAlso parRowIndex <= .Items.Count - 1 Then
                    Return Val(Replace(CType(.Items(parRowIndex).FindControl("TBdgAcvMoney"), TextBox).Text, ",", ""))
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' Writes the amount into the first row whose delete box is unchecked and stops there. "#,0.##"
    ''' keeps a zero visible, so 0 shows as "0" and 1234.5 as "1,234.5".
    ''' </summary>
    Public Sub SetGrid2Money(ByVal parRowIndex As Integer, ByVal parMoneny As Double)
        Dim i As Integer
        Dim intCnt As Integer = 0

        For i = 0 To DataGrid2.Items.Count - 1
            If Not CType(DataGrid2.Items(i).FindControl("CBdgDel"), CheckBox).Checked Then
                CType(DataGrid2.Items(i).FindControl("TBdgAcvMoney"), TextBox).Text = Format(parMoneny, "#,0.##")
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Adds up GetGrid2Money over rows whose delete box exists and is unchecked; for amounts 100,
    ''' 2,000 (marked deleted) and 50 it returns 150.
    ''' </summary>
    Public ReadOnly Property GetVisaTotalMoney() As Double
        Get
            Dim intCnt As Integer
            Dim dblMoney As Double = 0
            Dim objCB As CheckBox

            For intCnt = 0 To DataGrid2.Items.Count - 1
                objCB = CType(DataGrid2.Items(intCnt).FindControl("CBdgDel"), CheckBox)
                If Not objCB Is Nothing Then
                    If Not objCB.Checked Then
                        dblMoney = dblMoney + GetGrid2Money(intCnt)
                    End If
                End If

            Next
            Return dblMoney

        End Get
    End Property

#End Region

    Private Sub ShowSelectData()

    End Sub

    Private Function GetMaxAcvNoInAcmNoPrv()

    End Function

    ''' <summary>
    ''' Recreates the grid items from the table. Because a DataTable binds through its DefaultView,
    ''' the sort left by AddRow decides the display order.
    ''' </summary>
    Private Sub LoadGrid2Data()
        DataGrid2.DataSource = objGrid2VisaDT
        DataGrid2.DataBind()
    End Sub

    ''' <summary>
    ''' Appends parQty new rows to the table. The rows reach the screen only at the next PreRender
    ''' bind.
    ''' </summary>
    Private Sub AddRow(Optional ByVal parQty As Integer = 1, Optional ByVal parCopyFlag As Boolean = False)
        Dim objRow As DataRow
        For k As Integer = 1 To parQty
            objRow = objGrid2VisaDT.NewRow()
            objRow("acmYear") = intCtrlDefYear
            objRow("acmNo") = intCtrlAcmNo
            ' With no rows yet, the first row gets acvNo 1 and the default budget year and month.
            If objGrid2VisaDT.Rows.Count > 0 Then
                objGrid2VisaDT.DefaultView.Sort = " acvNo Desc "
                ' The new acvNo is the current highest acvNo plus 1; the highest includes the rows
                ' added before it. For example, with a highest of 4 and two rows added, they get 5 and 6.
                objRow("acvNo") = objGrid2VisaDT.DefaultView.Item(0).Item("acvNo") + 1

                ' Copy mode takes the dimension fields of the row with the highest acvNo, that is
                ' the last added, so a run of copies repeats the same plan, outlay and department.
                If parCopyFlag Then
                    objRow("acvBgtDepCode") = objGrid2VisaDT.DefaultView.Item(0).Item("acvBgtDepCode")
                    objRow("acvPlanCode") = objGrid2VisaDT.DefaultView.Item(0).Item("acvPlanCode")
                    objRow("acvOutlayCode") = objGrid2VisaDT.DefaultView.Item(0).Item("acvOutlayCode")
                    objRow("acvOutlayYear") = objGrid2VisaDT.DefaultView.Item(0).Item("acvOutlayYear")
                    objRow("acvBizCode") = objGrid2VisaDT.DefaultView.Item(0).Item("acvBizCode")
                    objRow("acvAccKind") = objGrid2VisaDT.DefaultView.Item(0).Item("acvAccKind")
                    objRow("acvBgtSourceCode") = objGrid2VisaDT.DefaultView.Item(0).Item("acvBgtSourceCode")
                    objRow("acvPrePayFlag") = objGrid2VisaDT.DefaultView.Item(0).Item("acvPrePayFlag")
                    objRow("inspect") = objGrid2VisaDT.DefaultView.Item(0).Item("inspect")
                    objRow("acvBgtYear") = objGrid2VisaDT.DefaultView.Item(0).Item("acvBgtYear")
                    objRow("acvBgtMonth") = objGrid2VisaDT.DefaultView.Item(0).Item("acvBgtMonth")
                Else
                    objRow("acvBgtYear") = intCtrlDefYear
                    objRow("acvBgtMonth") = intCtrlDefMonth
                End If

                ' Puts the view back in ascending acvNo order, which is the order the grid is
                ' bound in.
                objGrid2VisaDT.DefaultView.Sort = "acvNo Asc"


            Else
                objRow("acvBgtYear") = intCtrlDefYear
                objRow("acvBgtMonth") = intCtrlDefMonth
                objRow("acvNo") = 1
            End If

            objGrid2VisaDT.Rows.Add(objRow)
        Next

    End Sub

    ''' <summary>
    ''' Fills the controls of each bound grid row from the matching table row. In add or edit mode
    ''' each list gets its full set of choices with the stored value selected; otherwise each list
    ''' is reduced to a single item holding the stored code and name, and every control is disabled.
    ''' </summary>
    Private Sub BindGrid2Data()
        Dim objDT As DataTable
        Dim objFundDT As DataTable

        Dim i As Integer
        Dim strDepStopDate As String = DB.BaseSql.DAT.BaseFun.GetBasicDataStopDate(intCtrlDefYear, intCtrlDefMonth)

        Dim strShowCodeStyle As String

        ' Caches the ShowCodeStyle app setting in the session; appending "" turns a missing
        ' setting into "" so the session entry is set even then.
        If System.Web.HttpContext.Current.Session("_ShowCodeStyle") Is Nothing Then
            System.Web.HttpContext.Current.Session("_ShowCodeStyle") = _
                System.Configuration.ConfigurationSettings.AppSettings("ShowCodeStyle") & ""
        End If
        strShowCodeStyle = Session("_ShowCodeStyle")

        Dim strOtherTerms As String = System.Configuration.ConfigurationManager.AppSettings("OulTerms")
        Dim objOulDT As DataTable
        Dim objPlanDT As DataTable
        Dim objBizDT As DataTable
        Dim objDepDT As DataTable = Nothing
        Dim objPlanCateDT As DataTable = Nothing
        Dim objCostKndDT As DataTable = Nothing

        Dim strDepCode As String
        Dim intDepPlanOutlayYear As Integer = 0

        Dim objOulSL As SortedList 'Outlay SortedList
        Dim objPlanSL As SortedList 'Plan SortedList

        Dim bolEdit As Boolean

        With DataGrid2

            ' Nothing is filled when the grid or the table is empty; the loop below indexes both
            ' by the same i.
            If .Items.Count > 0 AndAlso objGrid2VisaDT.Rows.Count > 0 Then
                Dim dbConn As SqlConnection
                dbConn = ToolsFun.MsDbFun.NewConn
                dbConn.Open()

                Dim objDDLDepCode As DropDownList
                objDDLDepCode = CType(Me.FindControl("DDLBgtDep"), DropDownList)
                If Not objDDLDepCode Is Nothing Then strDepCode = objDDLDepCode.SelectedValue

                bolEdit = False
                If strWorkStatus = "add" OrElse strWorkStatus = "edit" Then
                    bolEdit = True

                    ' In edit mode, plan and outlay tables are cached in ViewState SortedLists
                    ' keyed by department, year and plan, so postbacks can reuse them without
                    ' querying again; ClearVSOutlayDT trims the outlay cache.
                    If Me.ViewState("objOulSL") Is Nothing Then
                        Me.ViewState("objOulSL") = New SortedList
                    End If
                    objOulSL = CType(Me.ViewState("objOulSL"), SortedList)

                    If Me.ViewState("objPlanSL") Is Nothing Then
                        Me.ViewState("objPlanSL") = New SortedList
                    End If
                    objPlanSL = CType(Me.ViewState("objPlanSL"), SortedList)
                Else
                    bolEdit = False
                End If

                Dim objDDLBgtDep As DropDownList
                objDDLBgtDep = CType(Me.FindControl("DDLBgtDep"), DropDownList)



                ' In display mode the header department list is reduced to one item built from
                ' table row i, which is still 0 here. Its value is acmBgtUnitNo, or acmWorkUnitNo
                ' when the unit number is empty.
                If strWorkStatus <> "edit" And strWorkStatus <> "add" Then
                    If Not objDDLBgtDep Is Nothing Then
                        objDDLBgtDep.Items.Clear()

                        Dim objLI As New ListItem
                        objLI.Text = objGrid2VisaDT.Rows(i).Item("BgtDepName") & ""
                        objLI.Value = IIf(objGrid2VisaDT.Rows(i).Item("acmBgtUnitNo") & "" = "", objGrid2VisaDT.Rows(i).Item("acmWorkUnitNo") & "", objGrid2VisaDT.Rows(i).Item("acmBgtUnitNo") & "")
                        objDDLBgtDep.Items.Add(objLI)
                    End If
                End If


                'Edit----------------------------------------------
                If bolEdit Then
                    ' Lookup tables loaded once per bind and shared by every row: account kinds,
                    ' budget sources, plan categories and departments.
                    objDT = DB.BasicData.DAT.BasicDataDT.GetAccKindDT

                    objFundDT = DB.BasicData.DAT.BasicDataDT.GetBgtSourceDT(, , , , 1)
                    objPlanCateDT = DB.BaseSql.DAT.codPlanCategory.GetSelectData()
                    ' Here the full department list depends on mode flag "2" or the "other
                    ' department" box; otherwise it is filtered to strCtrlBgtDepNo.
                    If strCtrlModFlag & "" = "2" OrElse CBOtherBgtDep.Checked Then
                        objDepDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , strDepStopDate)
                    Else
                        objDepDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(, strCtrlBgtDepNo, , strDepStopDate)
                    End If
                    ' The outlay year is part of the cache keys: it comes from the DDLOulYear list
                    ' when that control exists, else from the default year.
                    Dim objDDLOulYear As DropDownList
                    objDDLOulYear = CType(Me.FindControl("DDLOulYear"), DropDownList)
                    If Not objDDLOulYear Is Nothing Then
                        intDepPlanOutlayYear = CInt(objDDLOulYear.SelectedValue)
                    Else
                        intDepPlanOutlayYear = intCtrlDefYear
                    End If

                    ' Cache key example: department "D1" with outlay year 10 gives "PlanDT_D1_10";
                    ' a miss queries GetDepPlanDT and stores the result for later postbacks.
                    If strDepCode <> Nothing Then
                        If objPlanSL("PlanDT_" & strDepCode & "_" & intDepPlanOutlayYear) Is Nothing Then
                            objPlanDT = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(, intCtrlDefYear, strDepCode, , strDepStopDate, , ":", False, "1", " A.plnCategory Like '%_2'")
                            objPlanSL("PlanDT_" & strDepCode & "_" & intDepPlanOutlayYear) = objPlanDT
                        Else
                            objPlanDT = CType(objPlanSL("PlanDT_" & strDepCode & "_" & intDepPlanOutlayYear), DataTable)
                        End If
                    End If

                End If
                'Edit----------------------------------------------
                Dim strAcmMarkDate As String
                Dim intAcmMarkMonth As Integer
                Dim intAcmMarkYear As Integer
                ' The host fills strAcmMarkDate through the ByRef event argument; if no handler is
                ' attached, it stays Nothing and both mark parts become 0.
                RaiseEvent GetAcmMarkDate(strAcmMarkDate)

                If strAcmMarkDate & "" = "" Then
                    intAcmMarkMonth = 0
                    intAcmMarkYear = 0
                Else
                    Dim arrAcmMarkDate As String()
                    ' The first two "/"-separated parts are the mark year and month, so "12/3/5"
                    ' gives year 12 and month 3; a value with no "/" gives 0 for both. They are
                    ' shown for rows whose budget year or month is blank.
                    arrAcmMarkDate = strAcmMarkDate.Split("/")
                    If UBound(arrAcmMarkDate) < 1 Then
                        intAcmMarkMonth = 0
                        intAcmMarkYear = 0
                    Else
                        intAcmMarkYear = CInt(arrAcmMarkDate(0))
                        intAcmMarkMonth = CInt(arrAcmMarkDate(1))
                    End If
                End If

                ' Grid item i and table row i describe the same line; each block below looks up
                ' one optional control by ID and skips it when the template has no such control.
                For i = 0 To .Items.Count - 1
                    Dim strAcvNo As String
                    ' The tooltip "acmYear:acmNo:acvNo" is how SaveGrid2Data gets each row's acvNo
                    ' back on postback; it takes the third part of that string.
                    If Not CType(.Items(i).FindControl("LBdgAcvNo"), Label) Is Nothing Then
                        strAcvNo = objGrid2VisaDT.Rows(i).Item("acmYear") & ":" & objGrid2VisaDT.Rows(i).Item("acmNo") & ":" & objGrid2VisaDT.Rows(i).Item("acvNo")
                        CType(.Items(i).FindControl("LBdgAcvNo"), Label).ToolTip = strAcvNo
                    End If

                    Dim objCBNextYearFlag As CheckBox
                    objCBNextYearFlag = CType(Me.DataGrid2.Items(i).FindControl("CBNextYearFlag"), CheckBox)
                    If Not objCBNextYearFlag Is Nothing Then
                        objCBNextYearFlag.Enabled = bolEdit
                        ' Any stored flag other than empty or "0" shows as checked; SaveGrid2Data
                        ' writes it back as "1" or "0".
                        objCBNextYearFlag.Checked = IIf(objGrid2VisaDT.Rows(i).Item("acvNextYearFlag") & _
                            "" = "" OrElse objGrid2VisaDT.Rows(i).Item("acvNextYearFlag") & "" = "0", False, True)
                        objCBNextYearFlag.Visible = bolCtrlShowNextYearFlag
                    End If


                    Dim objTB As TextBox
                    objTB = CType(Me.DataGrid2.Items(i).FindControl("TBdgAcvBgtYear"), TextBox)
                    If Not objTB Is Nothing Then
                        ' A blank budget year shows the mark year. SaveGrid2Data turns a value
                        ' equal to the mark year back into DBNull, so with mark year 12 an empty
                        ' field shows 12 and saves as DBNull again.
                        If objGrid2VisaDT.Rows(i).Item("acvBgtYear") & "" = "" Then
                            objTB.Text = intAcmMarkYear
                        Else
                            objTB.Text = objGrid2VisaDT.Rows(i).Item("acvBgtYear") & ""
                        End If
                        objTB.Enabled = bolEdit
                    End If

                    objTB = CType(Me.DataGrid2.Items(i).FindControl("TBdgAcvBgtMonth"), TextBox)
                    If Not objTB Is Nothing Then
                        If objGrid2VisaDT.Rows(i).Item("acvBgtMonth") & "" = "" Then
                            objTB.Text = intAcmMarkMonth
                        Else
                            objTB.Text = objGrid2VisaDT.Rows(i).Item("acvBgtMonth") & ""
                        End If
                        objTB.Enabled = bolEdit
                    End If

                    Dim objDDL As DropDownList

                    ' Each list follows this pattern: in edit mode load the full lookup and select
                    ' the stored code, and otherwise show a single item with the stored code and
                    ' its joined name column.
                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgKind"), DropDownList)
                    If Not objDDL Is Nothing Then
                        If bolEdit Then
                            ToolsFun.WebDDListFun.SetItems(objDDL, objDT, , , , True)
                            objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, objGrid2VisaDT.Rows(i).Item("acvAccKind") & "")
                        Else
                            Dim objLI As New ListItem
                            objLI.Value = objGrid2VisaDT.Rows(i).Item("acvAccKind") & ""
                            objLI.Text = objGrid2VisaDT.Rows(i).Item("AccKindName") & ""
                            objDDL.Items.Clear()
                            objDDL.Items.Add(objLI)
                        End If
                        objDDL.Enabled = bolEdit
                    End If


                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgbgtSource"), DropDownList)
                    If Not objDDL Is Nothing Then
                        If bolEdit Then
                            ToolsFun.WebDDListFun.SetItems(objDDL, objFundDT, , , , True)
                            objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, objGrid2VisaDT.Rows(i).Item("acvBgtSourceCode") & "")
                        Else
                            Dim objLI As New ListItem
                            objLI.Value = objGrid2VisaDT.Rows(i).Item("acvBgtSourceCode") & ""
                            objLI.Text = objGrid2VisaDT.Rows(i).Item("orgName") & ""
                            objDDL.Items.Clear()
                            objDDL.Items.Add(objLI)
                        End If
                        objDDL.Enabled = bolEdit

                        objTB = CType(MyWebTools.ObjCtrlTool.FindCtrl(DataGrid2.Items.Item(i), "TBAcvBgtSourCnt"), TextBox)
                        Call MyWebTools.ObjCtrlTool.SetCtrlEnabled(objTB, bolEdit)

                        ' Budget source "30" shows the count box and its title. Other sources hide
                        ' both with display:none but still write the value, so the box exists for
                        ' script that may show it again. CheckAllInputData requires a non-zero
                        ' count for "30".
                        If objGrid2VisaDT.Rows(i).Item("acvBgtSourceCode").ToString() = "30" Then
                            Call MyWebTools.ObjCtrlTool.SetCtrlVal(objTB, objGrid2VisaDT.Rows(i).Item("acvBgtSourCnt").ToString())

                            Call MyWebTools.ObjCtrlTool.SetCtrlAttributesVal(objTB, "style", "display:block")


                            MyWebTools.ObjCtrlTool.SetCtrlAttributesVal(DataGrid2.Items.Item(i), "LBAcvBgtSourTitle", "style", "display:block")
                        Else
                            Call MyWebTools.ObjCtrlTool.SetCtrlVal(objTB, objGrid2VisaDT.Rows(i).Item("acvBgtSourCnt").ToString())
                            MyWebTools.ObjCtrlTool.SetCtrlAttributesVal(objTB, "style", "display:none")

                            MyWebTools.ObjCtrlTool.SetCtrlAttributesVal(DataGrid2.Items.Item(i), "LBAcvBgtSourTitle", "style", "display:none")
                        End If
                    End If

                    ' Only a visible row department list is filled. Its selected value then
                    ' becomes strDepCode for this row's business, plan-picker, plan and outlay
                    ' lookups; when it is absent or hidden, strDepCode keeps its earlier value.
                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgBgtDepCode"), DropDownList)
                    If Not objDDL Is Nothing Then
                        If objDDL.Visible Then
                            If bolEdit Then
                                ToolsFun.WebDDListFun.SetItems(objDDL, objDepDT, , , , True)
                                ' Right after AddData or EditData, a stored department code goes
                                ' to SetItem with its name instead of being looked up by index,
                                ' after any selection is cleared.
                                If objGrid2VisaDT.Rows(i).Item("acvBgtDepCode") & "" <> "" AndAlso bolAddOldFlag Then
                                    objDDL.SelectedIndex = -1
                                    ToolsFun.WebDDListFun.SetItem(objDDL.Items, objGrid2VisaDT.Rows(i).Item("acvBgtDepCode") & "", objGrid2VisaDT.Rows(i).Item("acvBgtDepName") & "")
                                Else
                                    objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, objGrid2VisaDT.Rows(i).Item("acvBgtDepCode") & "")
                                End If

                            Else
                                Dim objLI As New ListItem
                                objLI.Value = objGrid2VisaDT.Rows(i).Item("acvBgtDepCode") & ""
                                objLI.Text = objGrid2VisaDT.Rows(i).Item("acvBgtDepName") & ""
                                objDDL.Items.Clear()
                                objDDL.Items.Add(objLI)
                            End If

                            objDDL.Enabled = bolEdit

                            strDepCode = objDDL.SelectedValue
                        End If
                    End If

                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgBiz"), DropDownList)
                    If Not objDDL Is Nothing Then
                        If bolEdit Then
                            ' Business codes are queried per row with that row's department and
                            ' are not cached.
                            objBizDT = DB.LSBAct.DAT.BaseCodeDT.GetDepBizDT(, intCtrlDefYear, , strDepCode, strDepStopDate)
                            ToolsFun.WebDDListFun.SetItems(objDDL, objBizDT, , , , True)
                            objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, objGrid2VisaDT.Rows(i).Item("acvBizCode") & "")
                        Else
                            Dim objLI As New ListItem
                            ' The display value "outlayYear:bizCode" matches the format that
                            ' SaveGrid2Data splits on ":".
                            objLI.Value = objGrid2VisaDT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows(i).Item("acvBizCode") & ""
                            objLI.Text = objGrid2VisaDT.Rows(i).Item("BizName") & ""
                            objDDL.Items.Clear()
                            objDDL.Items.Add(objLI)
                        End If
                        objDDL.Enabled = bolEdit
                    End If

                    Dim objHBTN As HtmlControls.HtmlInputButton
                    objHBTN = CType(DataGrid2.Items(i).FindControl("BtnPlanPicker"), HtmlControls.HtmlInputButton)
                    If Not objHBTN Is Nothing Then
                        If bolEdit Then
                            objHBTN.Disabled = False
                        Else
                            objHBTN.Disabled = True
                        End If

                        ' With no department yet, the header list is used. The Try turns a missing
                        ' header list, whose cast gives Nothing, into "" instead of an exception.
                        If strDepCode = "" Then
                            Try
                                strDepCode = CType(Me.FindControl("DDLBgtDep"), DropDownList).SelectedValue

                            Catch ex As Exception
                                strDepCode = ""

                            End Try
                        End If
                        Dim strOtherBgtDep As String
                        Try
                            ' The "other department" flag becomes "1" or "0", and "0" when the
                            ' check box cannot be found.
                            strOtherBgtDep = IIf(CType(Me.FindControl("CBOtherBgtDep"), CheckBox).Checked, "1", "0")

                        Catch ex As Exception
                            strOtherBgtDep = "0"
                        End Try

                        ' The client-side picker receives the outlay year, mode flag, department
                        ' and other-department flag. Val of an empty outlay year is 0, so a row
                        ' with no outlay year sends the default year.
                        objHBTN.Attributes.Add("onclick", "CallPickerFun(this, 'BtnPlanPicker', '" & IIf(Val(objGrid2VisaDT.Rows(i).Item("acvOutlayYear") & "") = 0, intCtrlDefYear, Val(objGrid2VisaDT.Rows(i).Item("acvOutlayYear") & "")) & "', '" & strCtrlModFlag & "', '" & strDepCode & "','" & strOtherBgtDep & "');")

                    End If

                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgPlanCate"), DropDownList)
                    If Not objDDL Is Nothing Then
                        If bolEdit Then
                            ToolsFun.WebDDListFun.SetItems(objDDL, objPlanCateDT, , , False, True)
                            If objGrid2VisaDT.Rows(i).Item("acvPlanCateCode") & "" <> "" Then
                                objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, objGrid2VisaDT.Rows(i).Item("acvPlanCateCode"))
                            End If

                        Else
                            Dim objLI As New ListItem
                            objLI.Value = objGrid2VisaDT.Rows(i).Item("acvPlanCateCode")
                            objLI.Text = objGrid2VisaDT.Rows(i).Item("plnCateName")
                            objDDL.Items.Clear()
                            objDDL.Items.Add(objLI)
                        End If
                        objDDL.Enabled = bolEdit

                        ' "Travel" documents keep plan category changes on the client; other kinds
                        ' post back when the category changes.
                        Select Case LCase(strCtrlAcmKidNum)
                            Case LCase("Travel")
                                objDDL.AutoPostBack = False
                            Case Else
                                objDDL.AutoPostBack = True
                        End Select
                    Else
                        ' Templates without a category list use a hidden field for the code and a
                        ' text box for the name, which SaveGrid2Data and CheckAllInputData read
                        ' back.
                        Dim objHTexBox As HtmlControls.HtmlInputHidden
                        objHTexBox = CType(DataGrid2.Items(i).FindControl("HTBdgPlanCateCode"), HtmlControls.HtmlInputHidden)
                        If Not objHTexBox Is Nothing Then
                            objHTexBox.Value = objGrid2VisaDT.Rows(i).Item("acvPlanCateCode") & ""
                        End If

                        Dim objTexBox As TextBox
                        objTexBox = CType(DataGrid2.Items(i).FindControl("TBdgPlanCateName"), TextBox)
                        If Not objTexBox Is Nothing Then
                            objTexBox.Text = objGrid2VisaDT.Rows(i).Item("plnCateName") & ""
                            objTexBox.ToolTip = objGrid2VisaDT.Rows(i).Item("acvPlanCateCode") & ""
                        End If

                    End If

                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgPlan"), DropDownList)

                    If Not objDDL Is Nothing Then
                        If bolEdit Then

                            ' On a cache miss with more than 10 cached entries, the plan table is
                            ' fetched but not stored, which keeps the ViewState SortedList from
                            ' growing without limit.
                            If objPlanSL("PlanDT_" & strDepCode & " _" & intDepPlanOutlayYear) Is Nothing Then
                                If objPlanSL.Count > 10 Then
                                    objPlanDT = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(, intCtrlDefYear, strDepCode, , strDepStopDate, , ":", False, "1", " A.plnCategory Like '%_2'", , , True)
                                Else
                                    objPlanDT = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(, intCtrlDefYear, strDepCode, , strDepStopDate, , ":", False, "1", " A.plnCategory Like '%_2'", , , True)
                                    objPlanSL("PlanDT_" & strDepCode & " _" & intDepPlanOutlayYear) = objPlanDT
                                End If
                            Else
                                objPlanDT = CType(objPlanSL("PlanDT_" & strDepCode & " _" & intDepPlanOutlayYear), DataTable)
                            End If

                            ToolsFun.WebDDListFun.SetItems(objDDL, objPlanDT, "......", , , True)
                            objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, objGrid2VisaDT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows(i).Item("acvPlanCode") & "", True)
                            If objGrid2VisaDT.Rows(i).Item("acvPlanCode") & "" <> "" AndAlso bolAddOldFlag Then
                                ToolsFun.WebDDListFun.SetItem(objDDL.Items, objGrid2VisaDT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows(i).Item("acvPlanCode") & "")
                            End If

                        Else
                            Dim objLI As New ListItem
                            If System.Web.HttpContext.Current.Session("_ShowCodeStyle") Is Nothing Then
                                System.Web.HttpContext.Current.Session("_ShowCodeStyle") = _
                                    System.Configuration.ConfigurationSettings.AppSettings("ShowCodeStyle") & ""
                            End If
                            ' Session style "1" labels the single display item with the plan's
                            ' alias number; other values use the plan code. The tooltip always
                            ' shows the plan code.
                            If System.Web.HttpContext.Current.Session("_ShowCodeStyle") = "1" Then
                                objLI.Text = objGrid2VisaDT.Rows(i).Item("plnAliasNo") & " " & objGrid2VisaDT.Rows(i).Item("PlanName") & ""
                            Else
                                objLI.Text = objGrid2VisaDT.Rows(i).Item("acvPlanCode") & " " & objGrid2VisaDT.Rows(i).Item("PlanName") & ""
                            End If

                            objLI.Value = objGrid2VisaDT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows(i).Item("acvPlanCode") & ""
                            objDDL.ToolTip = objGrid2VisaDT.Rows(i).Item("acvPlanCode") & " " & objGrid2VisaDT.Rows(i).Item("PlanName") & ""
                            objDDL.Items.Clear()
                            objDDL.Items.Add(objLI)
                        End If
                        objDDL.Enabled = bolEdit

                        Select Case LCase(strCtrlAcmKidNum)
                            Case LCase("Travel")
                                objDDL.AutoPostBack = False
                            Case Else
                                objDDL.AutoPostBack = True
                        End Select

                    Else

                        Dim objHTexBox As HtmlControls.HtmlInputHidden
                        objHTexBox = CType(DataGrid2.Items(i).FindControl("HTBdgPlanCode"), HtmlControls.HtmlInputHidden)
                        If Not objHTexBox Is Nothing Then
                            objHTexBox.Value = objGrid2VisaDT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows(i).Item("acvPlanCode") & ""
                        End If

                        Dim objTexBox As TextBox
                        objTexBox = CType(DataGrid2.Items(i).FindControl("TBdgPlanName"), TextBox)
                        If Not objTexBox Is Nothing Then
                            objTexBox.Text = objGrid2VisaDT.Rows(i).Item("acvPlanCode") & " " & objGrid2VisaDT.Rows(i).Item("PlanName") & ""
                            objTexBox.ToolTip = objGrid2VisaDT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows(i).Item("acvPlanCode") & ""
                        End If
                    End If

                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgOul"), DropDownList)
                    If Not objDDL Is Nothing Then
                        If bolEdit Then

                            ' The outlay list depends on the plan selected in this row; a value
                            ' splits on ":" into year and code only when it has exactly two parts,
                            ' else year 0 and an empty plan code are used.
                            Dim intPlanYear As Integer = 0
                            Dim strPlanCode As String = ""

                            If IsNothing(CType(DataGrid2.Items(i).FindControl("DDLdgPlan"), DropDownList)) = False Then
                                If CType(DataGrid2.Items(i).FindControl("DDLdgPlan"), DropDownList).SelectedValue <> "" Then

                                    Dim arrValue() As String = CType(DataGrid2.Items(i).FindControl("DDLdgPlan"), DropDownList).SelectedValue.Split(":")
                                    If UBound(arrValue) = 1 Then
                                        intPlanYear = CInt(Val(arrValue(0)))
                                        strPlanCode = arrValue(1)
                                    End If
                                End If
                            End If


                            Dim strOtherTermsS As String

                            ' "TCase" documents list only outlay codes starting with 0251 or 04,
                            ' and other kinds exclude exactly those codes; both keep levels of 3
                            ' and deeper.
                            If LCase(strCtrlAcmKidNum) = LCase("TCase") Then
                                strOtherTermsS = " AND (A.oulOutlayCode Like '0251%' OR A.oulOutlayCode LIKE '04%') AND (A.oulLevel >= 3)"
                            Else
                                strOtherTermsS = " AND (A.oulOutlayCode NOT Like '0251%' AND A.oulOutlayCode NOT LIKE '04%') AND (A.oulLevel >= 3)"
                            End If

                            ' The outlay cache key joins plan code, department and outlay year,
                            ' for example "OutlayDT_P1_D1_10". It uses the same limit as plans:
                            ' past 10 entries the table is bound directly without being cached.
                            If objOulSL("OutlayDT_" & strPlanCode & "_" & strDepCode & "_" & intDepPlanOutlayYear) Is Nothing Then
                                If objOulSL.Count > 10 Then
                                    objOulDT = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", intPlanYear, strDepCode, strPlanCode, , strDepStopDate, , ":", False, "1", strOtherTermsS)
                                    ToolsFun.WebDDListFun.SetItems(objDDL, objOulDT, "......", , , True)
                                Else
                                    objOulSL("OutlayDT_" & strPlanCode & "_" & strDepCode & "_" & intDepPlanOutlayYear) = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", intPlanYear, strDepCode, strPlanCode, , strDepStopDate, , ":", False, "1", strOtherTermsS)
                                    ToolsFun.WebDDListFun.SetItems(objDDL, objOulSL("OutlayDT_" & strPlanCode & "_" & strDepCode & "_" & intDepPlanOutlayYear), "......", , , True)
                                End If
                            Else
                                ToolsFun.WebDDListFun.SetItems(objDDL, objOulSL("OutlayDT_" & strPlanCode & "_" & strDepCode & "_" & intDepPlanOutlayYear), "......", , , True)
                            End If


                            ' The selection is cleared first so that the item chosen by SetItem or
                            ' FindIdx for "acvOutlayYear:acvOutlayCode" is the only selected one.
                            objDDL.SelectedIndex = -1
                            If objGrid2VisaDT.Rows(i).Item("acvOutlayCode") & "" <> "" AndAlso bolAddOldFlag Then
                                ToolsFun.WebDDListFun.SetItem(objDDL.Items, objGrid2VisaDT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows(i).Item("acvOutlayCode") & "")
                            Else
                                objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, objGrid2VisaDT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows(i).Item("acvOutlayCode") & "")
                            End If

                        Else
                            Dim objLI As New ListItem
                            objLI.Value = objGrid2VisaDT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows(i).Item("acvOutlayCode") & ""
                            objLI.Text = objGrid2VisaDT.Rows(i).Item("acvOutlayCode") & " " & objGrid2VisaDT.Rows(i).Item("OulName") & ""
                            objDDL.Items.Clear()
                            objDDL.Items.Add(objLI)

                            objDDL.ToolTip = objGrid2VisaDT.Rows(i).Item("acvOutlayCode") & " " & objGrid2VisaDT.Rows(i).Item("OulName") & ""
                        End If
                        objDDL.Enabled = bolEdit
                    Else
                        Dim objHTexBox As HtmlControls.HtmlInputHidden
                        objHTexBox = CType(DataGrid2.Items(i).FindControl("HTBdgOulCode"), HtmlControls.HtmlInputHidden)
                        If Not objHTexBox Is Nothing Then
                            objHTexBox.Value = objGrid2VisaDT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows(i).Item("acvOutlayCode") & ""

                        End If


                        Dim objTexBox As TextBox
                        objTexBox = CType(DataGrid2.Items(i).FindControl("TBdgOulName"), TextBox)
                        If Not objTexBox Is Nothing Then
                            objTexBox.Text = objGrid2VisaDT.Rows(i).Item("acvOutlayCode") & " " & objGrid2VisaDT.Rows(i).Item("OulName") & ""
                            objTexBox.ToolTip = objGrid2VisaDT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows(i).Item("acvOutlayCode") & ""
                        End If
                    End If

                    objTB = CType(DataGrid2.Items(i).FindControl("TBdgAcvMoney"), TextBox)
                    If Not objTB Is Nothing Then
                        ' "#,#.##" shows 1234.5 as "1,234.5" and a zero amount as an empty box;
                        ' GetGrid2Money and SaveGrid2Data read an empty box as 0.
                        objTB.Text = Format(Val(objGrid2VisaDT.Rows(i).Item("acvMoney") & ""), "#,#.##")
                        objTB.Enabled = bolEdit
                    End If

                    objTB = CType(DataGrid2.Items(i).FindControl("TBdgAcvMemo"), TextBox)
                    If Not objTB Is Nothing Then
                        objTB.Text = objGrid2VisaDT.Rows(i).Item("acvMemo") & ""
                        objTB.Enabled = bolEdit
                        objTB.ToolTip = objGrid2VisaDT.Rows(i).Item("acvMemo") & ""

                    End If

                    Dim objCB As CheckBox
                    objCB = CType(DataGrid2.Items(i).FindControl("CBdgPrePay"), CheckBox)
                    If Not objCB Is Nothing Then
                        objCB.Checked = IIf(objGrid2VisaDT.Rows(i).Item("acvPrePayFlag") & "" = "1", True, False)
                        objCB.Enabled = bolEdit
                    End If

                    objCB = CType(DataGrid2.Items(i).FindControl("CBdginspect"), CheckBox)
                    If Not objCB Is Nothing Then
                        objCB.Checked = IIf(objGrid2VisaDT.Rows(i).Item("inspect") & "" = "1", True, False)
                        objCB.Enabled = bolEdit
                    End If

                    objCB = CType(DataGrid2.Items(i).FindControl("CBdgDel"), CheckBox)
                    If Not objCB Is Nothing Then
                        objCB.Enabled = bolEdit
                    End If

                    Dim objBtnRptDtl As HtmlControls.HtmlInputButton
                    objBtnRptDtl = CType(DataGrid2.Items(i).FindControl("BtnRptDtl"), HtmlControls.HtmlInputButton)
                    If Not objBtnRptDtl Is Nothing Then
                        objBtnRptDtl.Disabled = IIf(bolEdit, False, True)
                        ' The "acmYear:acmNo:acvNo" key of the row is attached to the
                        ' report-detail button as an attribute, to be read on the client.
                        objBtnRptDtl.Attributes.Add("cssclass", objGrid2VisaDT.Rows(i).Item("acmYear") & ":" & objGrid2VisaDT.Rows(i).Item("acmNo") & ":" & objGrid2VisaDT.Rows(i).Item("acvNo"))
                    End If

                    Dim objDDLdgAcvCostKind As DropDownList
                    objDDLdgAcvCostKind = CType(DataGrid2.Items(i).FindControl("DDLdgAcvCostKind"), DropDownList)
                    If Not objDDLdgAcvCostKind Is Nothing Then
                        If bolEdit Then
                            ToolsFun.WebDDListFun.SetItems(objDDLdgAcvCostKind, objCostKndDT, , , False, True)
                            objDDLdgAcvCostKind.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDLdgAcvCostKind.Items, objGrid2VisaDT.Rows(i).Item("acvCostKind") & "")
                        Else
                            Dim objLI As New ListItem
                            objLI.Value = objGrid2VisaDT.Rows(i).Item("acvCostKind") & ""
                            objLI.Text = objGrid2VisaDT.Rows(i).Item("CostKindName") & ""
                            objDDLdgAcvCostKind.Items.Clear()
                            objDDLdgAcvCostKind.Items.Add(objLI)
                        End If
                        objDDLdgAcvCostKind.Enabled = bolEdit
                    End If
                Next

                ToolsFun.MsDbFun.CloseConn(dbConn)

            End If

        End With

        ' The SetItem path applies only to the first bind after AddData or EditData; later binds
        ' in the same request select by lookup.
        bolAddOldFlag = False
    End Sub

    ''' <summary>
    ''' Rebuilds the table from the posted grid controls: the table keeps its columns, its rows are
    ''' replaced, and rows with the delete box checked are left out, which is how deletion takes
    ''' effect. Every grid item needs CBdgDel, LBdgAcvNo, CBNextYearFlag and both budget-date boxes.
    ''' </summary>
    Public Sub SaveGrid2Data()
        'Cmd 1.Session,2.CommandArgument
        Dim i As Integer
        Dim strAcmMarkDate As String

        ' Clear removes the rows but keeps the columns and constraints, so NewRow below gets the
        ' full row shape.
        objGrid2VisaDT.Clear()

        RaiseEvent GetAcmMarkDate(strAcmMarkDate)
        Dim intAcmMarkMonth As Integer
        Dim intAcmMarkYear As Integer

        ' Same mark-date parsing as BindGrid2Data, so both sides compare against the same year and
        ' month.
        If strAcmMarkDate & "" = "" Then
            intAcmMarkMonth = 0
            intAcmMarkYear = 0
        Else
            Dim arrAcmMarkDate As String()
            arrAcmMarkDate = strAcmMarkDate.Split("/")
            If UBound(arrAcmMarkDate) < 1 Then
                intAcmMarkMonth = 0
                intAcmMarkYear = 0
            Else
                intAcmMarkYear = CInt(arrAcmMarkDate(0))
                intAcmMarkMonth = CInt(arrAcmMarkDate(1))
            End If
        End If

        With DataGrid2
            Dim objRow As DataRow
            Dim arrValue() As String
            Dim objDDL As DropDownList
            Dim objTB As TextBox
            Dim objCB As CheckBox
            Dim objHTB As HtmlControls.HtmlInputHidden
            For i = 0 To .Items.Count - 1
                ' Deleted rows get no table row; after UpdateEditData replaces the stored lines,
                ' they are gone from the database as well.
                If Not CType(.Items(i).FindControl("CBdgDel"), CheckBox).Checked Then
                    objRow = objGrid2VisaDT.NewRow()
                    ' The acvNo comes back from the label tooltip written by BindGrid2Data, so a
                    ' row keeps its number across postbacks.
                    arrValue = CType(DataGrid2.Items(i).FindControl("LBdgAcvNo"), Label).ToolTip.Split(":")

                    objRow("acmYear") = intCtrlDefYear
                    objRow("acmNo") = intCtrlAcmNo
                    objRow("acvNo") = arrValue(2)

                    objRow("acvNextYearFlag") = IIf(CType(DataGrid2.Items(i).FindControl("CBNextYearFlag"), CheckBox).Checked, "1", "0")

                    ' An empty value, or one equal to the mark year, is stored as DBNull so the
                    ' row follows the mark date. CDbl throws on non-numeric text, so the box must
                    ' hold a number or nothing.
                    If CType(.Items(i).FindControl("TBdgAcvBgtYear"), TextBox).Text = "" OrElse CDbl(CType(.Items(i).FindControl("TBdgAcvBgtYear"), TextBox).Text) = intAcmMarkYear Then
                        objRow("acvBgtYear") = DBNull.Value
                    Else
                        objRow("acvBgtYear") = CType(.Items(i).FindControl("TBdgAcvBgtYear"), TextBox).Text
                    End If

                    If CType(.Items(i).FindControl("TBdgAcvBgtMonth"), TextBox).Text = "" OrElse CDbl(CType(.Items(i).FindControl("TBdgAcvBgtMonth"), TextBox).Text) = intAcmMarkMonth Then
                        objRow("acvBgtMonth") = DBNull.Value
                    Else
                        objRow("acvBgtMonth") = CType(.Items(i).FindControl("TBdgAcvBgtMonth"), TextBox).Text
                    End If


                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgKind"), DropDownList)
                    If Not objDDL Is Nothing Then
                        ' A list with no selection leaves its columns unset; they stay DBNull in
                        ' the new row.
                        If objDDL.SelectedValue <> "" Then
                            objRow("acvAccKind") = objDDL.SelectedValue
                            objRow("accKindName") = objDDL.SelectedItem.Text
                        End If
                        objDDL.Dispose()
                    End If

                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgbgtSource"), DropDownList)
                    If Not objDDL Is Nothing Then
                        If objDDL.SelectedValue <> "" Then
                            objRow("acvBgtSourceCode") = CType(DataGrid2.Items(i).FindControl("DDLdgbgtSource"), DropDownList).SelectedValue
                            objRow("orgName") = CType(DataGrid2.Items(i).FindControl("DDLdgbgtSource"), DropDownList).SelectedItem.Text
                        End If


                        ' The count is kept only for budget source "30", and a blank box saves as
                        ' 0; every other source, and a row without the source list, stores 0.
                        If objRow("acvBgtSourceCode") & "" = "30" Then
                            If MyWebTools.ObjCtrlTool.GetCtrlVal(.Items.Item(i), "TBAcvBgtSourCnt").ToString() = "" Then
                                objRow("acvBgtSourCnt") = 0
                            Else
                                objRow("acvBgtSourCnt") = MyWebTools.ObjCtrlTool.GetCtrlVal(.Items.Item(i), "TBAcvBgtSourCnt").ToString()
                            End If
                        Else
                            objRow("acvBgtSourCnt") = 0
                        End If



                        objDDL.Dispose()
                    Else
                        objRow("acvBgtSourCnt") = 0
                    End If

                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgBgtDepCode"), DropDownList)
                    If Not objDDL Is Nothing Then
                        If objDDL.SelectedValue <> "" Then
                            objRow("acvBgtDepCode") = objDDL.SelectedValue
                            objRow("acvBgtDepName") = objDDL.SelectedItem.Text
                        End If
                        objDDL.Dispose()
                    End If

                    ' Business, plan and outlay values all carry an outlay year before the ":",
                    ' and each assigns acvOutlayYear in that order, so the last non-empty one of
                    ' the three decides the stored year.
                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgBiz"), DropDownList)
                    If Not objDDL Is Nothing Then
                        If objDDL.SelectedValue <> "" Then
                            arrValue = objDDL.SelectedValue.Split(":")
                            objRow("acvOutlayYear") = arrValue(0)
                            objRow("acvBizCode") = arrValue(1)
                            objRow("BizName") = objDDL.SelectedItem.Text
                        End If
                        objDDL.Dispose()
                    End If

                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgPlanCate"), DropDownList)

                    If Not objDDL Is Nothing Then
                        With objDDL
                            If .SelectedValue <> "" Then
                                objRow("acvPlanCateCode") = .SelectedValue
                                objRow("plnCateName") = .SelectedItem.Text
                            Else
                                ' With no server-side selection, the raw posted form value is
                                ' taken, so a value set on the client that matches no list item is
                                ' still saved.
                                objRow("acvPlanCateCode") = Request(.UniqueID) & ""
                            End If
                        End With
                    Else
                        objHTB = CType(DataGrid2.Items(i).FindControl("HTBdgPlanCateCode"), HtmlControls.HtmlInputHidden)
                        If Not objHTB Is Nothing Then
                            With objHTB
                                objRow("acvPlanCateCode") = .Value
                            End With
                        End If

                        objTB = CType(DataGrid2.Items(i).FindControl("TBdgPlanCateName"), TextBox)
                        If Not objTB Is Nothing Then
                            With objTB
                                objRow("plnCateName") = .Text
                            End With
                        End If
                    End If

                    ' Plan values have the form "outlayYear:planCode"; for example "10:P1" gives
                    ' outlay year "10" and plan code "P1".
                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgPlan"), DropDownList)
                    If Not objDDL Is Nothing Then
                        If objDDL.SelectedValue <> "" Then
                            arrValue = objDDL.SelectedValue.Split(":")
                            objRow("acvOutlayYear") = arrValue(0)
                            objRow("acvPlanCode") = arrValue(1)

                            If System.Web.HttpContext.Current.Session("_ShowCodeStyle") Is Nothing Then
                                System.Web.HttpContext.Current.Session("_ShowCodeStyle") = _
                                    System.Configuration.ConfigurationSettings.AppSettings("ShowCodeStyle") & ""
                            End If
                            If System.Web.HttpContext.Current.Session("_ShowCodeStyle") = "1" Then
                                ' With code style "1" and a space inside the value, the value is
                                ' split on spaces: the first part goes to plnAliasNo and the
                                ' second to PlanName.
                                If objDDL.SelectedValue.IndexOf(" ") > 0 Then
                                    Dim ArrPlan() As String = objDDL.SelectedValue.Split(" ")
                                    objRow("PlanName") = ArrPlan(1)

                                    objRow("plnAliasNo") = ArrPlan(0)
                                Else
                                    objRow("PlanName") = objDDL.SelectedItem.Text
                                End If
                            Else
                                objRow("PlanName") = objDDL.SelectedItem.Text
                            End If
                            objDDL.Dispose()
                        Else
                            Dim strVal As String
                            ' A posted value with ":" after its first character is split into year
                            ' and code; otherwise the whole string becomes both plan code and
                            ' name.
                            strVal = Request(objDDL.UniqueID) & ""
                            If Trim(strVal & "").IndexOf(":") > 0 Then
                                arrValue = strVal.Split(":")
                                objRow("acvOutlayYear") = Val(arrValue(0))
                                objRow("acvPlanCode") = arrValue(1)
                                objRow("PlanName") = arrValue(1)
                            Else
                                objRow("acvPlanCode") = strVal
                                objRow("PlanName") = strVal
                            End If
                        End If
                    Else
                        objHTB = CType(DataGrid2.Items(i).FindControl("HTBdgPlanCode"), HtmlControls.HtmlInputHidden)
                        If Not objHTB Is Nothing Then
                            With objHTB
                                arrValue = .Value.Split(":")
                                objRow("acvOutlayYear") = Val(arrValue(0))
                                objRow("acvPlanCode") = arrValue(1)
                            End With
                        End If
                        objTB = CType(DataGrid2.Items(i).FindControl("TBdgPlanName"), TextBox)
                        If Not objTB Is Nothing Then
                            With objTB
                                ' The name box shows "code name", so its second space-separated
                                ' word is kept; "P1 Budget" saves "Budget", and a single word
                                ' saves itself.
                                arrValue = .Text.Split(" ")
                                If UBound(arrValue) > 0 Then
                                    objRow("PlanName") = arrValue(1)
                                Else
                                    objRow("PlanName") = arrValue(0)
                                End If
                            End With
                        End If
                    End If

                    ' The outlay list follows the same rules as the plan list: the selected
                    ' "year:code" value, else the raw posted value, else the hidden field and name
                    ' box.
                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgOul"), DropDownList)

                    If Not objDDL Is Nothing Then
                        If objDDL.SelectedValue <> "" Then
                            arrValue = objDDL.SelectedValue.Split(":")
                            objRow("acvOutlayYear") = Val(arrValue(0))
                            objRow("acvOutlayCode") = arrValue(1)
                            objRow("OulName") = objDDL.SelectedItem.Text
                            objDDL.Dispose()
                        Else
                            Dim strVal As String
                            strVal = Request(objDDL.UniqueID) & ""
                            If Trim(strVal & "").IndexOf(":") > 0 Then
                                arrValue = strVal.Split(":")
                                objRow("acvOutlayYear") = Val(arrValue(0))
                                objRow("acvOutlayCode") = arrValue(1)
                                objRow("OulName") = arrValue(1)
                            Else
                                objRow("acvOutlayCode") = strVal
                                objRow("OulName") = strVal
                            End If
                        End If
                    Else
                        objHTB = CType(DataGrid2.Items(i).FindControl("HTBdgOulCode"), HtmlControls.HtmlInputHidden)
                        If Not objHTB Is Nothing Then
                            With objHTB
                                arrValue = .Value.Split(":")
                                objRow("acvOutlayYear") = Val(arrValue(0))
                                objRow("acvOutlayCode") = arrValue(1)
                            End With
                        End If
                        objTB = CType(DataGrid2.Items(i).FindControl("TBdgOulName"), TextBox)
                        If Not objTB Is Nothing Then
                            With objTB
                                arrValue = .Text.Split(" ")
                                If UBound(arrValue) > 0 Then
                                    objRow("OulName") = arrValue(1)
                                Else
                                    objRow("OulName") = arrValue(0)
                                End If
                            End With
                        End If
                    End If

                    ' Commas are stripped before Val, so "1,234.5" stores 1234.5 and an empty box
                    ' stores 0.
                    objRow("acvMoney") = Val(Replace(CType(.Items(i).FindControl("TBdgAcvMoney"), TextBox).Text, ",", ""))
                    objTB = CType(DataGrid2.Items(i).FindControl("TBdgAcvDateMemo"), TextBox)
                    If Not objTB Is Nothing Then objRow("acvDateMemo") = objTB.Text
                    objTB = CType(DataGrid2.Items(i).FindControl("TBdgAcvMemo"), TextBox)
                    If Not objTB Is Nothing Then objRow("acvMemo") = objTB.Text

                    objCB = CType(DataGrid2.Items(i).FindControl("CBdgPrePay"), CheckBox)
                    If Not objCB Is Nothing Then
                        objRow("acvPrePayFlag") = IIf(objCB.Checked, "1", "0")
                    End If

                    objCB = CType(DataGrid2.Items(i).FindControl("CBdginspect"), CheckBox)
                    If Not objCB Is Nothing Then
                        objRow("inspect") = IIf(objCB.Checked, "1", "0")
                    End If

                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgAcvCostKind"), DropDownList)
                    If Not objDDL Is Nothing Then
                        If objDDL.SelectedValue <> "" Then
                            objRow("acvCostKind") = objDDL.SelectedValue
                            objRow("CostKindName") = objDDL.SelectedItem.Text
                        End If
                        objDDL.Dispose()
                    End If

                    objGrid2VisaDT.Rows.Add(objRow)

                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Adds rows to the table that Page_Load has already refilled from the post; PreRender then
    ''' binds the longer table.
    ''' </summary>
    Protected Sub BtnAddRow_Click(ByVal Sender As Object, ByVal E As EventArgs) Handles BtnAddRow.Click
        ' The quantity is clamped to 1..5 and written back to the box: "9" becomes 5, and "abc"
        ' parses to 0 and becomes 1.
        Dim intQty As Integer = CInt(Val(Me.TBQty.Text))
        If intQty < 1 Then
            intQty = 1
            Me.TBQty.Text = intQty
        ElseIf intQty > 5 Then
            intQty = 5
            Me.TBQty.Text = intQty
        End If

        Call AddRow(intQty, CBCopy.Checked)

    End Sub

    ''' <summary>
    ''' Prepares add mode: resets the quantity, enables the row controls and loads the header
    ''' department list. It then loads the table with the " And 1=2 " condition, which no row meets,
    ''' so only the columns come back, and adds one blank row.
    ''' </summary>
    Public Sub AddData()
        Call TxtClear()
        Call BtnAddStatus()
        Call LoadDDLData()
        objGrid2VisaDT = DB.BaseSql.DAT.BaseAct.GetActVisaDT(intCtrlDefYear, intCtrlAcmNo, 0, 0, , , , , , , 0, , intCtrlAcmWordNum, strCtrlStageFlag, , " And 1=2 ")
        AddRow(1)
        ' Makes the next BindGrid2Data restore stored codes through SetItem.
        bolAddOldFlag = True
    End Sub

    ''' <summary>
    ''' Prepares edit mode with the document's stored rows loaded; the host still sets the status to
    ''' "edit" so that later postbacks keep the grid editable.
    ''' </summary>
    Public Sub EditData()
        Call BtnAddStatus()
        Call LoadDDLData()
        objGrid2VisaDT = DB.BaseSql.DAT.BaseAct.GetActVisaDT(intCtrlDefYear, intCtrlAcmNo, 0, 0, , , , , , , 0, , intCtrlAcmWordNum, strCtrlStageFlag)

        bolAddOldFlag = True
    End Sub

    ''' <summary>
    ''' Removes every stored line of the document through UpdateDeleteData and clears the status, so
    ''' the next PreRender reloads from the database.
    ''' </summary>
    Public Sub DeleteData(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
        Call UpdateDeleteData(parTrans)
        strWorkStatus = ""
    End Sub

    Public Event GetSuppliemtAcmNo(ByRef parSuppliemtAcmNo As Integer)
    Public Event GetTopWordNum(ByRef parTopWordNum As String)
    ''' <summary>
    ''' Saves the grid: the table is rebuilt from the post, every row is validated, and then the
    ''' rows are inserted in add mode or replace the stored lines in edit mode. When validation
    ''' fails, the message text is thrown as an Exception, so callers must catch it to show it.
    ''' </summary>
    Public Sub SaveData(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
        Dim strMsg As String
        Dim strWordNum As String


        ' Validation reads the grid controls, but the rows written are those of the rebuilt table,
        ' so the rebuild must come first.
        Call SaveGrid2Data()
        strMsg = CheckAllInputData(parTrans)

        If strMsg = "OK" Then

            If strWorkStatus = "add" Then
                '建立志，不管是主志或附志，acvNo筆數應不待重
                RaiseEvent GetTopWordNum(strWordNum)

                If strWordNum & "" <> "" Then
                    '處理同一文號下，多筆acvNo問題
                    Dim strSql As String = " Select Max(acvNo) From  actMain M " & vbCrLf & _
                             "       Join actVisa V  On M.acmYear=V.acmYear And M.acmNo=V.acmNo  Where M.acmYear=" & intCtrlDefYear & "  And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum)  ='" & Replace(strWordNum, "'", "''") & "'"

                    ' Without a caller's transaction, GetDbVal reads on a connection of its own.
                    ' Single quotes in strWordNum are doubled so the value stays inside the SQL
                    ' literal.
                    Dim intAcvNoMax As Integer = ToolsFun.MsDbFun.GetDbVal(strSql, , , parTrans)

                    ' In add mode with a top word number, the rows are renumbered after the
                    ' highest acvNo of all documents that share that word number in the year; a
                    ' highest of 4 gives three rows 5, 6 and 7.
                    For i As Integer = 0 To objGrid2VisaDT.Rows.Count - 1
                        objGrid2VisaDT.Rows(i).Item("acvNo") = intAcvNoMax + 1 + i
                    Next
                End If

                ' The status becomes "save" only on success, so a failed insert keeps the grid
                ' editable with the user's input.
                If UpdateAddData(parTrans) = "Y" Then
                    Call BtnSaveStatus()
                    strWorkStatus = "save"

                End If

            ElseIf strWorkStatus = "edit" Then
                If UpdateEditData(parTrans) = "Y" Then
                    Call BtnSaveStatus()
                    strWorkStatus = "save"
                End If
            End If
        Else
            ' The message lists numbered errors separated by line breaks.
            Throw New Exception(strMsg)
        End If
    End Sub

    ''' <summary>
    ''' Leaving add or edit mode makes the next PreRender reload the stored rows and throw away the
    ''' edits.
    ''' </summary>
    Public Sub CancelData()
        Call BtnSaveStatus()
        strWorkStatus = "cancel"
    End Sub

    ''' <summary>
    ''' Enables the row-add controls as a group; BtnSaveStatus disables the same set.
    ''' </summary>
    Public Sub BtnAddStatus()
        Dim objDDL As DropDownList

        objDDL = CType(Me.FindControl(""), DropDownList)
        If Not objDDL Is Nothing Then
            objDDL.Enabled = True
        End If

        BtnAddRow.Enabled = True
        Btn1.Enabled = True
        CBCopy.Enabled = True

        Dim objCB As CheckBox
        objCB = CType(Me.FindControl("CBOtherBgtDep"), CheckBox)

        If Not objCB Is Nothing Then
            objCB.Enabled = True
        End If
        TBQty.Enabled = True
    End Sub

    ''' <summary>
    ''' Disables what BtnAddStatus enables, once a save or a cancel ends editing.
    ''' </summary>
    Public Sub BtnSaveStatus()
        Dim objDDL As DropDownList

        objDDL = CType(Me.FindControl(""), DropDownList)
        If Not objDDL Is Nothing Then
            objDDL.Enabled = False
        End If

        BtnAddRow.Enabled = False
        Btn1.Enabled = False
        CBCopy.Enabled = False

        Dim objCB As CheckBox
        objCB = CType(Me.FindControl("CBOtherBgtDep"), CheckBox)
        If Not objCB Is Nothing Then
            objCB.Enabled = False
        End If

        TBQty.Enabled = False
    End Sub

    Public Sub TxtClear()
        TBQty.Text = "1"
    End Sub

    ''' <summary>
    ''' Keeps the first parCnt outlay cache entries in key order and drops the rest; with 5 entries
    ''' and parCnt 2, the entries at positions 4, 3 and 2 are removed. The default of 0, or a
    ''' negative count, clears them all.
    ''' </summary>
    Public Sub ClearVSOutlayDT(Optional ByVal parCnt As Integer = 0)
        If Me.ViewState("objOulSL") Is Nothing = False Then
            Dim objOulSL As SortedList 'Outlay SortedList
            objOulSL = CType(Me.ViewState("objOulSL"), SortedList)
            If parCnt < 0 Then parCnt = 0
            ' Removes from the end backward so that the positions not yet visited stay valid.
            For k As Integer = objOulSL.Count - 1 To parCnt Step -1
                objOulSL.RemoveAt(k)
            Next
            ' When the cache is empty, its ViewState entry is removed so BindGrid2Data creates a
            ' fresh SortedList.
            If objOulSL.Count = 0 Then
                Me.ViewState.Remove("objOulSL")
                Me.ViewState.Remove("objVSPlanDT")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Raised before validation so the host can update intCtrlAcmWordNum, which the budget check
    ''' uses.
    ''' </summary>
    Public Event GetAcmWordNum()

    ''' <summary>
    ''' The host fills the ByRef argument with the mark date as "year/month", which sets the default
    ''' budget year and month.
    ''' </summary>
    Public Event GetAcmMarkDate(ByRef parAcmMarkDate As String)


    ''' <summary>
    ''' Returns "OK" or numbered error lines. It checks plan and outlay per undeleted row, sums the
    ''' amounts per budget key, and when the CheckOverBudget setting is "1" checks each sum against
    ''' the budget.
    ''' </summary>
    Private Function CheckAllInputData(Optional ByVal parTrans As SqlTransaction = Nothing) As Object
        Dim strResult As String = ""
        Dim strResultByBgt As String = ""
        Dim strResultByBgtAmount As String = ""
        Dim objCheckByBgt As New SortedList
        Dim strCheckByBgtKey As String

        Dim i As Integer
        Dim objDDL As DropDownList
        Dim objHTexBox As HtmlControls.HtmlInputHidden
        Dim objTexBox As TextBox
        Dim strAcmMarkDate As String = ""

        RaiseEvent GetAcmWordNum()
        RaiseEvent GetAcmMarkDate(strAcmMarkDate)

        ' SaveEmptyOulFlag "0" forbids an empty outlay whenever the outlay list offers choices.
        Dim strSaveEmptyOulFlag As String = System.Configuration.ConfigurationManager.AppSettings("SaveEmptyOulFlag")
        Dim bolMyConn As Boolean = False
        Dim objCn As SqlConnection

        ' Without a caller transaction, this method opens and later closes its own connection for
        ' the budget checks; with one, it uses the transaction's connection and leaves it open.
        If parTrans Is Nothing Then
            objCn = ToolsFun.MsDbFun.NewConn
            objCn.Open()
            bolMyConn = True
        Else
            objCn = parTrans.Connection
        End If

        Dim bolDeductLastBgt As Boolean = False
        Dim objCheckByLastMoneyBgt As New SortedList
        Dim strCmd As String

        Dim intErrNo As Integer = 0

        With DataGrid2
            For i = 0 To .Items.Count - 1
                If Not CType(.Items(i).FindControl("CBdgDel"), CheckBox).Checked Then
                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgPlan"), DropDownList)
                    If Not objDDL Is Nothing Then
                        ' A plan list counts as empty only when it has no selection and the posted
                        ' form value is empty too, so a value set on the client passes.
                        If objDDL.SelectedValue = "" AndAlso Request(objDDL.UniqueID) & "" = "" Then
                            If strResult <> "" Then strResult &= vbCrLf
                            intErrNo = intErrNo + 1
                            strResult &= intErrNo & ".計畫不得為空白，請重新選擇計畫。"
                        End If
                    Else
                        ' Templates without a plan list need both the hidden plan code and the
                        ' plan name box to be filled.
                        objHTexBox = CType(DataGrid2.Items(i).FindControl("HTBdgPlanCode"), HtmlControls.HtmlInputHidden)
                        If Not objHTexBox Is Nothing Then
                            If objHTexBox.Value = "" Then
                                If strResult <> "" Then strResult &= vbCrLf
                                intErrNo = intErrNo + 1
                                strResult &= intErrNo & ".計畫代碼不得為空白，請重新選擇計畫。"
                            End If
                        End If
                        objTexBox = CType(DataGrid2.Items(i).FindControl("TBdgPlanName"), TextBox)
                        If Not objTexBox Is Nothing Then
                            If objTexBox.Text = "" Then
                                If strResult <> "" Then strResult &= vbCrLf
                                intErrNo = intErrNo + 1
                                strResult &= intErrNo & ".計畫名稱不得為空白，請重新選擇計畫。"
                            End If
                        End If
                    End If

                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgOul"), DropDownList)

                    If Not objDDL Is Nothing Then
                        ' A list with at most one item and no selection has nothing to choose, so
                        ' it is not treated as an error here.
                        If objDDL.Items.Count <= 1 And objDDL.SelectedValue = "" Then

                        Else
                            If objDDL.SelectedValue = "" Then
                                If strSaveEmptyOulFlag = "0" Then
                                    If strResult <> "" Then strResult &= vbCrLf
                                    strResult &= "用途別不得為空白，請重新選擇用途別。"
                                End If
                            End If
                        End If
                    End If

                    objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgOul"), DropDownList)
                    If Not objDDL Is Nothing Then
                        ' Mode flags "2", "3" and "5" add a numbered outlay error whenever the
                        ' list has choices or a posted value, independent of SaveEmptyOulFlag.
                        If strCtrlModFlag = "2" OrElse strCtrlModFlag = "3" OrElse strCtrlModFlag = "5" Then
                            If objDDL.Items.Count <= 1 And objDDL.SelectedValue = "" AndAlso (Request(objDDL.UniqueID) & "") = "" Then

                            Else
                                If objDDL.SelectedValue = "" Then
                                    If strResult <> "" Then strResult &= vbCrLf
                                    intErrNo = intErrNo + 1
                                    strResult &= intErrNo & ".用途別不得為空白，請重新選擇用途別。"
                                End If
                            End If
                        End If

                    End If

                    If Not CType(DataGrid2.Items(i).FindControl("CBdgDel"), CheckBox).Checked Then

                        Dim strPlanCode As String = ""
                        Dim strOulCode As String = ""
                        Dim strPlanCateCode As String = ""
                        Dim strBgtSourceCode As String = ""
                        Dim strAccKindCode As String = ""
                        Dim strDepCode As String
                        Dim intOutlayYear As Integer = 0

                        Try
                            objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgOul"), DropDownList)
                            If Not objDDL Is Nothing Then
                                strOulCode = objDDL.SelectedValue
                            Else
                                objHTexBox = CType(DataGrid2.Items(i).FindControl("HTBdgOulCode"), HtmlControls.HtmlInputHidden)
                                If Not objHTexBox Is Nothing Then
                                    strOulCode = objHTexBox.Value
                                End If
                            End If
                            ' The outlay year comes from the outlay value first and from the plan
                            ' value only when the outlay value gave none; for "10:0251" the year
                            ' is 10 and the code is "0251".
                            If strOulCode <> "" Then
                                If strOulCode.IndexOf(":") > 0 Then
                                    If intOutlayYear = 0 Then intOutlayYear = CInt(strOulCode.Split(":")(0))
                                    strOulCode = strOulCode.Split(":")(1)
                                End If
                            End If

                            objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgPlan"), DropDownList)
                            If Not objDDL Is Nothing Then
                                strPlanCode = objDDL.SelectedValue
                                If strPlanCode.IndexOf(":") > 0 Then
                                    If intOutlayYear = 0 Then intOutlayYear = CInt(strPlanCode.Split(":")(0))
                                    strPlanCode = strPlanCode.Split(":")(1)
                                End If
                            Else
                                objHTexBox = CType(DataGrid2.Items(i).FindControl("HTBdgPlanCode"), HtmlControls.HtmlInputHidden)
                                If Not objHTexBox Is Nothing Then
                                    strPlanCode = objHTexBox.Value
                                End If
                            End If
                            objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgbgtSource"), DropDownList)
                            If Not objDDL Is Nothing Then strBgtSourceCode = objDDL.SelectedValue

                            objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgKind"), DropDownList)
                            If Not objDDL Is Nothing Then strAccKindCode = objDDL.SelectedValue

                            objDDL = CType(DataGrid2.Items(i).FindControl("DDLdgBgtDepCode"), DropDownList)
                            If Not objDDL Is Nothing Then
                                strDepCode = objDDL.SelectedValue
                            Else
                                objDDL = CType(Me.FindControl("DDLBgtDep"), DropDownList)
                                If Not objDDL Is Nothing Then
                                    strDepCode = objDDL.SelectedValue
                                End If
                            End If

                            ' The outlay code is replaced by what GetLevel1OulCode returns for it,
                            ' with year 0 meaning the default year, so rows that map to the same
                            ' returned code share a budget key.
                            If strOulCode <> "" Then
                                strOulCode = DB.LSBAct.DAT.CheckBudget.GetLevel1OulCode(IIf(intOutlayYear = 0, intCtrlDefYear, intOutlayYear), strOulCode)
                            End If

                            If strBgtSourceCode <> "" Then
                                ' Budget source "30" needs a non-zero count; atoi of a blank or
                                ' non-numeric box gives 0 and adds an error.
                                If strBgtSourceCode = "30" Then
                                    If ToolsFun.StrFun.atoi(MyWebTools.ObjCtrlTool.GetCtrlVal(.Items.Item(i), "TBAcvBgtSourCnt").ToString) = 0 Then
                                        If strResult <> "" Then strResult &= vbCrLf
                                        intErrNo = intErrNo + 1
                                        strResult &= intErrNo & "預算來源為第二預備金，次數必填且不為0。" & vbCrLf
                                    End If

                                End If
                            End If

                            ' The key is plan, outlay, plan category, source, account kind and
                            ' department joined by ";", and it is split back in that order for the
                            ' budget call.
                            strCheckByBgtKey = strPlanCode & ";" & strOulCode & ";" & strPlanCateCode & ";" & strBgtSourceCode & ";" & strAccKindCode & ";" & strDepCode
                            objCheckByBgt.Add(strCheckByBgtKey, Val(Replace(CType(.Items(i).FindControl("TBdgAcvMoney"), TextBox).Text, ",", "")))
                        Catch ex As Exception
                            ' SortedList.Add throws on a duplicate key, and this handler adds the
                            ' amount to the existing entry instead; rows of 100 and 250 with the
                            ' same key are checked once as 350.
                            objCheckByBgt.SetByIndex(objCheckByBgt.IndexOfKey(strCheckByBgtKey), objCheckByBgt.GetByIndex(objCheckByBgt.IndexOfKey(strCheckByBgtKey)) + Val(Replace(CType(.Items(i).FindControl("TBdgAcvMoney"), TextBox).Text, ",", "")))

                        End Try
                    End If
                End If
            Next

            ' Each summed key is checked once. The "OK" result or an empty one passes, and any
            ' other text is collected with the key's 1-based position in sorted key order, not the
            ' grid row number.
            Dim strCheckOverBudget As String = System.Configuration.ConfigurationSettings.AppSettings("CheckOverBudget") & ""
            If strCheckOverBudget & "" = "1" Then
                '檢查是否超過預算
                Dim arrValue() As String
                For i = 0 To objCheckByBgt.Count - 1
                    arrValue = objCheckByBgt.GetKey(i).ToString.Split(";")

                    strResultByBgt = DB.LSBAct.DAT.CheckBudget.FrieActCheckOverVisaBudget(, , , intCtrlDefMonth, intCtrlDefYear, , arrValue(0), 0, arrValue(1), arrValue(2), arrValue(3), arrValue(4), arrValue(5), , CDbl(objCheckByBgt.GetByIndex(i)), , True, objCn, strCmd, intCtrlAcmWordNum, , parTrans)
                    If strResultByBgt & "" <> "" AndAlso strResultByBgt <> "OK" Then
                        If strResultByBgtAmount <> "" Then strResultByBgtAmount &= vbCrLf
                        strResultByBgtAmount &= "第 " & (i + 1) & " 筆" & strResultByBgt

                    End If
                Next

            End If

            ' The connection is closed only when this method opened it; a caller's connection
            ' stays open for its transaction.
            If bolMyConn Then ToolsFun.MsDbFun.CloseConn(objCn)


            Dim strOverBudgetSaveFlag As String = System.Configuration.ConfigurationSettings.AppSettings("OverBudgetSaveFlag") & ""
            ' With OverBudgetSaveFlag "1", over-budget results are only shown to the user and do
            ' not block the save; otherwise they become one numbered error.
            If strOverBudgetSaveFlag = "1" Then
                If strResultByBgtAmount <> "" Then
                    ToolsFun.WebMsgFun.Show(strResultByBgtAmount)
                End If
            Else
                If strResultByBgtAmount <> "" Then
                    intErrNo = intErrNo + 1
                    strResult &= intErrNo & "." & strResultByBgtAmount
                End If
            End If

        End With
        ' An empty result means no error was found, and SaveData compares against "OK".
        If strResult & "" = "" Then
            strResult = "OK"
        End If

        Return strResult

    End Function

    ''' <summary>
    ''' Inserts every table row. It returns "Y" on success. With its own transaction it returns "N"
    ''' after a rollback and a message; with a caller's transaction it rethrows so the caller can
    ''' roll back the whole unit.
    ''' </summary>
    Private Function UpdateAddData(Optional ByVal parTrans As SqlTransaction = Nothing) As String
        Dim dbConn As SqlConnection
        Dim dbTrans As SqlTransaction

        Dim objCmd As SqlCommand
        ' The method owns the connection and transaction only when none is passed, and commits,
        ' rolls back and disposes only in that case.
        If parTrans Is Nothing Then
            dbConn = ToolsFun.MsDbFun.NewConn
            dbConn.Open()
            dbTrans = dbConn.BeginTransaction()
        Else
            dbTrans = parTrans
            dbConn = parTrans.Connection
        End If

        objCmd = dbConn.CreateCommand()
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = dbConn
        objCmd.Transaction = dbTrans
        Try
            Dim bolChkFlag As Boolean = False
            Dim bolNextYearFlag As Boolean = False

            For i As Integer = 0 To objGrid2VisaDT.Rows.Count - 1
                With objGrid2VisaDT
                    ' Rows whose next-year flag parses above 0 are written by ActVisa.InsertData
                    ' with "actVisaMore" as its table argument; all other rows go through
                    ' InsertActVisaData.
                    If Val(.Rows(i).Item("acvNextYearFlag") & "") > 0 Then
                        DB.BaseSql.DAT.ActVisa.InsertData(.Rows(i).Item("acmYear"), .Rows(i).Item("acmNo"), .Rows(i).Item("acvNo"),
                                                          Val(.Rows(i).Item("acvBgtYear") & ""), Val(.Rows(i).Item("acvBgtMonth") & ""),
                                                          .Rows(i).Item("acvPlanCode") & "", Val(.Rows(i).Item("acvOutlayYear") & ""), .Rows(i).Item("acvOutlayCode") & "", .Rows(i).Item("acvBgtSourceCode") & "",
                                                          .Rows(i).Item("acvAccKind") & "", .Rows(i).Item("acvBizCode") & "", .Rows(i).Item("acvPrePayFlag") & "",
                                                          Val(.Rows(i).Item("acvMoney") & ""), .Rows(i).Item("acvMemo") & "", 0,
                                                          .Rows(i).Item("Inspect") & "", 0, .Rows(i).Item("acvNextYearFlag") & "", 0, , ,
                                                          .Rows(i).Item("acvBgtDepCode") & "", .Rows(i).Item("acvPlanCateCode") & "", .Rows(i).Item("acvCostKind") & "", "actVisaMore", objCmd, dbConn, dbTrans, .Rows(i).Item("acvBgtSourCnt").ToString.ToMyInteger)

                    Else
                        DB.BaseSql.DAT.BaseAct.InsertActVisaData(.Rows(i).Item("acmYear"), .Rows(i).Item("acmNo"), .Rows(i).Item("acvNo"),
                                                          Val(.Rows(i).Item("acvBgtYear") & ""), Val(.Rows(i).Item("acvBgtMonth") & ""),
                                                          .Rows(i).Item("acvPlanCode") & "", Val(.Rows(i).Item("acvOutlayYear") & ""), .Rows(i).Item("acvOutlayCode") & "", .Rows(i).Item("acvBgtSourceCode") & "",
                                                          .Rows(i).Item("acvAccKind") & "", .Rows(i).Item("acvBizCode") & "", .Rows(i).Item("acvPrePayFlag") & "",
                                                          Val(.Rows(i).Item("acvMoney") & ""), .Rows(i).Item("acvMemo") & "", 0,
                                                          .Rows(i).Item("Inspect") & "", 0, .Rows(i).Item("acvNextYearFlag") & "", , .Rows(i).Item("acvBgtDepCode") & "", objCmd, dbTrans, dbConn, .Rows(i).Item("acvPlanCateCode") & "", .Rows(i).Item("acvCostKind") & "", .Rows(i).Item("acvBgtSourCnt").ToString.ToMyInteger)

                    End If
                End With
            Next

            ' A caller's transaction is left uncommitted; the caller decides.
            If parTrans Is Nothing Then dbTrans.Commit()
            Return "Y"

        Catch ex As Exception
            ' A failure leaves no partial insert when the method owns the transaction, because
            ' everything rolls back together.
            If parTrans Is Nothing Then
                dbTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
                Return "N"
            Else
                Throw ex
            End If
        Finally
            If parTrans Is Nothing Then
                objCmd.Dispose()
                dbConn.Close()
                dbConn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Deletes all lines of the document, both through DeleteActVisaData and through
    ''' ActVisa.DeleteData with "actVisaMore", so both kinds of lines that UpdateAddData writes are
    ''' removed.
    ''' </summary>
    Private Function UpdateDeleteData(Optional ByVal parTrans As SqlTransaction = Nothing) As String
        Dim dbConn As SqlConnection
        Dim dbTrans As SqlTransaction
        Dim objCmd As SqlCommand

        If parTrans Is Nothing Then
            dbConn = ToolsFun.MsDbFun.NewConn
            dbConn.Open()
            dbTrans = dbConn.BeginTransaction()
        Else
            dbTrans = parTrans
            dbConn = parTrans.Connection
        End If
        objCmd = dbConn.CreateCommand()
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = dbConn
        objCmd.Transaction = dbTrans

        Try
            ' Both deletes are keyed only by default year and document number, so every line of
            ' the document is removed, not just the rows in the grid.
            DB.BaseSql.DAT.BaseAct.DeleteActVisaData(intCtrlDefYear, intCtrlAcmNo, , , dbTrans)

            DB.BaseSql.DAT.ActVisa.DeleteData(intCtrlDefYear, intCtrlAcmNo, , "actVisaMore", , , dbTrans)

            If parTrans Is Nothing Then dbTrans.Commit()

            Return "Y"

        Catch ex As Exception
            If parTrans Is Nothing Then
                dbTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)

                Return "N"
            Else
                Throw ex
            End If
        Finally
            If parTrans Is Nothing Then
                objCmd.Dispose()
                dbConn.Close()
                dbConn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Replaces the stored lines with the current table rows by deleting all of them and inserting
    ''' the table again; a failure rolls back or rethrows like the other writers, so the old lines
    ''' remain.
    ''' </summary>
    Private Function UpdateEditData(Optional ByVal parTrans As SqlTransaction = Nothing) As String
        Dim dbConn As SqlConnection
        Dim dbTrans As SqlTransaction

        If parTrans Is Nothing Then
            dbConn = ToolsFun.MsDbFun.NewConn
            dbConn.Open()
            dbTrans = dbConn.BeginTransaction()
        Else
            dbTrans = parTrans
            dbConn = parTrans.Connection
        End If

        Dim objCmd As SqlCommand

        objCmd = dbConn.CreateCommand()
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = dbConn
        objCmd.Transaction = dbTrans
        Try
            ' Both steps run in this method's transaction, the caller's or its own, and a failure
            ' in either rethrows here.
            Call UpdateDeleteData(dbTrans)
            Call UpdateAddData(dbTrans)

            If parTrans Is Nothing Then dbTrans.Commit()

            Return "Y"

        Catch ex As Exception

            If parTrans Is Nothing Then
                dbTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
                Return "N"
            Else
                Throw ex
            End If
        Finally
            If parTrans Is Nothing Then
                objCmd.Dispose()
                dbConn.Close()
                dbConn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the table from the posted grid starting from an empty, column-only table, because
    ''' the " And 1=2 " condition returns no rows.
    ''' </summary>
    Protected Sub DDLBgtDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        objGrid2VisaDT = DB.BaseSql.DAT.BaseAct.GetActVisaDT(intCtrlDefYear, intCtrlAcmNo, 0, 0, , , , , , , 0, , intCtrlAcmWordNum, strCtrlStageFlag, , " And 1=2 ")
        Call SaveGrid2Data()
    End Sub

    ''' <summary>
    ''' Ticking the box lists every department in the header list; unticking it lets LoadDDLData
    ''' reapply the mode-flag rule, which still widens the list for flags "2" and "3".
    ''' </summary>
    Protected Sub CBOtherBgtDep_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CBOtherBgtDep.CheckedChanged
        Dim strDepStopDate As String = DB.BaseSql.DAT.BaseFun.GetBasicDataStopDate(intCtrlDefYear, intCtrlDefMonth)

        Dim objDDL As DropDownList = CType(Me.FindControl("DDLBgtDep"), DropDownList)

        If CBOtherBgtDep.Checked Then
            If objDDL IsNot Nothing Then
                Dim objDT As DataTable = DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , strDepStopDate)
                ToolsFun.WebDDListFun.SetItems(objDDL, objDT, , , True)
            End If
        Else
            LoadDDLData()
        End If

    End Sub

End Class
