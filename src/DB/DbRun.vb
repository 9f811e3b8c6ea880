Namespace Global.DB

    ''' <summary>
    ''' Runs the data layer's SQL with its values as parameters @p0, @p1, … on the caller's command,
    ''' else on the caller's connection and transaction, else on a connection of its own that is
    ''' closed before it returns.
    ''' </summary>
    Friend Module DbRun

        ''' <summary>
        ''' Fill loads the rows into a new table. A query with no rows still returns the table with
        ''' its columns.
        ''' </summary>
        Public Function GetDT(ByVal parSql As String, ByVal parCmd As SqlCommand, ByVal parConn As SqlConnection, ByVal parTrans As SqlTransaction, ByVal ParamArray parValues() As Object) As DataTable
            Dim objDT As New DataTable
            Run(parSql, parCmd, parConn, parTrans, parValues, Function(objCmd) New SqlDataAdapter(objCmd).Fill(objDT))
            Return objDT
        End Function

        ''' <summary>
        ''' ExecuteScalar gives the first column of the first row. It returns Nothing when there is
        ''' no row and DBNull when the value is NULL.
        ''' </summary>
        Public Function GetVal(ByVal parSql As String, ByVal parCmd As SqlCommand, ByVal parConn As SqlConnection, ByVal parTrans As SqlTransaction, ByVal ParamArray parValues() As Object) As Object
            Return Run(parSql, parCmd, parConn, parTrans, parValues, Function(objCmd) objCmd.ExecuteScalar())
        End Function

        ''' <summary>
        ''' Returns the affected-row count reported by ExecuteNonQuery.
        ''' </summary>
        Public Function Exec(ByVal parSql As String, ByVal parCmd As SqlCommand, ByVal parConn As SqlConnection, ByVal parTrans As SqlTransaction, ByVal ParamArray parValues() As Object) As Integer
            Return Run(parSql, parCmd, parConn, parTrans, parValues, Function(objCmd) objCmd.ExecuteNonQuery())
        End Function

        ''' <summary>
        ''' The three public helpers differ only in parWork. The choice of connection, the parameter
        ''' binding and the cleanup all happen here.
        ''' </summary>
        Private Function Run(ByVal parSql As String, ByVal parCmd As SqlCommand, ByVal parConn As SqlConnection, ByVal parTrans As SqlTransaction, ByVal parValues() As Object, ByVal parWork As Func(Of SqlCommand, Object)) As Object
            Dim objOwnConn As SqlConnection = Nothing
            Dim objCmd As SqlCommand = parCmd

            ' A caller's command keeps its own connection and transaction; parConn and parTrans
            ' are then not used.
            If objCmd Is Nothing Then
                ' A transaction's connection replaces parConn, so the command always runs on the
                ' connection that owns the transaction.
                If parTrans IsNot Nothing Then parConn = parTrans.Connection
                If parConn Is Nothing Then
                    ' A connection of its own is opened only when no command, transaction or
                    ' connection was given.
                    objOwnConn = ToolsFun.MsDbFun.NewConn()
                    objOwnConn.Open()
                    parConn = objOwnConn
                End If
                objCmd = New SqlCommand("", parConn, parTrans)
            End If

            ' A reused command has its text replaced and earlier parameters cleared, so nothing
            ' from a previous call carries over.
            objCmd.CommandText = parSql
            objCmd.Parameters.Clear()
            ' Value k becomes parameter @pk. Extra values that the SQL never names are still
            ' added, which lets callers pass a fixed list whether or not an optional term uses it.
            For k As Integer = 0 To parValues.Length - 1
                ' Nothing is turned into DBNull.Value, because a parameter whose value is Nothing
                ' is treated as not supplied when the command runs.
                objCmd.Parameters.AddWithValue("@p" & k, IIf(parValues(k) Is Nothing, DBNull.Value, parValues(k)))
            Next

            Try
                Return parWork(objCmd)
            Finally
                ' The connection opened here is closed even when parWork throws; a caller's
                ' connection is left open.
                If objOwnConn IsNot Nothing Then ToolsFun.MsDbFun.CloseConn(objOwnConn)
            End Try
        End Function

    End Module

End Namespace
