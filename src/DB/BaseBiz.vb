Namespace Global.DB.Base.BIZ
    Public Class BaseBiz
        ''' <summary>
        ''' A western date "yyyy/M/d" to the ROC date "yyy/MM/dd": "2026/1/31" gives "115/01/31".
        ''' Other text comes back unchanged.
        ''' </summary>
        Public Shared Function WDateToCDate(ByVal parDate As String) As String
            Dim dtmDate As Date
            If Not Date.TryParseExact(Trim(parDate & ""), "yyyy/M/d", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtmDate) Then Return parDate
            Return CStr(dtmDate.Year - 1911) & Format(dtmDate, "/MM/dd")
        End Function
    End Class
End Namespace
