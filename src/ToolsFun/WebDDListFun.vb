Namespace Global.ToolsFun

    ''' <summary>
    ''' Fills and selects list items. A table gives one item per row: value from column Code, text
    ''' from column Name.
    ''' </summary>
    Public Class WebDDListFun

        ''' <summary>
        ''' Replaces the list's items with the table's rows, led by an item with parFirstText and an
        ''' empty value when parFirstText is given. A Nothing table leaves the list empty. parP4 to
        ''' parP6 select nothing more here.
        ''' </summary>
        Public Shared Sub SetItems(ByVal parDDL As ListControl, ByVal parDT As DataTable, Optional ByVal parFirstText As String = Nothing, Optional ByVal parP4 As Object = Nothing, Optional ByVal parP5 As Boolean = False, Optional ByVal parP6 As Boolean = False)
            parDDL.Items.Clear()
            If parDT Is Nothing Then Return

            If parFirstText IsNot Nothing Then parDDL.Items.Add(New ListItem(parFirstText, ""))
            For Each objRow As DataRow In parDT.Rows
                parDDL.Items.Add(New ListItem(objRow("Name") & "", objRow("Code") & ""))
            Next
        End Sub

        ''' <summary>
        ''' The index of the item whose value is parValue, or ends in ":" and parValue; else -1.
        ''' parP3 selects nothing more here.
        ''' </summary>
        Public Shared Function FindIdx(ByVal parItems As ListItemCollection, ByVal parValue As String, Optional ByVal parP3 As Boolean = False) As Integer
            For k As Integer = 0 To parItems.Count - 1
                If parItems(k).Value = parValue OrElse parItems(k).Value.EndsWith(":" & parValue) Then Return k
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Selects the item with parValue. When the list has none, an item with parText (else the
        ''' value) is added and selected.
        ''' </summary>
        Public Shared Sub SetItem(ByVal parItems As ListItemCollection, ByVal parValue As String, Optional ByVal parText As String = "")
            Dim objItem As ListItem = parItems.FindByValue(parValue)
            If objItem Is Nothing Then
                objItem = New ListItem(IIf(parText = "", parValue, parText), parValue)
                parItems.Add(objItem)
            End If
            objItem.Selected = True
        End Sub

    End Class

End Namespace
