Namespace Global.DB.LSBAct.DAT
    Public Class ReportFun
        ''' <summary>
        ''' 報支明細: the SQL of the advance (acvMoney_Kind 11) and settlement (12) lines of year
        ''' @AcmYear, paid from @SDate to @EDate ("yyyy/MM/dd") where parSDate and parEDate are given.
        ''' PVMoney holds the advance amount and PV1Money the settlement amount. The year is bound
        ''' by the caller as @AcmYear; parAcmYear and the other arguments are not read.
        ''' </summary>
        Public Shared Function GetPayDetailSQL(ByVal parEDate As String, ByVal parSDate As String, ByVal parGBAFlag As Integer, ByVal parAcmYear As Integer,
                                               ByVal parOption5 As Boolean, ByVal parOption6 As Boolean, ByVal parOption7 As Boolean,
                                               ByVal parOption8 As Boolean, ByVal parOption9 As Boolean, ByVal parOption10 As Object,
                                               ByVal parGBAActKind As Integer, ByVal parOption12 As Object,
                                               ByRef parOut1 As String, ByRef parOut2 As String, ByRef parOut3 As String,
                                               ByRef parOut4 As String, ByRef parOut5 As String) As String
            Dim strCols As String = "V." & "acmYear,acmNo,acmNo1,acmNo2,acvNo,acvNo1,acvNo2,acpPayYear,acpPayNo,acvSubNo,acvMemo,acvOutlayYear,acvPlanCode,acvOutlayCode,acvAccKind,acvBgtSourceCode,acvBizCode,acvMoney".Replace(",", ",V.")
            Dim strDate As String = "(LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))"
            Dim strFilter As String = " WHERE V.acmYear=@AcmYear"
            If parSDate <> Nothing Then strFilter &= " AND " & strDate & ">=@SDate"
            If parEDate <> Nothing Then strFilter &= " AND " & strDate & "<=@EDate"
            Return "SELECT " & strCols &
                     ",NULL AS acpPayNo1,NULL AS acvSubNo1,0 AS acvAdjustMoney,V.acvMoney AS PVMoney,0 AS PV1Money,11 AS acvMoney_Kind,'1' AS acvMoney_ResFlag" &
                     " FROM ActPayVisa V JOIN ActPay P ON P.acmYear=V.acmYear AND P.acmNo=V.acmNo AND P.acpPayYear=V.acpPayYear AND P.acpPayNo=V.acpPayNo" & strFilter &
                     " UNION ALL SELECT " & strCols &
                     ",V.acpPayNo1,V.acvSubNo1,V.acvAdjustMoney,0 AS PVMoney,V.acvMoney AS PV1Money,12 AS acvMoney_Kind,'1' AS acvMoney_ResFlag" &
                     " FROM ActPayVisa1 V JOIN ActPay1 P ON P.acmYear=V.acmYear AND P.acmNo=V.acmNo AND P.acpPayYear=V.acpPayYear AND P.acpPayNo=V.acpPayNo AND P.acpPayNo1=V.acpPayNo1" & strFilter
        End Function
    End Class
End Namespace
