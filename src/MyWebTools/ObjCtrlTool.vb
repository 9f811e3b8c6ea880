Namespace Global.MyWebTools

    ''' <summary>
    ''' Control helpers. Each does nothing for a missing (Nothing) control.
    ''' </summary>
    Public Class ObjCtrlTool

        ''' <summary>
        ''' A Nothing container gives Nothing rather than an exception. FindControl searches the
        ''' container's naming scope.
        ''' </summary>
        Public Shared Function FindCtrl(ByVal parContainer As Control, ByVal parID As String) As Control
            If parContainer Is Nothing Then Return Nothing
            Return parContainer.FindControl(parID)
        End Function

        Public Shared Sub SetCtrlEnabled(ByVal parCtrl As Control, ByVal parOn As Boolean)
            ' TypeOf is False for Nothing, so a missing control is skipped. Controls that are not
            ' WebControls are also left as they are.
            If TypeOf parCtrl Is WebControl Then CType(parCtrl, WebControl).Enabled = parOn
        End Sub

        Public Shared Sub SetCtrlVal(ByVal parCtrl As Control, ByVal parValue As String)
            ' Only controls that expose Text through ITextControl are changed.
            If TypeOf parCtrl Is ITextControl Then CType(parCtrl, ITextControl).Text = parValue
        End Sub

        Public Shared Sub SetCtrlAttributesVal(ByVal parCtrl As Control, ByVal parName As String, ByVal parValue As String)
            ' Sets an attribute that the control writes into its rendered tag.
            If TypeOf parCtrl Is WebControl Then CType(parCtrl, WebControl).Attributes(parName) = parValue
        End Sub

        Public Shared Sub SetCtrlAttributesVal(ByVal parContainer As Control, ByVal parID As String, ByVal parName As String, ByVal parValue As String)
            ' Looks the control up by id, then applies the control overload, which ignores a
            ' missing control.
            SetCtrlAttributesVal(FindCtrl(parContainer, parID), parName, parValue)
        End Sub

        ''' <summary>
        ''' The text or value of the control parID in parContainer; "" when it is absent.
        ''' </summary>
        Public Shared Function GetCtrlVal(ByVal parContainer As Control, ByVal parID As String) As String
            Dim objCtrl As Control = FindCtrl(parContainer, parID)
            ' ITextControl is tested before HtmlInputControl. A missing control fails both tests
            ' and gives "".
            If TypeOf objCtrl Is ITextControl Then Return CType(objCtrl, ITextControl).Text
            If TypeOf objCtrl Is HtmlInputControl Then Return CType(objCtrl, HtmlInputControl).Value
            Return ""
        End Function

    End Class

End Namespace
