Namespace Global.DB.LSBAct.DAT

    Public Class BaseCodeDT

        ''' <summary>
        ''' The department's plans of parYear active at parStopDate, and parWhere (terms on the plan
        ''' table A). Code is the year, parSep and the plan code; Name is the code and the name. The
        ''' other parameters select nothing more.
        ''' </summary>
        Public Shared Function GetDepPlanDT(Optional ByVal par1 As Object = Nothing, Optional ByVal parYear As Integer = 0, Optional ByVal parDep As String = "", Optional ByVal par4 As Object = Nothing, Optional ByVal parStopDate As String = "", Optional ByVal par6 As Object = Nothing, Optional ByVal parSep As String = ":",
                                            Optional ByVal par8 As Object = Nothing, Optional ByVal par9 As Object = Nothing, Optional ByVal parWhere As String = "", Optional ByVal par11 As Object = Nothing, Optional ByVal par12 As Object = Nothing, Optional ByVal par13 As Object = Nothing) As DataTable
            Dim strSql As String = "SELECT CAST(A.plnYear AS varchar(4)) + @p3 + A.plnPlanCode AS Code, A.plnPlanCode + ' ' + A.plnPlanName AS Name FROM codPlan A " &
                "WHERE A.plnYear = @p0 AND A.plnDepCode = @p1 AND (IsNull(A.plnStopDate, '') = '' OR A.plnStopDate > @p2)"
            If parWhere <> "" Then strSql &= " AND " & parWhere
            Return DbRun.GetDT(strSql & " ORDER BY A.plnPlanCode", Nothing, Nothing, Nothing, parYear, parDep, parStopDate, parSep)
        End Function

        ''' <summary>
        ''' The department's business items of parYear active at parStopDate; Code is the year, ":"
        ''' and the code. par1 and par3 select nothing more.
        ''' </summary>
        Public Shared Function GetDepBizDT(Optional ByVal par1 As Object = Nothing, Optional ByVal parYear As Integer = 0, Optional ByVal par3 As Object = Nothing, Optional ByVal parDep As String = "", Optional ByVal parStopDate As String = "") As DataTable
            Return DbRun.GetDT("SELECT CAST(bizYear AS varchar(4)) + ':' + bizCode AS Code, bizName AS Name FROM codBiz " &
                "WHERE bizYear = @p0 AND bizDepCode = @p1 AND (IsNull(bizStopDate, '') = '' OR bizStopDate > @p2) ORDER BY bizCode",
                Nothing, Nothing, Nothing, parYear, parDep, parStopDate)
        End Function

        ''' <summary>
        ''' "SELECT " and parSelect from the outlay table A: the outlays active at parStopDate that the
        ''' department's plan has budget under in parPlanYear, then parTerms, ordered by Code. The
        ''' other parameters select nothing more.
        ''' </summary>
        Public Shared Function GetDepPlanOutlayDT(ByVal parSelect As String, ByVal parPlanYear As Integer, ByVal parDep As String, ByVal parPlan As String, Optional ByVal par5 As Object = Nothing, Optional ByVal parStopDate As String = "",
                                                  Optional ByVal par7 As Object = Nothing, Optional ByVal parSep As String = ":", Optional ByVal par9 As Object = Nothing, Optional ByVal par10 As Object = Nothing, Optional ByVal parTerms As String = "") As DataTable
            Dim strSql As String = "SELECT " & parSelect & " FROM codOutlay A WHERE A.codCodeVer = @p0 AND (IsNull(A.oulStopDate, '') = '' OR A.oulStopDate > @p3) " &
                "AND EXISTS (SELECT 1 FROM actBudget B WHERE B.bgtYear = @p0 AND B.bgtDepCode = @p1 AND B.bgtPlanCode = @p2 AND A.oulOutlayCode LIKE B.bgtOutlayCode + '%')" &
                parTerms & " ORDER BY Code"
            Return DbRun.GetDT(strSql, Nothing, Nothing, Nothing, parPlanYear, parDep, parPlan, parStopDate)
        End Function

    End Class

    Public Class CheckBudget

        ''' <summary>
        ''' The level-1 outlay that parOutlayCode falls under in parYear's outlay codes.
        ''' </summary>
        Public Shared Function GetLevel1OulCode(ByVal parYear As Integer, ByVal parOutlayCode As String) As String
            Return DbRun.GetVal("SELECT oulOutlayCode FROM codOutlay WHERE codCodeVer = @p0 AND oulLevel = 1 AND @p1 LIKE oulOutlayCode + '%'",
                                Nothing, Nothing, Nothing, parYear, parOutlayCode) & ""
        End Function

        ''' <summary>
        ''' "OK" when parAmount fits in what is left of the budget of that year, department, plan,
        ''' level-1 outlay, source and account kind (and plan category when given); else a message with
        ''' the budget, the amount already used and parAmount. Used are the actVisa lines saved under
        ''' other word numbers than parWordNum. The other parameters select nothing more.
        ''' </summary>
        Public Shared Function FrieActCheckOverVisaBudget(Optional ByVal par1 As Object = Nothing, Optional ByVal par2 As Object = Nothing, Optional ByVal par3 As Object = Nothing, Optional ByVal parMonth As Integer = 0, Optional ByVal parYear As Integer = 0, Optional ByVal par6 As Object = Nothing,
                                                          Optional ByVal parPlan As String = "", Optional ByVal par8 As Object = Nothing, Optional ByVal parOutlay As String = "", Optional ByVal parPlanCate As String = "", Optional ByVal parSource As String = "",
                                                          Optional ByVal parAccKind As String = "", Optional ByVal parDep As String = "", Optional ByVal par14 As Object = Nothing, Optional ByVal parAmount As Double = 0, Optional ByVal par16 As Object = Nothing, Optional ByVal par17 As Object = Nothing,
                                                          Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parCmdText As String = "", Optional ByVal parWordNum As String = "", Optional ByVal par21 As Object = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As String
            Dim strBgtCate As String = ""
            Dim strUsedCate As String = ""
            If parPlanCate <> "" Then
                strBgtCate = " AND EXISTS (SELECT 1 FROM codPlan P WHERE P.plnYear = B.bgtYear AND P.plnPlanCode = B.bgtPlanCode AND P.plnCategory = @p6)"
                strUsedCate = " AND V.acvPlanCateCode = @p6"
            End If

            Dim dblBudget As Double = CDbl(DbRun.GetVal("SELECT IsNull(SUM(B.bgtMoney), 0) FROM actBudget B WHERE B.bgtYear = @p0 AND B.bgtDepCode = @p1 " &
                "AND B.bgtPlanCode = @p2 AND B.bgtOutlayCode = @p3 AND B.bgtSourceCode = @p4 AND B.bgtAccKind = @p5" & strBgtCate,
                Nothing, parConn, parTrans, parYear, parDep, parPlan, parOutlay, parSource, parAccKind, parPlanCate))
            Dim dblUsed As Double = CDbl(DbRun.GetVal("SELECT IsNull(SUM(V.acvMoney), 0) FROM actVisa V JOIN actMain M ON M.acmYear = V.acmYear AND M.acmNo = V.acmNo " &
                "WHERE V.acmYear = @p0 AND V.acvBgtDepCode = @p1 AND V.acvPlanCode = @p2 AND V.acvOutlayCode LIKE @p3 + '%' AND V.acvBgtSourceCode = @p4 " &
                "AND V.acvAccKind = @p5 AND IsNull(M.acmWordNum, '') <> @p7" & strUsedCate,
                Nothing, parConn, parTrans, parYear, parDep, parPlan, parOutlay, parSource, parAccKind, parPlanCate, parWordNum))

            If parAmount <= dblBudget - dblUsed Then Return "OK"
            Return "超出預算：預算數 " & Format(dblBudget, "#,0.##") & "，已使用 " & Format(dblUsed, "#,0.##") & "，本次 " & Format(parAmount, "#,0.##") & "。"
        End Function

    End Class

End Namespace
