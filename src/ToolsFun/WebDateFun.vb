Namespace Global.ToolsFun
    ''' <summary>
    ''' 日期: ROC (民國) and western dates. A year below 1000 is a ROC year (western - 1911).
    ''' </summary>
    Public Class WebDateFun
        ''' <summary>
        ''' The ROC year of parDate, of today when parDate is Nothing or empty.
        ''' parOption is not read: every caller passes 0.
        ''' </summary>
        Public Shared Function GetWorkCYear(ByVal parDate As String, ByVal parOption As Integer) As Integer
            If parDate = Nothing Then Return Today.Year - 1911
            Return CInt(Left(StrToDate(parDate, 1), 4)) - 1911
        End Function

        ''' <summary>
        ''' A ROC or western date, "y/M/d" or "y-M-d", to the western "yyyy/MM/dd" the SQL compares
        ''' as text; "115/3/5" gives "2026/03/05". A date without its day takes day 1 when parDay is
        ''' 1, else the month's last day. Text that is no date comes back unchanged.
        ''' </summary>
        Public Shared Function StrToDate(ByVal parDate As String, ByVal parDay As Integer) As String
            Dim strPart() As String = Trim(parDate & "").Split("/"c, "-"c)
            Dim intYear, intMonth, intDay As Integer
            If strPart.Length < 2 OrElse strPart.Length > 3 OrElse Not Integer.TryParse(strPart(0), intYear) _
                OrElse Not Integer.TryParse(strPart(1), intMonth) OrElse intMonth < 1 OrElse intMonth > 12 Then Return parDate
            If intYear < 1000 Then intYear += 1911
            If strPart.Length = 3 Then
                If Not Integer.TryParse(strPart(2), intDay) OrElse intDay < 1 OrElse intDay > Date.DaysInMonth(intYear, intMonth) Then Return parDate
            ElseIf parDay = 1 Then
                intDay = 1
            Else
                intDay = Date.DaysInMonth(intYear, intMonth)
            End If
            Return Format(intYear, "0000") & "/" & Format(intMonth, "00") & "/" & Format(intDay, "00")
        End Function
    End Class
End Namespace
