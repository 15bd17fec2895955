Namespace Global.ToolsFun
    ''' <summary>
    ''' 字串: text helpers.
    ''' </summary>
    Public Class StrFun
        ''' <summary>
        ''' The integer that parText starts with, 0 when none: "112:5301" gives 112, ">=2" gives 0.
        ''' </summary>
        Public Shared Function atoi(ByVal parText As String) As Integer
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(parText & "", "^\s*[+-]?\d+")
            If m.Success Then Return CInt(m.Value)
            Return 0
        End Function
    End Class
End Namespace
