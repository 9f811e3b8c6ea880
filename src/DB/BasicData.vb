Namespace Global.DB.BasicData.DAT

    ''' <summary>
    ''' Code lists as Code and Name. A code is listed when it has no stop date or a later one than
    ''' parStopDate ("yyyy/MM/dd").
    ''' </summary>
    Public Class BasicDataDT

        ''' <summary>
        ''' The departments active at parStopDate; only parDepNo when it is given. par1 and par3
        ''' select nothing more.
        ''' </summary>
        Public Shared Function GetDepDT(Optional ByVal par1 As Object = Nothing, Optional ByVal parDepNo As String = "", Optional ByVal par3 As Object = Nothing, Optional ByVal parStopDate As String = "") As DataTable
            Dim strSql As String = "SELECT depCode AS Code, depName AS Name FROM codDep WHERE (IsNull(depStopDate, '') = '' OR depStopDate > @p0)"
            If parDepNo <> "" Then strSql &= " AND depCode = @p1"
            Return DbRun.GetDT(strSql & " ORDER BY depCode", Nothing, Nothing, Nothing, parStopDate, parDepNo)
        End Function

        Public Shared Function GetAccKindDT() As DataTable
            Return DbRun.GetDT("SELECT akdCode AS Code, akdName AS Name FROM codAccKind ORDER BY akdCode", Nothing, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' The budget sources. The parameters select nothing more.
        ''' </summary>
        Public Shared Function GetBgtSourceDT(Optional ByVal par1 As Object = Nothing, Optional ByVal par2 As Object = Nothing, Optional ByVal par3 As Object = Nothing, Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing) As DataTable
            Return DbRun.GetDT("SELECT orgCode AS Code, orgName AS Name FROM codBgtSource ORDER BY orgCode", Nothing, Nothing, Nothing)
        End Function

    End Class

End Namespace
