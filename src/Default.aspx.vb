''' <summary>
''' The page that hosts UCActVisa for the voucher in the query string (year, month, no, dep, mod,
''' kid, stage, word, top, mark) and keeps its work status in ViewState.
''' </summary>
Public Class _Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive UCVisa's events.
    ''' </summary>
    Protected WithEvents UCVisa As UCActVisa
    Protected WithEvents BtnAdd As Button
    Protected WithEvents BtnEdit As Button
    Protected WithEvents BtnSave As Button
    Protected WithEvents BtnCancel As Button
    Protected WithEvents BtnDelete As Button
    Protected WithEvents BtnSetMoney As Button
    Protected WithEvents BtnSetDep As Button
    Protected WithEvents BtnClearOul As Button
    Protected LblTotal As Label
    Protected LblCnt As Label
    Protected LblDep As Label
    Protected TBMoney As TextBox
    Protected TBDep As TextBox

    ' The parent's calls pressed on this post, made once the control has bound its lines.
    Private bolSetMoney As Boolean = False
    ''' <summary>
    ''' The page object is new for each request, so these flags start False on every post.
    ''' </summary>
    Private bolSetDep As Boolean = False
    Private bolClearOul As Boolean = False

    ''' <summary>
    ''' Load runs before the postback click handlers, so the control has its settings before Add,
    ''' Edit, Save or Delete act. Val gives 0 for a missing or non-numeric value, and &amp; "" turns
    ''' a missing query value into "". The work status comes back from ViewState, so add or edit
    ''' mode survives between posts.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        With UCVisa
            .SetDefYear = Val(Request("year"))
            .SetDefMonth = Val(Request("month"))
            .SetDefAcmNo = Val(Request("no"))
            .strCtrlBgtDepNo = Request("dep") & ""
            .strCtrlModFlag = Request("mod") & ""
            .strCtrlAcmKidNum = Request("kid") & ""
            .strCtrlStageFlag = Request("stage") & ""
            .intCtrlAcmWordNum = Request("word") & ""
            .bolCtrlShowNextYearFlag = True
            .SetWorkStatus = ViewState("WorkStatus") & ""
        End With
    End Sub

    ''' <summary>
    ''' The control asks for values through ByRef event arguments, and this page answers from the
    ''' query string.
    ''' </summary>
    Private Sub UCVisa_GetAcmMarkDate(ByRef parAcmMarkDate As String) Handles UCVisa.GetAcmMarkDate
        parAcmMarkDate = Request("mark") & ""
    End Sub

    Private Sub UCVisa_GetTopWordNum(ByRef parTopWordNum As String) Handles UCVisa.GetTopWordNum
        parTopWordNum = Request("top") & ""
    End Sub

    ''' <summary>
    ''' Resets the word number from the query string whenever the control raises this event.
    ''' </summary>
    Private Sub UCVisa_GetAcmWordNum() Handles UCVisa.GetAcmWordNum
        UCVisa.intCtrlAcmWordNum = Request("word") & ""
    End Sub

    ''' <summary>
    ''' The status is set first, so AddData runs in add mode.
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnAdd.Click
        UCVisa.SetWorkStatus = "add"
        UCVisa.AddData()
    End Sub

    Private Sub BtnEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnEdit.Click
        UCVisa.SetWorkStatus = "edit"
        UCVisa.EditData()
    End Sub

    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSave.Click
        RunInTrans(AddressOf UCVisa.SaveData)
    End Sub

    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnCancel.Click
        UCVisa.CancelData()
    End Sub

    Private Sub BtnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnDelete.Click
        RunInTrans(AddressOf UCVisa.DeleteData)
    End Sub

    ''' <summary>
    ''' Runs parWork in a transaction of its own: committed, or rolled back with its message shown.
    ''' </summary>
    Private Sub RunInTrans(ByVal parWork As Action(Of SqlCommand, SqlTransaction))
        ' Each save or delete gets a fresh connection. parWork receives no command, so DbRun
        ' builds commands on this transaction's connection.
        Dim objCn As SqlConnection = ToolsFun.MsDbFun.NewConn()
        objCn.Open()
        Dim objTrans As SqlTransaction = objCn.BeginTransaction()
        Try
            parWork(Nothing, objTrans)
            objTrans.Commit()
        Catch ex As Exception
            ' The exception is not rethrown, so the page keeps rendering with the message shown.
            objTrans.Rollback()
            ToolsFun.WebMsgFun.Show(ex.Message)
        Finally
            ' Runs after both commit and rollback.
            ToolsFun.MsDbFun.CloseConn(objCn)
        End Try
    End Sub

    ''' <summary>
    ''' The button only sets a flag; the change is applied in PreRenderComplete.
    ''' </summary>
    Private Sub BtnSetMoney_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSetMoney.Click
        bolSetMoney = True
    End Sub

    Private Sub BtnSetDep_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSetDep.Click
        bolSetDep = True
    End Sub

    Private Sub BtnClearOul_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnClearOul.Click
        bolClearOul = True
    End Sub

    ''' <summary>
    ''' This runs after every event handler, so the status kept is the one left by Save, Cancel or
    ''' the others. ViewState is still saved after this point.
    ''' </summary>
    Private Sub Page_PreRenderComplete(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRenderComplete
        ViewState("WorkStatus") = UCVisa.SetWorkStatus
        ' Commas are removed before Val, so "1,234.5" gives 1234.5 and text that is not a number
        ' gives 0.
        If bolSetMoney Then UCVisa.SetGrid2Money(0, Val(Replace(TBMoney.Text, ",", "")))
        If bolSetDep Then UCVisa.SetBgtDep(TBDep.Text) = TBDep.Text
        If bolClearOul Then UCVisa.ClearVSOutlayDT()

        ' The labels are read after the pending calls, so they show the totals that include those
        ' changes.
        LblTotal.Text = Format(UCVisa.GetVisaTotalMoney, "#,0.##")
        LblCnt.Text = UCVisa.GetGrid2Cnt
        LblDep.Text = UCVisa.GetBgtDep
    End Sub

End Class
