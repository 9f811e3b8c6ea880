Namespace Global.MyExtensionsTools

    Public Module StringExtensions

        ''' <summary>
        ''' The string's integer value; 0 when it holds none.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Function ToMyInteger(ByVal parStr As String) As Integer
            Dim intValue As Integer
            Integer.TryParse(parStr, intValue)
            Return intValue
        End Function

    End Module

End Namespace
