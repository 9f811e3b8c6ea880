Namespace Global.ToolsFun

    ''' <summary>
    ''' Connections to the database named by the connection string "ActDb" in Web.config.
    ''' </summary>
    Public Class MsDbFun

        ''' <summary>
        ''' A new, closed connection.
        ''' </summary>
        Public Shared Function NewConn() As SqlConnection
            Return New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ActDb").ConnectionString)
        End Function

        Public Shared Sub CloseConn(ByVal parConn As SqlConnection)
            parConn.Close()
            parConn.Dispose()
        End Sub

        ''' <summary>
        ''' The first column of the first row of parSql, run on parConn in parTrans, else on a
        ''' connection of its own; parDefault when there is no row or the value is NULL.
        ''' </summary>
        Public Shared Function GetDbVal(ByVal parSql As String, Optional ByVal parDefault As Object = Nothing, Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As Object
            Dim objVal As Object = DB.DbRun.GetVal(parSql, Nothing, parConn, parTrans)
            If objVal Is Nothing OrElse IsDBNull(objVal) Then Return parDefault
            Return objVal
        End Function

    End Class

End Namespace
