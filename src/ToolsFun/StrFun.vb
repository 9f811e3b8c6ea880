Namespace Global.ToolsFun

    Public Class StrFun

        ''' <summary>
        ''' The integer at the start of parStr (blanks, a sign, digits), else 0.
        ''' </summary>
        Public Shared Function atoi(ByVal parStr As String) As Integer
            Dim objMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(parStr & "", "^\s*[+-]?\d+")
            If Not objMatch.Success Then Return 0
            Return Integer.Parse(objMatch.Value.Trim())
        End Function

    End Class

End Namespace
