Namespace Global.ToolsFun

    Public Class WebMsgFun

        ''' <summary>
        ''' Shows parMsg in a browser alert on the page being rendered.
        ''' </summary>
        Public Shared Sub Show(ByVal parMsg As String)
            Dim objPage As Page = CType(HttpContext.Current.Handler, Page)
            objPage.ClientScript.RegisterStartupScript(GetType(WebMsgFun), "Msg" & parMsg, "alert(" & HttpUtility.JavaScriptStringEncode(parMsg, True) & ");", True)
        End Sub

    End Class

End Namespace
