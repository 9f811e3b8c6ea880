<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the running page as a browser does: keeps the session cookie and the fields of the form
''' that the last answer holds (hidden fields, filled boxes, ticked boxes, each list's selected
''' option; disabled ones are not posted), and posts them back with a person's changes.
''' </summary>
Public Class Browser

    Private ReadOnly objHttp As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Private strUrl As String
    Public Html As String
    Public ReadOnly Fields As New Dictionary(Of String, String)

    ''' <summary>
    ''' Opens voucher parNo of 2026 (month 3, word number W and the number) for department parDep,
    ''' with the further query parQuery; parApp "/alt" is the application with ShowCodeStyle 1 and
    ''' OverBudgetSaveFlag 1.
    ''' </summary>
    Public Shared Function Open(ByVal parNo As Integer, Optional ByVal parQuery As String = "", Optional ByVal parDep As String = "D01", Optional ByVal parApp As String = "") As Browser
        Dim objBrowser As New Browser
        objBrowser.strUrl = "http://127.0.0.1:8080" & parApp & "/Default.aspx?year=2026&month=3&no=" & parNo & "&dep=" & parDep & "&word=W" & parNo.ToString("000") & parQuery
        objBrowser.Read(objBrowser.objHttp.GetAsync(objBrowser.strUrl).Result)
        Return objBrowser
    End Function

    ''' <summary>
    ''' The field name of control parID in grid line parLine (from 0).
    ''' </summary>
    Public Shared Function Row(ByVal parLine As Integer, ByVal parID As String) As String
        Return "UCVisa$DataGrid2$ctl" & (parLine + 1).ToString("00") & "$" & parID
    End Function

    ''' <summary>
    ''' Fills or ticks a field; Nothing empties or unticks it.
    ''' </summary>
    Public Function SetField(ByVal parName As String, ByVal parValue As String) As Browser
        If parValue Is Nothing Then Fields.Remove(parName) Else Fields(parName) = parValue
        Return Me
    End Function

    Public Sub Click(ByVal parButton As String)
        Fields("__EVENTTARGET") = ""
        Post(New KeyValuePair(Of String, String)(parButton, "x"))
    End Sub

    ''' <summary>
    ''' Changes a list or box that posts back when changed.
    ''' </summary>
    Public Sub Change(ByVal parName As String, ByVal parValue As String)
        SetField(parName, parValue)
        Fields("__EVENTTARGET") = parName
        Post()
    End Sub

    ''' <summary>
    ''' Chooses the plan of a line (the page posts back), then its outlay and amount.
    ''' </summary>
    Public Sub FillLine(ByVal parLine As Integer, ByVal parPlan As String, ByVal parOutlay As String, ByVal parMoney As String)
        Change(Row(parLine, "DDLdgPlan"), parPlan)
        SetField(Row(parLine, "DDLdgOul"), parOutlay).SetField(Row(parLine, "TBdgAcvMoney"), parMoney)
    End Sub

    Private Sub Post(ByVal ParamArray parExtra() As KeyValuePair(Of String, String))
        Read(objHttp.PostAsync(strUrl, New FormUrlEncodedContent(Fields.Concat(parExtra))).Result)
    End Sub

    Private Sub Read(ByVal objAnswer As HttpResponseMessage)
        Html = objAnswer.Content.ReadAsStringAsync().Result
        Assert.True(objAnswer.IsSuccessStatusCode, Html)
        Fields.Clear()
        For Each objTag As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim strName As String = Attr(objTag.Value, "name")
            If strName Is Nothing OrElse objTag.Value.Contains("disabled=") Then Continue For
            Select Case Attr(objTag.Value, "type")
                Case "submit"
                Case "checkbox"
                    If objTag.Value.Contains("checked=") Then Fields(strName) = "on"
                Case Else
                    Fields(strName) = If(Attr(objTag.Value, "value"), "")
            End Select
        Next
        For Each objSelect As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            If objSelect.Groups(1).Value.Contains("disabled=") Then Continue For
            Dim lstOptions As List(Of String()) = OptionsIn(objSelect.Groups(2).Value)
            If lstOptions.Count = 0 Then Continue For
            Dim strSelected As String = lstOptions(0)(0)
            For Each objOption As Match In Regex.Matches(objSelect.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
                strSelected = WebUtility.HtmlDecode(objOption.Groups(1).Value)
            Next
            Fields(Attr(objSelect.Groups(1).Value, "name")) = strSelected
        Next
    End Sub

    ''' <summary>
    ''' Each option of list parName as value and text.
    ''' </summary>
    Public Function Options(ByVal parName As String) As List(Of String())
        Dim objSelect As Match = Regex.Match(Html, "<select name=""" & Regex.Escape(parName) & """[^>]*>(.*?)</select>", RegexOptions.Singleline)
        Assert.True(objSelect.Success, parName & " is not on the page")
        Return OptionsIn(objSelect.Groups(1).Value)
    End Function

    Public Function OptionValues(ByVal parName As String) As String()
        Return Options(parName).Select(Function(o) o(0)).ToArray()
    End Function

    ''' <summary>
    ''' The input tag or select tag of field parName as rendered.
    ''' </summary>
    Public Function Tag(ByVal parName As String) As String
        Dim objTag As Match = Regex.Match(Html, "<(input|select)\b[^>]*name=""" & Regex.Escape(parName) & """[^>]*>")
        Assert.True(objTag.Success, parName & " is not on the page")
        Return objTag.Value
    End Function

    ''' <summary>
    ''' The text of the element with id parID.
    ''' </summary>
    Public Function Text(ByVal parID As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(Html, "id=""" & parID & """[^>]*>([^<]*)<").Groups(1).Value)
    End Function

    ''' <summary>
    ''' The messages that the page shows in alerts.
    ''' </summary>
    Public Function Alerts() As String
        Return String.Join(vbLf, Regex.Matches(Html, "alert\(("".*?"")\);").Select(Function(m) System.Text.Json.JsonSerializer.Deserialize(Of String)(m.Groups(1).Value)))
    End Function

    Public Function LineCount() As Integer
        Return Regex.Matches(Html, "id=""UCVisa_DataGrid2_ctl\d+_LBdgAcvNo").Count
    End Function

    Private Shared Function OptionsIn(ByVal parHtml As String) As List(Of String())
        Return Regex.Matches(parHtml, "<option[^>]*value=""([^""]*)"">([^<]*)</option>").Select(
            Function(m) New String() {WebUtility.HtmlDecode(m.Groups(1).Value), WebUtility.HtmlDecode(m.Groups(2).Value)}).ToList()
    End Function

    Private Shared Function Attr(ByVal parTag As String, ByVal parName As String) As String
        Dim objAttr As Match = Regex.Match(parTag, "\s" & parName & "=""([^""]*)""")
        Return If(objAttr.Success, WebUtility.HtmlDecode(objAttr.Groups(1).Value), Nothing)
    End Function

End Class

''' <summary>
''' Reads what is stored, straight from the PostgreSQL database behind the stand-in.
''' </summary>
Public Module Stored

    Public Function Rows(ByVal parSql As String) As String()
        Dim lstRows As New List(Of String)
        Using objConn As New Npgsql.NpgsqlConnection("Host=127.0.0.1;Port=55432;Username=postgres;Database=act")
            objConn.Open()
            Using objCmd As New Npgsql.NpgsqlCommand(parSql, objConn), objReader As Npgsql.NpgsqlDataReader = objCmd.ExecuteReader()
                While objReader.Read()
                    lstRows.Add(String.Join("|", Enumerable.Range(0, objReader.FieldCount).Select(Function(k) Convert.ToString(objReader.GetValue(k), Globalization.CultureInfo.InvariantCulture))))
                End While
            End Using
        End Using
        Return lstRows.ToArray()
    End Function

    ''' <summary>
    ''' The voucher's stored lines as "acvNo|acvMoney" of actVisa, then of actVisaMore.
    ''' </summary>
    Public Function Lines(ByVal parNo As Integer, Optional ByVal parTable As String = "actVisa") As String()
        Return Rows("SELECT acvNo, acvMoney FROM " & parTable & " WHERE acmYear = 2026 AND acmNo = " & parNo & " ORDER BY acvNo")
    End Function

End Module
