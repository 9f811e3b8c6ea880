Namespace Global.DB.BaseSql.DAT

    ''' <summary>
    ''' Shared date helper with no state of its own; the string it returns is what the stop-date
    ''' filters in the code-list queries compare against.
    ''' </summary>
    Public Class BaseFun

        ''' <summary>
        ''' The date at which code lists are taken: the last day of the month, as "yyyy/MM/dd".
        ''' </summary>
        Public Shared Function GetBasicDataStopDate(ByVal parYear As Integer, ByVal parMonth As Integer) As String
            ' Day 0 of the following month makes DateSerial step back to the last day of parMonth.
            ' For parMonth 12, month 13 carries into January of the next year, and day 0 then
            ' gives the 31st of December. InvariantCulture keeps "/" as the separator in every
            ' culture. The zero-padded year, month and day order means the text sorts in date
            ' order.
            Return DateSerial(parYear, parMonth + 1, 0).ToString("yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

    ''' <summary>
    ''' Shared wrappers around the voucher-line tables. The insert and delete here always target
    ''' actVisa, but the read also returns the actVisaMore lines.
    ''' </summary>
    Public Class BaseAct

        ''' <summary>
        ''' The voucher's lines from actVisa and actVisaMore by acvNo, with the names the grid shows
        ''' and the voucher's units. parWhere is appended to the WHERE clause as it is. The other
        ''' parameters select nothing more.
        ''' </summary>
        Public Shared Function GetActVisaDT(ByVal parYear As Integer, ByVal parAcmNo As Integer, Optional ByVal par3 As Object = Nothing, Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing, Optional ByVal par7 As Object = Nothing, Optional ByVal par8 As Object = Nothing, Optional ByVal par9 As Object = Nothing, Optional ByVal par10 As Object = Nothing, Optional ByVal par11 As Object = Nothing, Optional ByVal par12 As Object = Nothing, Optional ByVal parWordNum As Object = Nothing, Optional ByVal parStageFlag As String = "", Optional ByVal par15 As Object = Nothing, Optional ByVal parWhere As String = "") As DataTable
            ' UNION ALL with SELECT * needs actVisa and actVisaMore to have the same columns in
            ' the same order. Every join is a LEFT JOIN, so a line whose code has no match still
            ' appears, with its name columns NULL; only the plan category name is turned into ''.
            ' NULLIF turns an empty acmBgtUnitNo into NULL, so the MD join falls back to
            ' acmWorkUnitNo. parWhere is pasted right after the acmNo test, so it must start with
            ' its own connector such as " AND ...". CostKindName is always ''.
            Dim strSql As String = "SELECT V.acmYear, V.acmNo, V.acvNo, V.acvBgtYear, V.acvBgtMonth, V.acvPlanCode, V.acvOutlayYear, V.acvOutlayCode, " &
                "V.acvBgtSourceCode, V.acvAccKind, V.acvBizCode, V.acvPrePayFlag, V.acvMoney, V.acvMemo, V.inspect, V.acvNextYearFlag, " &
                "V.acvBgtDepCode, IsNull(V.acvPlanCateCode, '') AS acvPlanCateCode, V.acvCostKind, V.acvBgtSourCnt, " &
                "K.akdName AS AccKindName, S.orgName, D.depName AS acvBgtDepName, B.bizName AS BizName, IsNull(C.plnCateName, '') AS plnCateName, " &
                "P.plnPlanName AS PlanName, P.plnAliasNo, O.oulOutlayName AS OulName, '' AS CostKindName, " &
                "M.acmBgtUnitNo, M.acmWorkUnitNo, MD.depName AS BgtDepName " &
                "FROM (SELECT * FROM actVisa UNION ALL SELECT * FROM actVisaMore) V " &
                "LEFT JOIN actMain M ON M.acmYear = V.acmYear AND M.acmNo = V.acmNo " &
                "LEFT JOIN codAccKind K ON K.akdCode = V.acvAccKind " &
                "LEFT JOIN codBgtSource S ON S.orgCode = V.acvBgtSourceCode " &
                "LEFT JOIN codDep D ON D.depCode = V.acvBgtDepCode " &
                "LEFT JOIN codBiz B ON B.bizYear = V.acvOutlayYear AND B.bizCode = V.acvBizCode " &
                "LEFT JOIN codPlanCategory C ON C.plnCateCode = V.acvPlanCateCode " &
                "LEFT JOIN codPlan P ON P.plnYear = V.acvOutlayYear AND P.plnPlanCode = V.acvPlanCode " &
                "LEFT JOIN codOutlay O ON O.codCodeVer = V.acvOutlayYear AND O.oulOutlayCode = V.acvOutlayCode " &
                "LEFT JOIN codDep MD ON MD.depCode = IsNull(NULLIF(M.acmBgtUnitNo, ''), M.acmWorkUnitNo) " &
                "WHERE V.acmYear = @p0 AND V.acmNo = @p1 " & parWhere & " ORDER BY V.acvNo"
            ' Only @p0 and @p1 are bound. No command, connection or transaction is passed, so
            ' DbRun reads on a connection of its own and does not see rows written but not yet
            ' committed in a caller's transaction.
            Return DbRun.GetDT(strSql, Nothing, Nothing, Nothing, parYear, parAcmNo)
        End Function

        ''' <summary>
        ''' Inserts one line into actVisa on the caller's command. Positions 15, 17 and 19 store
        ''' nothing more.
        ''' </summary>
        Public Shared Function InsertActVisaData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer, ByVal parBgtYear As Integer, ByVal parBgtMonth As Integer,
                                                 ByVal parPlanCode As String, ByVal parOutlayYear As Integer, ByVal parOutlayCode As String, ByVal parBgtSourceCode As String,
                                                 ByVal parAccKind As String, ByVal parBizCode As String, ByVal parPrePayFlag As String,
                                                 ByVal parMoney As Double, ByVal parMemo As String, ByVal par15 As Object,
                                                 ByVal parInspect As String, ByVal par17 As Object, ByVal parNextYearFlag As String, Optional ByVal par19 As Object = Nothing, Optional ByVal parBgtDepCode As String = "",
                                                 Optional ByVal parCmd As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parConn As SqlConnection = Nothing,
                                                 Optional ByVal parPlanCateCode As String = "", Optional ByVal parCostKind As String = "", Optional ByVal parBgtSourCnt As Integer = 0) As Integer
            ' The two empty positions are InsertData's par20 and par21, and the table is fixed to
            ' actVisa. InsertData takes command, connection, transaction in that order, which
            ' differs from this method's own parameter order; the arguments are placed to match
            ' the callee. The result is the row count from ExecuteNonQuery, 1 for a successful
            ' insert.
            Return ActVisa.InsertData(parAcmYear, parAcmNo, parAcvNo, parBgtYear, parBgtMonth, parPlanCode, parOutlayYear, parOutlayCode, parBgtSourceCode,
                                      parAccKind, parBizCode, parPrePayFlag, parMoney, parMemo, par15, parInspect, par17, parNextYearFlag, par19, , ,
                                      parBgtDepCode, parPlanCateCode, parCostKind, "actVisa", parCmd, parConn, parTrans, parBgtSourCnt)
        End Function

        ''' <summary>
        ''' Deletes the voucher's lines from actVisa.
        ''' </summary>
        Public Shared Function DeleteActVisaData(ByVal parYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parCmd As SqlCommand = Nothing, Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As Integer
            ' The empty position is par3. Only actVisa rows are removed, so the voucher's
            ' actVisaMore lines remain.
            Return ActVisa.DeleteData(parYear, parAcmNo, , "actVisa", parCmd, parConn, parTrans)
        End Function

    End Class

    ''' <summary>
    ''' Insert and delete against a table whose name the caller passes in, so the same code serves
    ''' actVisa and actVisaMore.
    ''' </summary>
    Public Class ActVisa

        ''' <summary>
        ''' Inserts one line into parTable (actVisa, or actVisaMore for next-year lines). A budget
        ''' year or month of 0 is stored as NULL. Positions 15, 17, 19, 20 and 21 store nothing more.
        ''' </summary>
        Public Shared Function InsertData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer, ByVal parBgtYear As Integer, ByVal parBgtMonth As Integer,
                                          ByVal parPlanCode As String, ByVal parOutlayYear As Integer, ByVal parOutlayCode As String, ByVal parBgtSourceCode As String,
                                          ByVal parAccKind As String, ByVal parBizCode As String, ByVal parPrePayFlag As String,
                                          ByVal parMoney As Double, ByVal parMemo As String, ByVal par15 As Object,
                                          ByVal parInspect As String, ByVal par17 As Object, ByVal parNextYearFlag As String, Optional ByVal par19 As Object = Nothing, Optional ByVal par20 As Object = Nothing, Optional ByVal par21 As Object = Nothing,
                                          Optional ByVal parBgtDepCode As String = "", Optional ByVal parPlanCateCode As String = "", Optional ByVal parCostKind As String = "", Optional ByVal parTable As String = "actVisa",
                                          Optional ByVal parCmd As SqlCommand = Nothing, Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parBgtSourCnt As Integer = 0) As Integer
            ' The 20 columns pair by position with @p0 to @p19. DbRun names the parameters by
            ' argument index, so the value order in the call below must follow this column list
            ' exactly.
            Dim strSql As String = "INSERT INTO " & parTable & " (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode, acvOutlayYear, acvOutlayCode, " &
                "acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvMoney, acvMemo, inspect, acvNextYearFlag, acvBgtDepCode, acvPlanCateCode, acvCostKind, acvBgtSourCnt) " &
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18, @p19)"
            ' A budget year or month of 0 becomes DBNull; for example, month 3 is stored as 3 and
            ' month 0 as NULL. par15, par17 and par19 are never passed, so their values are
            ' dropped. Any Nothing string, such as parMemo, reaches the table as NULL through
            ' DbRun.
            Return DbRun.Exec(strSql, parCmd, parConn, parTrans, parAcmYear, parAcmNo, parAcvNo, IIf(parBgtYear = 0, DBNull.Value, parBgtYear), IIf(parBgtMonth = 0, DBNull.Value, parBgtMonth), parPlanCode, parOutlayYear, parOutlayCode,
                              parBgtSourceCode, parAccKind, parBizCode, parPrePayFlag, parMoney, parMemo, parInspect, parNextYearFlag, parBgtDepCode, parPlanCateCode, parCostKind, parBgtSourCnt)
        End Function

        ''' <summary>
        ''' Deletes the voucher's lines from parTable. par3 selects nothing more.
        ''' </summary>
        Public Shared Function DeleteData(ByVal parYear As Integer, ByVal parAcmNo As Integer, Optional ByVal par3 As Object = Nothing, Optional ByVal parTable As String = "actVisa", Optional ByVal parCmd As SqlCommand = Nothing, Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As Integer
            ' Removes every line of the voucher in parTable and returns how many were deleted,
            ' which is 0 when there were none.
            Return DbRun.Exec("DELETE FROM " & parTable & " WHERE acmYear = @p0 AND acmNo = @p1", parCmd, parConn, parTrans, parYear, parAcmNo)
        End Function

    End Class

    ''' <summary>
    ''' Lookup list for plan categories.
    ''' </summary>
    Public Class codPlanCategory

        ''' <summary>
        ''' The plan categories. The five filters select nothing more.
        ''' </summary>
        Public Shared Function GetSelectData(Optional ByVal par1 As Object = Nothing, Optional ByVal par2 As Object = Nothing, Optional ByVal par3 As Object = Nothing, Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal parCmd As SqlCommand = Nothing, Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            ' The Code and Name aliases are the column names WebDDListFun.SetItems reads. The
            ' caller's command, connection and transaction pass straight through to DbRun.
            Return DbRun.GetDT("SELECT plnCateCode AS Code, plnCateName AS Name FROM codPlanCategory ORDER BY plnCateCode", parCmd, parConn, parTrans)
        End Function

    End Class

End Namespace
