' Lists payment-visa detail rows for one accounting year in DataGrid1, filtered by query-string
' values, and saves edited exchange numbers back to actPayVisa or actPayVisa1. Page_Load and page
' changes load rows through LoadDataSet, GetDataDT and GetPayDetailDT. GetPayDetailDT has
' GetDetailSql wrap the UNION ALL built by GetBaseSql, then adds one SqlParameter for each
' placeholder that was written. A string filter that is Nothing or "" is left out of both the SQL
' text and the parameter list, so the two sets of conditions must change together. Saving walks
' the grid rows and calls UpdatePayActVisa for each edited row inside one transaction.
Imports System.Web.UI.WebControls
Imports ToolsFun
Imports DB.LSBAct.DAT
Imports DB.Base.BIZ
''' <summary>
''' The page keeps no fields of its own: filters are read from the query string on every load, and
''' the group totals live only in the three label controls.
''' </summary>
Public Class FrmGBA2Voucher
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Queries and binds only on the first request; postbacks do not rebind here, and the paging
    ''' handler does its own reload.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If IsPostBack = False Then
            Me.DataGrid1.DataSource = Me.LoadDataSet(-1)
            Me.DataGrid1.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Fetches the filtered rows through GetPayDetailDT. When a group number is given on the first
    ''' request, it also fills the three total labels from those same rows, so the totals cover
    ''' every row the grid pages through, not just the visible page.
    ''' </summary>
    Private Function GetDataDT(Optional ByVal parAcmYear As Integer = 0 _
                                    , Optional ByVal parBDate As String = Nothing _
                                    , Optional ByVal parEDate As String = Nothing _
                                    , Optional ByVal parOulYear As Integer = 0 _
                                    , Optional ByVal parOulCode As String = Nothing _
                                    , Optional ByVal parPlanCode As String = Nothing _
                                    , Optional ByVal parAccKind As String = Nothing _
                                    , Optional ByVal parWorkDepCode As String = Nothing _
                                    , Optional ByVal parWorkUserName As String = Nothing _
                                    , Optional ByVal parBgtDepCode As String = Nothing _
                                    , Optional ByVal parBgtSource As String = Nothing _
                                    , Optional ByVal parBizCode As String = Nothing _
                                    , Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional ByVal parMemo As String = Nothing _
                                    , Optional ByVal parPayName As String = Nothing _
                                    , Optional ByVal parCaseNo As String = Nothing _
                                    , Optional ByVal parExchNo As String = Nothing _
                                    , Optional ByVal parExchNoState As String = Nothing _
                                    , Optional ByVal parGroupNo As String = Nothing _
                                    , Optional ByVal parPayMoney As Double = 0 _
                                    , Optional ByVal parNewPageIndex As Integer = -1) As DataTable
        Dim DT As DataTable
        ' Arguments are passed by name, so the order of GetPayDetailDT's optional parameters does
        ' not matter to this call.
        DT = Me.GetPayDetailDT(parAcmYear:=parAcmYear, parBDate:=parBDate, parEDate:=parEDate _
                                                                   , parOulYear:=parOulYear, parOulCode:=parOulCode, parPlanCode:=parPlanCode _
                                                                   , parAccKind:=parAccKind, parWorkDepCode:=parWorkDepCode, parWorkUserName:=parWorkUserName _
                                                                   , parBgtDepCode:=parBgtDepCode, parBgtSource:=parBgtSource, parBizCode:=parBizCode _
                                                                   , parAcmWordNum:=parAcmWordNum, parMemo:=parMemo, parPayName:=parPayName _
                                                                   , parCaseNo:=parCaseNo, parExchNo:=parExchNo, parExchNoState:=parExchNoState _
                                                                   , parGroupNo:=parGroupNo, parPayMoney:=parPayMoney)
        ' VB compares a Nothing string as equal to "", so an empty GroupNo in the query string
        ' also skips the totals, and on postbacks the labels are not recomputed.
        If Me.IsPostBack = False AndAlso parGroupNo <> Nothing Then '有帶入團體單號時才計算總額
            Dim I As Integer
            Dim PayTotalMoney As Double = 0
            Dim OffsetTotalMoney As Double = 0
            Dim PayBackTotalMoney As Double = 0
            ' Each amount is read as text and passed through Val. A DBNull cell & "" becomes ""
            ' and counts as 0, so 繳回款, which is NULL for rows from the first UNION branch, adds
            ' nothing.
            For I = 0 To DT.Rows.Count - 1
                PayTotalMoney = PayTotalMoney + Val(DT.Rows(I)("報支金額") & "")
                OffsetTotalMoney = OffsetTotalMoney + Val(DT.Rows(I)("轉正金額") & "")
                PayBackTotalMoney = PayBackTotalMoney + Val(DT.Rows(I)("繳回款") & "")
            Next
            ' Format with "#,0" groups thousands and shows no decimals, e.g. 1234567.6 becomes
            ' "1,234,568".
            Me.LBPayTotal.Text = Format(PayTotalMoney, "#,0")
            Me.LBOffsetTotal.Text = Format(OffsetTotalMoney, "#,0")
            Me.LBPayBackTotal.Text = Format(PayBackTotalMoney, "#,0")
        End If
        Return DT
    End Function

    ''' <summary>
    ''' Every filter is read from the query string on each call, including paging postbacks.
    ''' Val turns a missing or empty year or amount into 0.
    ''' </summary>
    Private Function LoadDataSet(Optional ByVal parNewPageIndex As Integer = -1) As DataTable
        ' A query-string key that is absent gives Nothing and an empty one gives "", and the later
        ' "<> Nothing" tests treat both as no filter.
        Return Me.GetDataDT(Val(Request.QueryString("AcmYear")), Request.QueryString("BDate"), Request.QueryString("EDate") _
                                                   , Val(Request.QueryString("OulYear")), Request.QueryString("OulCode"), Request.QueryString("PlanCode") _
                                                   , Request.QueryString("AccKind"), Request.QueryString("WorkDepCode"), Request.QueryString("WorkUserName") _
                                                   , Request.QueryString("BgtDepCode"), Request.QueryString("BgtSource"), Request.QueryString("BizCode") _
                                                   , Request.QueryString("AcmWordNum"), Request.QueryString("Memo"), Request.QueryString("PayName") _
                                                   , Request.QueryString("CaseNo"), Request.QueryString("ExchNo"), Request.QueryString("ExchNoState") _
                                                   , Request.QueryString("GroupNo"), Val(Request.QueryString("payMoney")), parNewPageIndex)

    End Function

    ''' <summary>
    ''' Builds the inner row source as a UNION ALL: ActPayVisa lines in the first SELECT, and
    ''' ActPayVisa1 lines joined to their parent ActPayVisa line in the second. Each column prefers
    ''' the GBA table (PVB or PV1B), then the line itself, and in the second branch the parent PV.
    ''' The end date comes first in the parameter list. Both SELECTs must list the same number of
    ''' columns in the same order, so any column added to one must be added to the other at the same
    ''' position.
    ''' </summary>
    Private Function GetBaseSql(Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing,
                        Optional ByVal parExchNo As String = Nothing,
                        Optional ByVal parExchNoState As String = Nothing,
                            Optional ByVal parGroupNo As String = Nothing,
                            Optional ByVal parAcmYear As Integer = 0,
                        Optional ByVal parAcmWordNum As String = Nothing) As String
        ' A zero year falls back to ToolsFun.WebDateFun.GetWorkCYear. The year is then written
        ' into the SQL text as a number, not as a parameter, in both branches.
        If parAcmYear = 0 Then parAcmYear = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0)
        Dim SQL As String = ""
        ' When a payment has no group number, a per-payment key is made instead: acpPayNo 57
        ' yields '_57-0' in this branch. GetDetailSql tests the leading underscore to show these
        ' keys as an empty group number.
        SQL = SQL & " SELECT PV.acmYear,ISNULL(P.acpGroupNo,'_'+LTRIM(P.acpPayNo)+'-0') AS acpGroupNo,ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag) As acvPrePayFlag" & vbCrLf
        SQL = SQL & ",P.acpMemo,P.acpPayCnt" & vbCrLf
        SQL = SQL & ",ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) AS acvOutlayYear,ISNULL(PVB.acvBgtSourceCode,PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        SQL = SQL & ",ISNULL(PVB.acvAccKind,PV.acvAccKind) AS acvAccKind,ISNULL(PVB.acvPlanCode,PV.acvPlanCode) AS acvPlanCode,ISNULL(PVB.acvOutlayCode,PV.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        ' expanlno is NULL in both branches. Prv_acvExchNo is NULL here because only the second
        ' branch has a parent line, and the placeholder keeps the column positions aligned for
        ' UNION ALL.
        SQL = SQL & ",ISNULL(PV.acvMemo,P.acpMemo) AS acvMemo,PV.acvMoney,NULL AS Prv_acvExchNo,NULL AS expanlno" & vbCrLf
        ' The payee name falls back from the actMain2 row (when acmNo2 is set) to the actMain1 row
        ' (when acmNo is set) to the ActMain header. Each subquery matches on the full key, so a
        ' missing child row yields NULL and the next fallback is used.
        SQL = SQL & ",ISNULL(ISNULL((CASE WHEN PV.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV.acmYear And M2.acmNo=PV.acmNo And M2.acmNo1=PV.acmNo1 And M2.acmNo2=PV.acmNo2) END)" & vbCrLf
        SQL = SQL & "       ,(CASE WHEN PV.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV.acmYear And M1.acmNo=PV.acmNo And M1.acmNo1=PV.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf
        ' NULLIF turns empty strings into NULL so that empty values are skipped. acmTopWordNum ''
        ' with acmSourWordNum 'A12' gives 'A12'; if both are empty, acmWordNum is used.
        SQL = SQL & ",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo"
        ' trnExchKind repeats the prepayment flag with '0' for NULL, the same value the
        ' GBA_ActTran join compares with; the second branch fixes it at '2'.
        SQL = SQL & ",ISNULL(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag),'0') As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf
        ' GBAFlag is 1 when the LEFT JOIN found an ActPayVisaGBA row for this line, else 0.
        ' acpPayNo1 and acvSubNo1 are NULL in this branch, and GetDetailSql relies on that NULL to
        ' count the row as 報支金額 rather than 轉正金額.
        SQL = SQL & ",PV.acmNo,PV.acvNo,PV.acmNo1,PV.acvNo1,PV.acmNo2,PV.acvNo2,PV.acpPayYear,PV.acpPayNo,PV.acvSubNo,NULL AS acpPayNo1,NULL AS acvSubNo1,(CASE WHEN PVB.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV.acvTranBNo,'') As acvTranBNo" & vbCrLf
        SQL = SQL & " , PV.acvTranID "
        ' Every first-branch row is marked '1'; only second-branch rows can get '0'.
        SQL = SQL & " , '1' As SelectFlag "

        ' acvExchNo1, acvAdjustMoney, acvWExchNo1 and Prv_acvWExchNo carry values only for
        ' second-branch lines and are NULL here.
        SQL = SQL & " , PV.acvExchNo, Null As acvExchNo1, Null As acvAdjustMoney  "
        SQL = SQL & " , P.acpMarkDate  "     '匯款日
        SQL = SQL & " ,   PV.acvBizCode "        '業務代碼
        SQL = SQL & " , P.acpPassDate  "   '核章日
        SQL = SQL & " , PV.acvWExchNo, Null As acvWExchNo1, Null As Prv_acvWExchNo  "
        ' The pay-date range goes into the ON clause of this inner join, which filters the same
        ' way WHERE would. The date is rebuilt as text from three numeric columns: acpPayYear 112,
        ' month 3 and day 5 give '2023/03/05'. It is compared with @SDate and @EDate as a string,
        ' so the incoming dates must use the same zero-padded year/month/day form with slashes to
        ' compare in date order.
        SQL = SQL & " FROM ActPayVisa PV Join ActPay P ON PV.acmYear=" & parAcmYear & vbCrLf
        If SDate <> Nothing OrElse EDate <> Nothing Then
            If SDate <> Nothing Then
                SQL = SQL & "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate" & vbCrLf
            End If
            If EDate <> Nothing Then
                SQL = SQL & "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If
        ' Links each visa line to its payment. IsNull(acmNoPrv, acmNo) lets a line that carries
        ' acmNoPrv join under that number, and PV.acmYear=PV.acpPayYear keeps only lines whose pay
        ' year equals their own year.
        SQL = SQL & " And PV.acmYear=PV.acpPayYear AND PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv,PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo" & vbCrLf
        SQL = SQL & " LEFT OUTER JOIN" & vbCrLf
        SQL = SQL & " ActPayVisaGBA PVB ON PVB.acmYear=PV.acmYear And IsNull(PVB.acmNoPrv,PVB.acmNo)=IsNull(PV.acmNoPrv,PV.acmNo) And PVB.acvNo=PV.acvNo" & vbCrLf
        SQL = SQL & " And PVB.acpPayYear=PV.acpPayYear And PVB.acpPayNo=PV.acpPayNo And PVB.acvSubNo=PV.acvSubNo" & vbCrLf
        SQL = SQL & " And PVB.acmNo1=PV.acmNo1 And PVB.acvNo1=PV.acvNo1" & vbCrLf
        SQL = SQL & " And PVB.acmNo2=PV.acmNo2 And PVB.acvNo2=PV.acvNo2" & vbCrLf
        SQL = SQL & " JOIN ActMain M ON M.acmYear=PV.acmYear AND M.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) " & vbCrLf
        ' GBA_ActTran rules match by plan-code prefix, and an empty trnBgtKind, trnProdVisaKind or
        ' trnExchKind matches any value. Because this is an inner join, a line with no matching
        ' rule is dropped, and a line that matches two rules appears twice.
        SQL = SQL & " JOIN GBA_ActTran T ON T.trnYear=PV.acmYear AND ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR  T.trnExchKind=ISNULL(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag),'0'))" & vbCrLf
        SQL = SQL & " WHERE 1=1 And PV.acmYear =" & parAcmYear & vbCrLf
        ' Lines with a NULL or zero acvMoney are left out of this branch.
        SQL = SQL & " And Isnull(PV.acvMoney,0) <> 0 " & vbCrLf
        ' A given exchange number takes precedence over the state filter. Otherwise state "2"
        ' keeps lines whose acvWExchNo has at least one character (LIKE '_%'), state "1" keeps
        ' lines where it is NULL or empty, and any other value, including none, adds no condition.
        If parExchNo <> Nothing Then
            SQL = SQL & " And ( PV.acvWExchNo =@parExchNo )"
        Else
            If parExchNoState = "2" Then
                SQL = SQL & " And ( PV.acvWExchNo Like '_%' )"
            ElseIf parExchNoState = "1" Then
                SQL = SQL & " And (  IsNull(PV.acvWExchNo,'') Not Like '_%' )  "
            End If
        End If
        ' A NULL group is compared as '', and parGroupNo is not empty when this test passes, so
        ' rows without a group number drop out whenever a group is searched.
        If (parGroupNo <> Nothing) Then
            SQL = SQL & " And IsNull(P.acpGroupNo,'') = @parGroupNo "
        End If
        ' The word-number search uses the same NULLIF fallback as the displayed acmWordNum, so it
        ' matches the value the user sees.
        If (parAcmWordNum <> Nothing) Then
            SQL += " And  IsNull(IsNull(NULLIF(M.acmTopWordNum,''), NULLIF(M.acmSourWordNum,'')),M.acmWordNum) =@parAcmWordNum"
        End If
        ' UNION ALL 
        SQL = SQL & " UNION ALL " & vbCrLf
        ' Second branch: ActPayVisa1 lines, each joined to its parent ActPayVisa line PV and that
        ' line's payment P. Columns fall back from PV1B to PV1 to PV. The made-up group key
        ' includes the second pay number: acpPayNo 57 with acpPayNo1 3 gives '_57-3'.
        SQL = SQL & " SELECT PV1.acmYear,ISNULL(P1.acpGroupNo,'_'+LTRIM(P1.acpPayNo)+'-'+LTRIM(P1.acpPayNo1)) AS acpGroupNo,ISNULL(ISNULL(PV1B.acvPrePayFlag,PV1.acvPrePayFlag),PV.acvPrePayFlag) As acvPrePayFlag" & vbCrLf
        SQL = SQL & ",ISNULL(P1.acpMemo,P.acpMemo) AS acpMemo,P.acpPayCnt" & vbCrLf
        SQL = SQL & ",ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) AS acvOutlayYear,ISNULL(ISNULL(PV1B.acvBgtSourceCode,PV1.acvBgtSourceCode),PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        SQL = SQL & ",ISNULL(ISNULL(PV1B.acvAccKind,PV1.acvAccKind),PV.acvAccKind) AS acvAccKind,ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(PV1B.acvOutlayCode,PV1.acvOutlayCode),PV.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        ' Prv_acvExchNo, and Prv_acvWExchNo further down, expose the parent line's exchange
        ' numbers.
        SQL = SQL & ",ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),P.acpMemo) AS acvMemo,PV1.acvMoney ,PV.acvExchNo AS Prv_acvExchNo,NULL AS expanlno" & vbCrLf
        SQL = SQL & ",ISNULL(ISNULL((CASE WHEN PV1.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV1.acmYear And M2.acmNo=PV1.acmNo And M2.acmNo1=PV1.acmNo1 And M2.acmNo2=PV1.acmNo2) END)" & vbCrLf
        SQL = SQL & "       ,(CASE WHEN PV1.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV1.acmYear And M1.acmNo=PV1.acmNo And M1.acmNo1=PV1.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf
        SQL = SQL & ",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo"
        SQL = SQL & ",'2' As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf
        SQL = SQL & ",PV1.acmNo,PV1.acvNo,PV1.acmNo1,PV1.acvNo1,PV1.acmNo2,PV1.acvNo2,PV1.acpPayYear,PV1.acpPayNo,PV1.acvSubNo,PV1.acpPayNo1,PV1.acvSubNo1,(CASE WHEN PV1B.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV1.acvTranBNo,'') As acvTranBNo" & vbCrLf
        SQL = SQL & " , PV1.acvTranID"
        ' SelectFlag is '0' only for a line that has a second pay number while its parent has no
        ' acvExchNo; a line with a NULL acpPayNo1 gets '1'.
        SQL = SQL & " , (Case When PV1.acpPayNo1 is Null Then '1' When IsNull(PV1.acpPayNo1 ,'')<>'' And IsNull(PV.acvExchNo ,'')='' Then '0' Else '1' End ) As SelectFlag "

        SQL = SQL & " , PV1.acvExchNo, PV1.acvExchNo1, PV1.acvAdjustMoney  "
        SQL = SQL & " , P1.acpMarkDate  "     '匯款日
        ' The business code falls back to the parent line when this line has none.
        SQL = SQL & " , IsNull(PV1.acvBizCode, PV.acvBizCode) As acvBizCode  "   '業務代碼
        SQL = SQL & " , P1.acpPassDate  "   '核章日
        SQL = SQL & " , PV1.acvWExchNo, PV1.acvWExchNo1, PV.acvWExchNo As Prv_acvWExchNo  "

        ' Here the date uses acpPayYear1 when it is set, else acpPayYear; the text form and the
        ' string comparison are the same as in the first branch.
        SQL = SQL & " FROM ActPayVisa1 PV1 Join ActPay1 P1 ON PV1.acmYear=" & parAcmYear & vbCrLf
        If SDate <> Nothing OrElse EDate <> Nothing Then
            If SDate <> Nothing Then
                SQL = SQL & "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SQL = SQL & "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If
        ' P1 must belong to the year the line is dated in (acpPayYear1 or acpPayYear), and
        ' acpPayNo1 ties each line to its ActPay1 row.
        SQL = SQL & " And  P1.acmYear=IsNull(P1.acpPayYear1, P1.acpPayYear) AND PV1.acmYear=P1.acmYear And IsNull(PV1.acmNoPrv,PV1.acmNo)=P1.acmNo And PV1.acpPayYear=P1.acpPayYear And PV1.acpPayNo=P1.acpPayNo " & vbCrLf
        SQL = SQL & " And PV1.acpPayNo1=P1.acpPayNo1 " & vbCrLf
        SQL = SQL & " LEFT OUTER JOIN" & vbCrLf
        ' The ActPayVisa1GBA override row must match on every key column, including both
        ' second-level numbers.
        SQL = SQL & " ActPayVisa1GBA PV1B ON PV1B.acmYear=PV1.acmYear And IsNull(PV1B.acmNoPrv, PV1B.acmNo)=IsNull(PV1.acmNoPrv,PV1.acmNo) And PV1B.acvNo=PV1.acvNo" & vbCrLf
        SQL = SQL & " And PV1B.acpPayYear=PV1.acpPayYear And PV1B.acpPayNo=PV1.acpPayNo And PV1B.acvSubNo=PV1.acvSubNo" & vbCrLf
        SQL = SQL & " And PV1B.acmNo1=PV1.acmNo1 And PV1B.acvNo1=PV1.acvNo1" & vbCrLf
        SQL = SQL & " And PV1B.acmNo2=PV1.acmNo2 And PV1B.acvNo2=PV1.acvNo2" & vbCrLf
        SQL = SQL & " And PV1B.acpPayNo1=PV1.acpPayNo1 And PV1B.acvSubNo1=PV1.acvSubNo1 And PV1B.acvSubNo=PV1.acvSubNo " & vbCrLf
        SQL = SQL & " JOIN ActMain M ON M.acmYear=PV1.acmYear AND M.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) "
        ' The parent ActPayVisa line and its ActPay row are joined as one unit. Because this is an
        ' inner join, a PV1 line with no parent is dropped, and P supplies acpMemo, acpPayCnt and
        ' acpProdVisaKind for the fallbacks and the rule match.
        SQL = SQL & " JOIN (ActPayVisa PV Join ActPay P ON     PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv,PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo) " & vbCrLf
        SQL = SQL & "   ON PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo   And PV1.acvNo=PV.acvNo   And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1   And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2  And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo " & vbCrLf
        ' This rule join works as in the first branch, except that trnExchKind is compared with
        ' the fixed '2'.
        SQL = SQL & " JOIN GBA_ActTran T ON T.trnYear=PV1.acmYear AND ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR T.trnExchKind='2') " & vbCrLf
        SQL = SQL & " WHERE 1=1 And PV1.acmYear =" & parAcmYear & " " & vbCrLf
        ' A line is kept when either amount is nonzero: acvMoney 0 with acvAdjustMoney 300 stays,
        ' while both 0 or NULL is dropped.
        SQL = SQL & " And Not ( IsNull(PV1.acvMoney,0) = 0 And Isnull(PV1.acvAdjustMoney,0) = 0) "
        ' The exchange number may match either acvWExchNo or acvWExchNo1.
        If parExchNo <> Nothing Then
            SQL = SQL & " And ( PV1.acvWExchNo =@parExchNo Or PV1.acvWExchNo1 =@parExchNo )"
        Else
            If parExchNoState = "2" Then
                ' State "2" keeps a line when either exchange column has at least one character.
                SQL = SQL & " And ( PV1.acvWExchNo Like '_%' Or PV1.acvWExchNo1  Like '_%' )"
            ElseIf parExchNoState = "1" Then
                ' AND binds tighter than OR, so this reads (acvMoney > 0 and acvWExchNo empty) or
                ' (acvAdjustMoney > 0 and acvWExchNo1 empty). A line with acvMoney 500 and
                ' acvWExchNo filled, but acvAdjustMoney 200 and acvWExchNo1 empty, is still
                ' listed.
                SQL = SQL & " And ( IsNull(PV1.acvMoney,0) > 0  And IsNull(PV1.acvWExchNo,'') Not Like '_%' Or    ( IsNull(PV1.acvAdjustMoney,0) >0 And IsNull(PV1.acvWExchNo1,'')  Not Like '_%' ) )  "
            End If
        End If
        ' The group filter reads the second-level payment P1, not the parent P.
        If (parGroupNo <> Nothing) Then
            SQL = SQL & " And IsNull(P1.acpGroupNo,'') = @parGroupNo"
        End If
        If (parAcmWordNum <> Nothing) Then
            SQL += " And  IsNull(IsNull(NULLIF(M.acmTopWordNum,''), NULLIF(M.acmSourWordNum,'')),M.acmWordNum) =@parAcmWordNum"
        End If
        Return SQL
    End Function

    ''' <summary>
    ''' Wraps the GetBaseSql union as MyDS, joins the header, sub-header, plan, outlay and
    ''' department tables, and appends one WHERE condition for each filter that has a value. Most
    ''' filters use named placeholders that GetPayDetailDT must supply; parOulYear and parPayMoney
    ''' are written into the text instead. The date, exchange, group and word-number filters are
    ''' applied inside the base query, before these outer joins.
    ''' </summary>
    Private Function GetDetailSql(Optional ByVal parAcmYear As Integer = 0 _
                                    , Optional ByVal parBDate As String = Nothing _
                                    , Optional ByVal parEDate As String = Nothing _
                                    , Optional ByVal parOulYear As Integer = 0 _
                                    , Optional ByVal parOulCode As String = Nothing _
                                    , Optional ByVal parPlanCode As String = Nothing _
                                    , Optional ByVal parAccKind As String = Nothing _
                                    , Optional ByVal parWorkDepCode As String = Nothing _
                                    , Optional ByVal parWorkUserName As String = Nothing _
                                    , Optional ByVal parBgtDepCode As String = Nothing _
                                    , Optional ByVal parBgtSource As String = Nothing _
                                    , Optional ByVal parBizCode As String = Nothing _
                                    , Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional ByVal parMemo As String = Nothing _
                                    , Optional ByVal parPayName As String = Nothing _
                                    , Optional ByVal parCaseNo As String = Nothing _
                                    , Optional ByVal parExchNo As String = Nothing _
                                    , Optional ByVal parExchNoState As String = Nothing _
                                    , Optional ByVal parGroupNo As String = Nothing _
                                    , Optional ByVal parPayMoney As Double = 0 _
                                    ) As String
        Dim SQL As String = ""

        SQL += " Select "
        ' Shows acmTopWordNum, else acmSourWordNum, else acmWordNum, taken from the joined actMain
        ' row.
        SQL += " IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) As acmWordNum, " '報帳號碼
        SQL += " DN.dptName as WorkDepName , PN.plnPlanName as PlanName , O.oulOutlayName as OulName " '服務單位,計畫名稱, 收支科目名
        SQL += " , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) as  acmWorkUnitNo  " '承辦單位,  取子者沒取到 取主檔
        SQL += " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) as  acmWorkUserNo  "  '承辦人
        SQL += " , IsNull(M1.acmMarkDate, M.acmMarkDate) as  acmMarkDate  "  '製票日

        SQL += " , MyDS.acvMoney, IsNull(IsNull(MyDS.acvMemo, M1.acmMemo), M.acmMemo) AS acvMemo  " ' 節日 摘要
        SQL = SQL & ", MyDS.acmYear , MyDS.acmNo, MyDS.acmNo1, MyDS.acmNo2, MyDS.acvNo, " &
                     " MyDS.acvNo1, " &
                     " MyDS.acvNo2, " &
                     " MyDS.acpPayYear, MyDS.acpPayNo, " &
                     " MyDS.acpPayNo1, " &
                     " MyDS.acvSubNo, " &
                     " MyDS.acvNo, " &
                     " MyDS.acvSubNo1  "
        ' Splits acvMoney into two columns by the branch the row came from. A first-branch row has
        ' a NULL acpPayNo1 and counts as 報支金額; a second-branch row with acpPayNo1 above 0 counts
        ' as 轉正金額. For acpPayNo1 2 and acvMoney 500, the row gives 報支金額 0 and 轉正金額 500. GetDataDT
        ' sums these columns.
        SQL += " , (Case When MyDS.acpPayNo>0 and IsNull(MyDS.acpPayNo1,0)=0 Then MyDS.acvMoney Else 0 End) As 報支金額 "
        ' 繳回款 is acvAdjustMoney as is, which is NULL for first-branch rows.
        SQL += " , (Case When IsNull(MyDS.acpPayNo1,0)>0 Then MyDS.acvMoney Else 0 End) As 轉正金額, MyDS.acvAdjustMoney AS 繳回款   "
        SQL += " , MyDS.acvExchNo "  ' 關係匯款單號 
        SQL += " , MyDS.acvExchNo1, MyDS.acvAdjustMoney "  ' 註3,4 的轉正匯款單號,註4的繳回款
        ' Group keys made up by GetBaseSql start with '_' and come back as '' under this alias,
        ' while MyDS.* still carries the made-up form.
        SQL += ", (Case When Left( acpGroupNo,1)='_' Then '' Else acpGroupNo  End) As acpGroupNo " '團體代號
        ' MyDS.* returns every inner column again, so several names, such as acvMoney and
        ' acpGroupNo, appear twice in the result.
        SQL += " , MyDS.*  "
        SQL += " From ( "
        ' The dates are passed positionally with the end date first, matching GetBaseSql's
        ' parameter order.
        SQL += GetBaseSql(parEDate, parBDate, parExchNo, parExchNoState, parGroupNo, parAcmYear, parAcmWordNum)

        SQL += " ) MyDS "
        ' These are LEFT joins, so a MyDS row without header or lookup rows stays with NULL names.
        ' The filters below on M1 or M2 columns still exclude such rows unless an IsNull fallback
        ' supplies a value.
        SQL += " Left Join actMain M On MyDS.acmYear= M.acmYear And MyDS.acmNo=M.acmNo  "
        SQL += " Left Join actMain1 M1 On M1.acmYear = MyDS.acmYear And M1.acmNo=MyDS.acmNo And M1.acmNo1=MyDS.acmNo1 "
        SQL += " Left Join actMain2 M2 On M2.acmYear = MyDS.acmYear And M2.acmNo=MyDS.acmNo And M2.acmNo1=MyDS.acmNo1 And M2.acmNo2=MyDS.acmNo2 "
        ' Plan and outlay names are looked up by code within the code version acvOutlayYear; a
        ' code that does not exist in that version leaves the name NULL.
        SQL += " Left Join codPlanCode PN On PN.codCodeVer = MyDS.acvOutlayYear And PN.plnPlanCode = MyDS.acvPlanCode   "
        SQL += " Left Join codOutlayCode O On O.codCodeVer = MyDS.acvOutlayYear And O.oulOutlayCode = MyDS.acvOutlayCode   "
        ' The department name uses the same work-unit fallback, sub-header first, as the
        ' @parWorkDepCode filter.
        SQL += " Left Join codDepartName DN On DN.dptCode = IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo), '')   "
        SQL += " Where 1=1    "
        ' The budget unit falls back in four steps: M1 budget unit, M1 work unit, M budget unit, M
        ' work unit. When M1 is missing, both M1 values are NULL, so the header's budget unit is
        ' used.
        If parBgtDepCode <> Nothing Then
            SQL += " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))=@parBgtDepCode "
        End If
        If parWorkDepCode <> Nothing Then
            SQL += " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode"
        End If

        ' This is a prefix match, so @parOulCode '51' finds 5101 and 5102; the code may already
        ' have had a "year:" part removed by GetPayDetailDT.
        If parOulCode <> Nothing Then
            SQL += " And MyDS.acvOutlayCode like @parOulCode +'%' "
        End If
        ' Only years above 0 filter. The integer is written as a quoted value, so 112 gives
        ' acvOutlayYear ='112'.
        If parOulYear > 0 Then
            SQL += " And MyDS.acvOutlayYear ='" & parOulYear & "' "
        End If
        If parPlanCode <> Nothing Then
            SQL += " And MyDS.acvPlanCode Like @parPlanCode + '%' "
        End If
        If parAccKind <> Nothing Then
            SQL += " And MyDS.acvAccKind = @parAccKind  "
        End If
        If parBgtSource <> Nothing Then
            SQL += " And MyDS.acvBgtSourceCode = @parBgtSource"
        End If
        If parBizCode <> Nothing Then
            SQL += " And MyDS.acvBizCode =@parBizCode "
        End If
        If parWorkUserName <> Nothing Then
            ' A prefix match on the work-user number, falling back to the header when there is no
            ' sub-header row.
            SQL += " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) Like @parWorkUserName +'%' "
        End If
        If parPayName <> Nothing Then
            SQL += " And IsNull(IsNull(M2.acmPayName , M1.acmPayName), M.acmPayName ) Like @parPayName +'%' "
        End If
        If parCaseNo <> Nothing Then
            ' Case numbers come only from actMain2, so with this filter a row without an actMain2
            ' match is excluded.
            SQL += " And  M2.acmProdCaseNum Like @parCaseNo +'%' "
        End If
        If parMemo <> Nothing Then
            ' A contains match: the memo value is wrapped in '%' on both sides, and the memo falls
            ' back from the line to the sub-header to the header.
            SQL += " And IsNull(IsNull(MyDS.acvMemo, M1.acmMemo), M.acmMemo) Like '%' + @parMemo +'%'"
        End If

        ' Zero means no amount filter. The Double is concatenated into the text, so 1500 gives
        ' acvMoney=1500 Or acvAdjustMoney=1500, and a line matches on either amount.
        If parPayMoney <> 0 Then
            SQL += " And  (MyDS.acvMoney=" & parPayMoney & " Or MyDS.acvAdjustMoney=" & parPayMoney & " )  "
        End If
        ' Real group numbers sort first in descending order, while the made-up ones become '' and
        ' fall to the end; ties are then ordered by acpPassDate and word number, both descending.
        ' The ORDER BY must stay after every filter.
        SQL += " Order By (Case When Left( acpGroupNo,1)='_' Then '' Else acpGroupNo  End) Desc, MyDS.acpPassDate Desc, IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) Desc "
        Return SQL
    End Function

    ''' <summary>
    ''' Normalises the outlay and year arguments, opens a connection, runs the text from
    ''' GetDetailSql with one parameter for each placeholder it wrote, and returns the table. The
    ''' Finally closes the connection whether the query succeeds or throws.
    ''' </summary>
    Private Function GetPayDetailDT(Optional ByVal parAcmYear As Integer = 0 _
                                    , Optional ByVal parBDate As String = Nothing _
                                    , Optional ByVal parEDate As String = Nothing _
                                    , Optional ByVal parOulYear As Integer = 0 _
                                    , Optional ByVal parOulCode As String = Nothing _
                                    , Optional ByVal parPlanCode As String = Nothing _
                                    , Optional ByVal parAccKind As String = Nothing _
                                    , Optional ByVal parWorkDepCode As String = Nothing _
                                    , Optional ByVal parWorkUserName As String = Nothing _
                                    , Optional ByVal parBgtDepCode As String = Nothing _
                                    , Optional ByVal parBgtSource As String = Nothing _
                                    , Optional ByVal parBizCode As String = Nothing _
                                    , Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional ByVal parMemo As String = Nothing _
                                    , Optional ByVal parPayName As String = Nothing _
                                    , Optional ByVal parCaseNo As String = Nothing _
                                    , Optional ByVal parExchNo As String = Nothing _
                                    , Optional ByVal parExchNoState As String = Nothing _
                                    , Optional ByVal parGroupNo As String = Nothing _
                                    , Optional ByVal parPayMoney As Double = 0 _
                                    ) As DataTable
        ' A code of the form "year:code" sets both filters: "112:5101" gives parOulYear 112 and
        ' parOulCode "5101", replacing any OulYear from the query string. A colon at position 0 is
        ' not split, and a non-numeric year part makes CInt throw.
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = CInt(parOulCode.Split(":"c)(0))
                parOulCode = parOulCode.Split(":"c)(1)
            End If
        End If
        ' Years of 0 or below, including a missing AcmYear that Val turned into 0, fall back to
        ' ToolsFun.WebDateFun.GetWorkCYear.
        If parAcmYear <= 0 Then
            parAcmYear = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0)
        End If
        Dim payDT As DataTable
        Dim cn As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        cn.Open()
        Dim Cmd As New SqlClient.SqlCommand()
        Try
            Dim mySQL As String = Me.GetDetailSql(parAcmYear, parBDate, parEDate _
                                                   , parOulYear, parOulCode, parPlanCode _
                                                   , parAccKind, parWorkDepCode, parWorkUserName _
                                                   , parBgtDepCode, parBgtSource, parBizCode _
                                                   , parAcmWordNum, parMemo, parPayName _
                                                   , parCaseNo, parExchNo, parExchNoState _
                                                   , parGroupNo, parPayMoney)
            With Cmd
                .CommandType = CommandType.Text
                .Connection = cn
                .CommandText = mySQL
                ' Each parameter is added under the same test that made GetDetailSql or GetBaseSql
                ' write its placeholder. A placeholder without a matching parameter makes SQL
                ' Server reject the query. The dates are bound exactly as received, and parOulYear
                ' and parPayMoney need no parameter because they are already in the text.
                With .Parameters
                    If parBDate <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@SDate", parBDate))
                    End If
                    If parEDate <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@EDate", parEDate))
                    End If
                    If parExchNo <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@parExchNo", parExchNo))
                    End If
                    If parGroupNo <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@parGroupNo", parGroupNo))
                    End If
                    If parAcmWordNum <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@parAcmWordNum", parAcmWordNum))
                    End If
                    If parBgtDepCode <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@parBgtDepCode", parBgtDepCode))
                    End If
                    If parWorkDepCode <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@parWorkDepCode", parWorkDepCode))
                    End If
                    If parOulCode <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@parOulCode", parOulCode))
                    End If
                    If parPlanCode <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@parPlanCode", parPlanCode))
                    End If
                    If parAccKind <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@parAccKind", parAccKind))
                    End If
                    If parBgtSource <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@parBgtSource", parBgtSource))
                    End If
                    If parBizCode <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@parBizCode", parBizCode))
                    End If
                    If parWorkUserName <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@parWorkUserName", parWorkUserName))
                    End If
                    If parPayName <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@parPayName", parPayName))
                    End If
                    If parCaseNo <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@parCaseNo", parCaseNo))
                    End If
                    If parMemo <> Nothing Then
                        .Add(New SqlClient.SqlParameter("@parMemo", parMemo))
                    End If
                End With
            End With
            payDT = ToolsFun.MsDbFun.GetDbTable(Cmd, Nothing, Nothing, -1)
        Catch ex As Exception
            Throw ex
        Finally
            ' The command is disposed and the connection closed through ToolsFun.MsDbFun.CloseConn
            ' on both success and failure.
            Cmd.Dispose()
            ToolsFun.MsDbFun.CloseConn(cn)
        End Try
        Return payDT
    End Function

    ''' <summary>
    ''' Builds the same outer query as GetDetailSql directly into Cmd.CommandText, but binds the
    ''' outlay year and amount as parameters. Both dates are converted with
    ''' ToolsFun.WebDateFun.StrToDate before binding, and GetBaseSql still compares them as text.
    ''' </summary>
    Private Function GetPayDetailDT2(Optional ByVal parAcmYear As Integer = 0 _
                                    , Optional ByVal parBDate As String = Nothing _
                                    , Optional ByVal parEDate As String = Nothing _
                                    , Optional ByVal parOulYear As Integer = 0 _
                                    , Optional ByVal parOulCode As String = Nothing _
                                    , Optional ByVal parPlanCode As String = Nothing _
                                    , Optional ByVal parAccKind As String = Nothing _
                                    , Optional ByVal parWorkDepCode As String = Nothing _
                                    , Optional ByVal parWorkUserName As String = Nothing _
                                    , Optional ByVal parBgtDepCode As String = Nothing _
                                    , Optional ByVal parBgtSource As String = Nothing _
                                    , Optional ByVal parBizCode As String = Nothing _
                                    , Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional ByVal parMemo As String = Nothing _
                                    , Optional ByVal parPayName As String = Nothing _
                                    , Optional ByVal parCaseNo As String = Nothing _
                                    , Optional ByVal parExchNo As String = Nothing _
                                    , Optional ByVal parExchNoState As String = Nothing _
                                    , Optional ByVal parGroupNo As String = Nothing _
                                    , Optional ByVal parPayMoney As Double = 0 _
                                    ) As DataTable
        ' Uses the same "year:code" split and year fallback as GetPayDetailDT.
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = CInt(parOulCode.Split(":"c)(0))
                parOulCode = parOulCode.Split(":"c)(1)
            End If
        End If
        If parAcmYear <= 0 Then
            parAcmYear = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0)
        End If
        Dim payDT As DataTable
        Dim cn As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        cn.Open()
        Dim Cmd As New SqlClient.SqlCommand()
        With Cmd
            .CommandType = CommandType.Text
            .Connection = cn
            ' A new SqlCommand starts with an empty CommandText, so += builds the query from
            ' nothing.
            .CommandText += " Select "
            .CommandText += " IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) As acmWordNum, " '報帳號碼
            .CommandText += " DN.dptName as WorkDepName , PN.plnPlanName as PlanName , O.oulOutlayName as OulName " '服務單位,計畫名稱, 收支科目名
            .CommandText += " , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) as  acmWorkUnitNo  " '承辦單位,  取子者沒取到 取主檔
            .CommandText += " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) as  acmWorkUserNo  "  '承辦人
            .CommandText += " , IsNull(M1.acmMarkDate, M.acmMarkDate) as  acmMarkDate  "  '製票日

            .CommandText += " , MyDS.acvMoney, IsNull(IsNull(MyDS.acvMemo, M1.acmMemo), M.acmMemo) AS acvMemo  " ' 節日 摘要
            .CommandText = .CommandText & ", MyDS.acmYear , MyDS.acmNo, MyDS.acmNo1, MyDS.acmNo2, MyDS.acvNo, " &
                         " MyDS.acvNo1, " &
                         " MyDS.acvNo2, " &
                         " MyDS.acpPayYear, MyDS.acpPayNo, " &
                         " MyDS.acpPayNo1, " &
                         " MyDS.acvSubNo, " &
                         " MyDS.acvNo, " &
                         " MyDS.acvSubNo1  "
            .CommandText += " , (Case When MyDS.acpPayNo>0 and IsNull(MyDS.acpPayNo1,0)=0 Then MyDS.acvMoney Else 0 End) As 報支金額 "
            .CommandText += " , (Case When IsNull(MyDS.acpPayNo1,0)>0 Then MyDS.acvMoney Else 0 End) As 轉正金額, MyDS.acvAdjustMoney AS 繳回款   "
            .CommandText += " , MyDS.acvExchNo "  ' 關係匯款單號 
            .CommandText += " , MyDS.acvExchNo1, MyDS.acvAdjustMoney "  ' 註3,4 的轉正匯款單號,註4的繳回款
            .CommandText += ", (Case When Left( acpGroupNo,1)='_' Then '' Else acpGroupNo  End) As acpGroupNo " '團體代號
            .CommandText += " , MyDS.*  "
            .CommandText += " From ( "
            .CommandText += Me.GetBaseSql(parEDate, parBDate, parExchNo, parExchNoState, parGroupNo, parAcmYear, parAcmWordNum)
            .CommandText += " ) MyDS "
            .CommandText += " Left Join actMain M On MyDS.acmYear= M.acmYear And MyDS.acmNo=M.acmNo  "
            .CommandText += " Left Join actMain1 M1 On M1.acmYear = MyDS.acmYear And M1.acmNo=MyDS.acmNo And M1.acmNo1=MyDS.acmNo1 "
            .CommandText += " Left Join actMain2 M2 On M2.acmYear = MyDS.acmYear And M2.acmNo=MyDS.acmNo And M2.acmNo1=MyDS.acmNo1 And M2.acmNo2=MyDS.acmNo2 "
            .CommandText += " Left Join codPlanCode PN On PN.codCodeVer = MyDS.acvOutlayYear And PN.plnPlanCode = MyDS.acvPlanCode   "
            .CommandText += " Left Join codOutlayCode O On O.codCodeVer = MyDS.acvOutlayYear And O.oulOutlayCode = MyDS.acvOutlayCode   "
            .CommandText += " Left Join codDepartName DN On DN.dptCode = IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo), '')   "
            .CommandText += " Where 1=1    "
            ' The filters match GetDetailSql's, except that the outlay year uses @parOulYear
            ' instead of a value written into the text.
            If parBgtDepCode <> Nothing Then
                .CommandText += " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))=@parBgtDepCode "
            End If
            If parWorkDepCode <> Nothing Then
                .CommandText += " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode "
            End If

            If parOulCode <> Nothing Then
                .CommandText += " And MyDS.acvOutlayCode like @parOulCode +'%' "
            End If
            If parOulYear > 0 Then
                .CommandText += " And MyDS.acvOutlayYear =@parOulYear "
            End If
            If parPlanCode <> Nothing Then
                .CommandText += " And MyDS.acvPlanCode Like @parPlanCode + '%' "
            End If
            If parAccKind <> Nothing Then
                .CommandText += " And MyDS.acvAccKind =@parAccKind  "
            End If
            If parBgtSource <> Nothing Then
                .CommandText += " And MyDS.acvBgtSourceCode = @parBgtSource "
            End If
            If parBizCode <> Nothing Then
                .CommandText += " And MyDS.acvBizCode =@parBizCode "
            End If
            If parWorkUserName <> Nothing Then
                .CommandText += " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) Like @parWorkUserName +'%' "
            End If
            If parPayName <> Nothing Then
                .CommandText += " And IsNull(IsNull(M2.acmPayName , M1.acmPayName), M.acmPayName ) Like @parPayName +'%' "
            End If
            If parCaseNo <> Nothing Then
                .CommandText += " And  M2.acmProdCaseNum Like @parCaseNo +'%' "
            End If
            If parMemo <> Nothing Then
                .CommandText += " And IsNull(IsNull(MyDS.acvMemo, M1.acmMemo), M.acmMemo) Like '%' + @parMemo +'%'"
            End If

            ' The amount is bound as @parPayMoney and compared with acvMoney or acvAdjustMoney.
            If parPayMoney <> 0 Then
                .CommandText += " And  (MyDS.acvMoney=@parPayMoney Or MyDS.acvAdjustMoney=@parPayMoney )  "
            End If
            With .Parameters
                ' @parAcmYear and @AcmYear are added whatever filters are set, while the year
                ' itself is written into the base SQL as a number.
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@AcmYear", parAcmYear))
                If parBDate <> Nothing Then
                    ' StrToDate receives 1 for the start date and 31 for the end date, and the
                    ' converted strings replace the originals before binding.
                    parBDate = ToolsFun.WebDateFun.StrToDate(parBDate, 1)
                    .Add(New SqlClient.SqlParameter("@SDate", parBDate))
                End If
                If parEDate <> Nothing Then
                    parEDate = ToolsFun.WebDateFun.StrToDate(parEDate, 31)
                    .Add(New SqlClient.SqlParameter("@EDate", parEDate))
                End If
                If parOulYear > 0 Then
                    .Add(New SqlClient.SqlParameter("@parOulYear", parOulYear))
                End If
                If parOulCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parOulCode", parOulCode))
                End If
                If parBgtDepCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parBgtDepCode", parBgtDepCode))
                End If
                If parWorkDepCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parWorkDepCode", parWorkDepCode))
                End If
                If parExchNo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parExchNo", parExchNo))
                End If
                If parPlanCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parPlanCode", parPlanCode))
                End If
                If parAccKind <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parAccKind", parAccKind))
                End If
                If parWorkUserName <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parWorkUserName", parWorkUserName))
                End If
                If parBgtSource <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parBgtSource", parBgtSource))
                End If
                If parBizCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parBizCode", parBizCode))
                End If
                If parAcmWordNum <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parAcmWordNum", parAcmWordNum))
                End If

                If parPayName <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parPayName", parPayName))
                End If
                If parCaseNo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parCaseNo", parCaseNo))
                End If
                If parMemo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parMemo", parMemo))
                End If
                If parGroupNo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parGroupNo", parGroupNo))
                End If
                If parPayMoney <> 0 Then
                    .Add(New SqlClient.SqlParameter("@parPayMoney", parPayMoney))
                End If
            End With

            ' The ORDER BY is appended last, after every WHERE condition; it sorts by group
            ' number, then acpMarkDate and word number, all descending.
            .CommandText += " Order By acpGroupNo Desc, MyDS.acpMarkDate Desc , IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) Desc "
        End With
        Try
            payDT = ToolsFun.MsDbFun.GetDbTable(Cmd, Nothing, Nothing, -1)
        Catch ex As Exception
            Throw ex
        Finally
            Cmd.Dispose()
            ToolsFun.MsDbFun.CloseConn(cn)
        End Try
        Return payDT
    End Function
    ''' <summary>
    ''' Builds a similar listing on top of DB.LSBAct.DAT.ReportFun.GetPayDetailSQL instead of
    ''' GetBaseSql. It then joins actPayVisa, actPayVisa1, actPay and actPay1 back to each row to
    ''' read exchange and group numbers. A row counts as first-level when acpPayNo1 is 0 or NULL,
    ''' and as second-level otherwise.
    ''' </summary>
    Private Function GetPayDetailDT1(Optional ByVal parAcmYear As Integer = 0 _
                                    , Optional ByVal parBDate As String = Nothing _
                                    , Optional ByVal parEDate As String = Nothing _
                                    , Optional ByVal parOulYear As Integer = 0 _
                                    , Optional ByVal parOulCode As String = Nothing _
                                    , Optional ByVal parPlanCode As String = Nothing _
                                    , Optional ByVal parAccKind As String = Nothing _
                                    , Optional ByVal parWorkDepCode As String = Nothing _
                                    , Optional ByVal parWorkUserName As String = Nothing _
                                    , Optional ByVal parBgtDepCode As String = Nothing _
                                    , Optional ByVal parBgtSource As String = Nothing _
                                    , Optional ByVal parBizCode As String = Nothing _
                                    , Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional ByVal parMemo As String = Nothing _
                                    , Optional ByVal parPayName As String = Nothing _
                                    , Optional ByVal parCaseNo As String = Nothing _
                                    , Optional ByVal parExchNo As String = Nothing _
                                    , Optional ByVal parExchNoState As String = Nothing _
                                    , Optional ByVal parGroupNo As String = Nothing _
                                    , Optional ByVal parPayMoney As Double = 0 _
                                    ) As DataTable
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = CInt(parOulCode.Split(":"c)(0))
                parOulCode = parOulCode.Split(":"c)(1)
            End If
        End If
        If parAcmYear <= 0 Then
            parAcmYear = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0)
        End If
        Dim payDT As DataTable
        Dim cn As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        cn.Open()
        Dim Cmd As New SqlClient.SqlCommand()
        With Cmd
            .CommandType = CommandType.Text
            .Connection = cn
            .CommandText += " Select "
            .CommandText += " M.acmWordNum,  DN.dptName as WorkDepName , PN.plnPlanName as PlanName , O.oulOutlayName as OulName " '服務單位,計畫名稱, 收支科目名
            .CommandText += " , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) as  acmWorkUnitNo  " '承辦單位,  取子者沒取到 取主檔
            .CommandText += " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) as  acmWorkUserNo  "  '承辦人
            .CommandText += " , IsNull(M1.acmMarkDate, M.acmMarkDate) as  acmMarkDate  "  '製票日

            .CommandText += " , MyDS.acvMoney, IsNull(IsNull(MyDS.acvMemo, M1.acmMemo), M.acmMemo) AS acvMemo  " ' 節日 摘要
            .CommandText = .CommandText & ", MyDS.acmYear , MyDS.acmNo, MyDS.acmNo1, MyDS.acmNo2, MyDS.acvNo, " &
                         " MyDS.acvNo1, " &
                         " MyDS.acvNo2, " &
                         " MyDS.acpPayYear, MyDS.acpPayNo, " &
                         " MyDS.acpPayNo1, " &
                         " MyDS.acvSubNo, " &
                         " MyDS.acvNo, " &
                         " MyDS.acvSubNo1  "
            ' PVMoney and PV1Money come from the inner report query and appear as 報支金額 and 轉正金額.
            ' 繳回款 counts only when acvMoney_Kind is 12 and the header year equals acpPayYear.
            .CommandText += " , PVMoney As 報支金額 "
            .CommandText += " , PV1Money As 轉正金額 "
            .CommandText += " , (CASE WHEN MyDS.acvMoney_Kind=12 AND M.acmYear=MyDS.acpPayYear THEN MyDS.acvAdjustMoney ELSE 0 END) AS 繳回款 "
            ' Rows with acpPayNo1 0 or NULL read their exchange and group numbers from the
            ' actPayVisa and actPay joins, and all other rows from actPayVisa1 and actPay1; a NULL
            ' group number becomes ''.
            .CommandText += " , (Case When IsNull(MyDS.acpPayNo1,0) = 0  Then MyPV.acvExchNo Else MyPV1.acvExchNo End ) As acvExchNo "  ' 關係匯款單號 
            .CommandText += " , MyPV1.acvExchNo1, MyPV1.acvAdjustMoney  " &
                            ", ( Case When IsNull(MyDS.acpPayNo1,0) = 0 " &
                            " Then ISNULL(MyP.acpGroupNo,'') " &
                            " Else ISNULL(MyP1.acpGroupNo,'') " &
                            " End ) AS acpGroupNo "  ' 註3,4 的轉正匯款單號,註4的繳回款

            .CommandText += " , MyDS.*  "
            .CommandText += " From ( "

            Dim parGBAFlag As Integer = 3 ' 未依科目類別區分，連GBAActKind也取到  0=全部不分是否GBAActKind, 1=只取ActKind、2=只取GBAActKind、3=連GBAActKind也取到(但已分科目類別，如1:取出ActKind之資料並以本部科目類別分資料來取、2:取出GBAActKind(本部)之資料時)
            Dim parGBAActKind As Integer = 5 ' No. 1:公務機關、醫院 2:國營事業 3:學校 4:財團法人 5:全部

            ' The GBA flag and kind set just above are passed with the date range (end date first)
            ' and the year, and the remaining arguments are fixed.
            .CommandText += DB.LSBAct.DAT.ReportFun.GetPayDetailSQL(parEDate, parBDate, parGBAFlag, parAcmYear,
                    True, True, True, True, True, Nothing, parGBAActKind, Nothing,
                    Nothing, Nothing, Nothing, Nothing, Nothing)
            .CommandText += " ) MyDS "


            .CommandText += " Left Join actMain M On MyDS.acmYear= M.acmYear And MyDS.acmNo=M.acmNo  "
            .CommandText += " Left Join actMain1 M1 On M1.acmYear = MyDS.acmYear And M1.acmNo=MyDS.acmNo And M1.acmNo1=MyDS.acmNo1 "
            .CommandText += " Left Join actMain2 M2 On M2.acmYear = MyDS.acmYear And M2.acmNo=MyDS.acmNo And M2.acmNo1=MyDS.acmNo1 And M2.acmNo2=MyDS.acmNo2 "
            .CommandText += " Left Join codPlanCode PN On PN.codCodeVer = MyDS.acvOutlayYear And PN.plnPlanCode = MyDS.acvPlanCode   "
            .CommandText += " Left Join codOutlayCode O On O.codCodeVer = MyDS.acvOutlayYear And O.oulOutlayCode = MyDS.acvOutlayCode   "
            .CommandText += " Left Join codDepartName DN On DN.dptCode = IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo), '')   "
            ' IsNull(...,0) turns a NULL inner key into 0 before matching. The last condition lets
            ' this join find a row only for first-level rows.
            .CommandText += " Left Join actPayVisa MyPV On MyPV.acmYear   = MyDS.acmYear " &
                            " And MyPV.acmNo      = IsNull(MyDS.acmNo, 0) " &
                            " And MyPV.acmNo1     = IsNull(MyDS.acmNo1, 0) " &
                            " And MyPV.acmNo2     = IsNull(MyDS.acmNo2, 0) " &
                            " And MyPV.acvNo      = IsNull(MyDS.acvNo, 0) " &
                            " And MyPV.acvNo1     = IsNull(MyDS.acvNo1, 0) " &
                            " And MyPV.acvNo2     = IsNull(MyDS.acvNo2, 0) " &
                            " And MyPV.acpPayYear = IsNull(MyDS.acpPayYear, 0) " &
                            " And MyPV.acpPayNo   = IsNull(MyDS.acpPayNo, 0) " &
                            " And MyPV.acvSubNo   = IsNull(MyDS.acvSubNo, 0) " &
                            " And IsNull(MyDS.acpPayNo1,0) = 0 "
            .CommandText += " Left Join actPayVisa1 MyPV1 On MyPV1.acmYear       = MyDS.acmYear " &
                            " And MyPV1.acmNo      = IsNull(MyDS.acmNo, 0) " &
                            " And MyPV1.acmNo1     = IsNull(MyDS.acmNo1, 0) " &
                            " And MyPV1.acmNo2     = IsNull(MyDS.acmNo2, 0) " &
                            " And MyPV1.acvNo      = IsNull(MyDS.acvNo, 0) " &
                            " And MyPV1.acvNo1     = IsNull(MyDS.acvNo1, 0) " &
                            " And MyPV1.acvNo2     = IsNull(MyDS.acvNo2, 0) " &
                            " And MyPV1.acpPayYear = IsNull(MyDS.acpPayYear, 0) " &
                            " And MyPV1.acpPayNo   = IsNull(MyDS.acpPayNo, 0) " &
                        " And MyPV1.acvSubNo   = IsNull(MyDS.acvSubNo, 0) " &
                        " And MyPV1.acpPayNo1  = IsNull(MyDS.acpPayNo1, 0) " &
                        " And MyPV1.acvSubNo1  = IsNull(MyDS.acvSubNo1, 0) "
            ' actPay is joined only for first-level rows, by the same rule as MyPV, while actPay1
            ' also matches on acpPayNo1.
            .CommandText += " Left Join actPay MyP On MyP.acmYear       = MyDS.acmYear " &
                            " And MyP.acmNo      = IsNull(MyDS.acmNo, 0) " &
                            " And MyP.acpPayYear = IsNull(MyDS.acpPayYear, 0) " &
                            " And MyP.acpPayNo   = IsNull(MyDS.acpPayNo, 0) " &
                            " And IsNull(MyDS.acpPayNo1,0) = 0  "
            .CommandText += " Left Join actPay1 MyP1 On MyP1.acmYear       = MyDS.acmYear " &
                            " And MyP1.acmNo      = IsNull(MyDS.acmNo, 0) " &
                            " And MyP1.acpPayYear = IsNull(MyDS.acpPayYear, 0) " &
                            " And MyP1.acpPayNo   = IsNull(MyDS.acpPayNo, 0) " &
                            " And MyP1.acpPayNo1  = IsNull(MyDS.acpPayNo1, 0) "
            ' Only rows of the given year with acvMoney_ResFlag '1' and acvMoney_Kind above 10 are
            ' listed.
            .CommandText += " Where MyDS.acmYear=@parAcmYear " &
                            " And acvMoney_ResFlag='1' " &
                            " And acvMoney_Kind>10 "           '只取報支、轉正來報表
            If parBgtDepCode <> Nothing Then
                .CommandText += " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))=@parBgtDepCode "
            End If
            If parWorkDepCode <> Nothing Then
                .CommandText += " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode "
            End If

            If parOulCode <> Nothing Then
                .CommandText += " And MyDS.acvOutlayCode like @parOulCode +'%' "
            End If
            If parOulYear > 0 Then
                .CommandText += " And MyDS.acvOutlayYear =@parOulYear "
            End If
            If parPlanCode <> Nothing Then
                .CommandText += " And MyDS.acvPlanCode Like @parPlanCode + '%' "
            End If
            If parAccKind <> Nothing Then
                .CommandText += " And MyDS.acvAccKind =@parAccKind  "
            End If
            If parWorkUserName <> Nothing Then
                .CommandText += " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) Like @parWorkUserName +'%' "
            End If
            If parBgtSource <> Nothing Then
                .CommandText += " And MyDS.acvBgtSourceCode = @parBgtSource "
            End If
            If parBizCode <> Nothing Then
                .CommandText += " And MyDS.acvBizCode =@parBizCode "
            End If
            ' The word-number filter compares M.acmWordNum alone, the same column this method
            ' shows and sorts by.
            If parAcmWordNum <> Nothing Then
                .CommandText += " And M.acmWordNum =@parAcmWordNum "
            End If

            If parPayName <> Nothing Then
                .CommandText += " And IsNull(IsNull(M2.acmPayName , M1.acmPayName), M.acmPayName ) Like @parPayName +'%' "
            End If
            If parCaseNo <> Nothing Then
                .CommandText += " And  M2.acmProdCaseNum Like @parCaseNo +'%' "
            End If
            ' The memo search falls back through five sources: the line memo, actPay1, actPay,
            ' actMain1 and actMain.
            If parMemo <> Nothing Then
                .CommandText += " And IsNull(IsNull(IsNull(IsNull(MyDS.acvMemo, MyP1.acpMemo), MyP.acpMemo), M1.acmMemo), M.acmMemo) Like '%' + @parMemo +'%'"
            End If
            ' Only positive amounts filter here, compared with PVMoney or PV1Money.
            If parPayMoney > 0 Then
                .CommandText += " And  (PVMoney=@parPayMoney Or PV1Money=@parPayMoney )  "
            End If
            ' The group number is taken from actPay1 first, then actPay.
            If parGroupNo <> Nothing Then
                .CommandText += " And IsNull(MyP1.acpGroupNo, MyP.acpGroupNo) = @parGroupNo "
            End If
            ' The exchange number may match the first-level acvExchNo or either second-level
            ' column.
            If parExchNo <> Nothing Then
                .CommandText += " And ( MyPV.acvExchNo =@parExchNo Or MyPV1.acvExchNo =@parExchNo Or MyPV1.acvExchNo1 =@parExchNo )"
            Else
                If parExchNoState = "2" Then
                    .CommandText += " And ( MyPV.acvExchNo Like '_%' Or MyPV1.acvExchNo  Like '_%' Or MyPV1.acvExchNo1  Like '_%' )"
                ElseIf parExchNoState = "1" Then
                    ' State "1" keeps a row when its actPayVisa exchange number is NULL or empty,
                    ' or when an actPayVisa1 row was found (acmYear above 0) and either of its two
                    ' exchange numbers is empty.
                    .CommandText += " And ( IsNull(MyPV.acvExchNo,'') Not Like '_%' Or" &
                                    " (  IsNull(MyPV1.acmYear,0)>0  And ( IsNull(MyPV1.acvExchNo,'') Not Like '_%' Or IsNull(MyPV1.acvExchNo1,'')  Not Like '_%' )) )  "
                End If
            End If

            With .Parameters
                ' @parAcmYear feeds the WHERE clause on MyDS.acmYear, and the dates are bound
                ' exactly as received.
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@AcmYear", parAcmYear))
                If parBDate <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@SDate", parBDate))
                End If
                If parEDate <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@EDate", parEDate))
                End If
                If parOulYear > 0 Then
                    .Add(New SqlClient.SqlParameter("@parOulYear", parOulYear))
                End If
                If parOulCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parOulCode", parOulCode))
                End If
                If parBgtDepCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parBgtDepCode", parBgtDepCode))
                End If
                If parWorkDepCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parWorkDepCode", parWorkDepCode))
                End If
                If parExchNo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parExchNo", parExchNo))
                End If
                If parPlanCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parPlanCode", parPlanCode))
                End If
                If parAccKind <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parAccKind", parAccKind))
                End If
                If parWorkUserName <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parWorkUserName", parWorkUserName))
                End If
                If parBgtSource <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parBgtSource", parBgtSource))
                End If
                If parBizCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parBizCode", parBizCode))
                End If
                If parAcmWordNum <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parAcmWordNum", parAcmWordNum))
                End If

                If parPayName <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parPayName", parPayName))
                End If
                If parCaseNo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parCaseNo", parCaseNo))
                End If
                If parMemo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parMemo", parMemo))
                End If
                If parGroupNo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parGroupNo", parGroupNo))
                End If
                If parPayMoney > 0 Then
                    .Add(New SqlClient.SqlParameter("@parPayMoney", parPayMoney))
                End If

            End With

            ' Sorts by the group-number alias, then by M.acmWordNum, both descending.
            .CommandText += " Order By acpGroupNo Desc, " &
                            " M.acmWordNum Desc "
        End With
        ' There is no Catch here: an exception passes to the caller after the Finally disposes the
        ' command and closes the connection.
        Try
            payDT = ToolsFun.MsDbFun.GetDbTable(Cmd, Nothing, Nothing, -1)
        Finally
            Cmd.Dispose()
            ToolsFun.MsDbFun.CloseConn(cn)
        End Try
        Return payDT
    End Function

    '===============================================================================
    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' For data rows only (header, footer and pager rows are skipped), the text of cell 1 is
    ''' HTML-encoded and then replaced with the result of DB.Base.BIZ.BaseBiz.WDateToCDate. The cell
    ''' index is fixed, so reordering the grid's columns changes which value gets converted.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.Item _
          Or e.Item.ItemType = ListItemType.SelectedItem _
          Or e.Item.ItemType = ListItemType.AlternatingItem _
          Or e.Item.ItemType = ListItemType.EditItem Then
            e.Item.Cells(1).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(Server.HtmlEncode(e.Item.Cells(1).Text))
        End If
    End Sub

    ''' <summary>
    ''' Reloads from the query string on every page change, and the total labels are not
    ''' recomputed because this is a postback. If fewer rows come back than before, the index is
    ''' pulled back to the last page, or to the first when none are left. For example, 45 rows at
    ''' PageSize 20 give 45 \ 20 = 2 pages plus 1 for the remainder of 5, so 3 pages, and index 3
    ''' becomes 2.
    ''' </summary>
    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        Me.DataGrid1.CurrentPageIndex = e.NewPageIndex
        ' LoadDataSet runs with its default page index of -1. The table holds every matching row,
        ' and the grid shows only the page at CurrentPageIndex.
        Dim DT As DataTable = LoadDataSet()
        Dim pages As Integer = DT.Rows.Count \ DataGrid1.PageSize
        If DT.Rows.Count Mod DataGrid1.PageSize > 0 Then
            pages += 1
        End If
        If e.NewPageIndex > pages - 1 Then
            DataGrid1.CurrentPageIndex = Math.Max(pages - 1, 0)
        End If
        Me.DataGrid1.DataSource = DT
        Me.DataGrid1.DataBind()
    End Sub

    ''' <summary>
    ''' Writes one grid row's exchange numbers back to its visa line, using the command and
    ''' transaction passed in. The table is chosen by the two second-level numbers: when
    ''' parAcpPayNo1 and parAcvSubNo1 are both above 0, it updates actPayVisa1 and also sets
    ''' acvWExchNo1; otherwise it updates actPayVisa and sets only acvWExchNo. For example, 2 and 1
    ''' select actPayVisa1, while 2 and 0 select actPayVisa and leave parAccNo1 out.
    ''' </summary>
    Private Sub UpdatePayActVisa(ByVal parSqlCm As SqlClient.SqlCommand _
                                      , parAccNo As String _
        , ByVal parTableName As String _
                                      , ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo As Integer, ByVal parAcvNo1 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvSubNo As Integer, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcvSubNo1 As Integer = 0 _
                                , Optional ByVal parAccNo1 As String = Nothing)
        'actPayVisa
        With parSqlCm
            ' The same command object is reused for every changed row, so the previous row's
            ' parameters are removed first; adding @parAccNo a second time would make the
            ' statement fail.
            If .Parameters.Count > 0 Then
                .Parameters.Clear()
            End If
            .CommandText = " Update " & IIf(parAcpPayNo1 > 0 And parAcvSubNo1 > 0, "actPayVisa1", "actPayVisa") & " Set  acvWExchNo = @parAccNo "
            ' An empty exchange number is stored as NULL (see @parAccNo below) and also clears
            ' acvWTranID.
            If parAccNo = "" Then
                .CommandText += " , acvWTranID = Null "
            End If
            If parAcpPayNo1 > 0 AndAlso parAcvSubNo1 > 0 Then
                .CommandText += " , acvWExchNo1= @parAccNo1 "
                If parAccNo1 = "" Then
                    .CommandText += " , acvWTranID1 = Null "
                End If
            End If
            ' The WHERE clause matches the ten key values read from the grid row, and second-level
            ' lines add acpPayNo1 and acvSubNo1.
            .CommandText += " Where acmYear    = @parAcmYear " &
                            " And acmNo      = @parAcmNo " &
                            " And acmNo1     = @parAcmNo1 " &
                            " And acmNo2     = @parAcmNo2 " &
                            " And acvNo      = @parAcvNo " &
                            " And acvNo1     = @parAcvNo1 " &
                            " And acvNo2     = @parAcvNo2 " &
                            " And acpPayYear = @parAcpPayYear " &
                            " And acpPayNo   = @parAcpPayNo " &
                            " And acvSubNo   = @parAcvSubNo "
            If parAcpPayNo1 > 0 AndAlso parAcvSubNo1 > 0 Then
                .CommandText += " And acpPayNo1  = @paracpPayNo1" &
                               " And acvSubNo1  = @parAcvSubNo1 "
            End If

            With .Parameters
                ' IIf evaluates both branches, which does no harm here because both are plain
                ' values. An empty string is sent as DBNull.Value, so the column becomes NULL
                ' rather than ''.
                .Add(New SqlClient.SqlParameter("@parAccNo", IIf(parAccNo = "", DBNull.Value, parAccNo)))
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlClient.SqlParameter("@parAcmNo2", parAcmNo2))
                .Add(New SqlClient.SqlParameter("@parAcvNo", parAcvNo))
                .Add(New SqlClient.SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlClient.SqlParameter("@parAcvNo2", parAcvNo2))
                .Add(New SqlClient.SqlParameter("@parAcpPayYear", parAcpPayYear))
                .Add(New SqlClient.SqlParameter("@parAcpPayNo", parAcpPayNo))
                .Add(New SqlClient.SqlParameter("@parAcvSubNo", parAcvSubNo))
                If parAcpPayNo1 > 0 AndAlso parAcvSubNo1 > 0 Then
                    .Add(New SqlClient.SqlParameter("@parAcpPayNo1", parAcpPayNo1))
                    .Add(New SqlClient.SqlParameter("@parAcvSubNo1", parAcvSubNo1))
                    .Add(New SqlClient.SqlParameter("@parAccNo1", parAccNo1))
                End If
            End With
            ' GetDbVal runs the UPDATE on the shared command, which already carries the caller's
            ' connection and transaction.
            ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
        End With

    End Sub
    ''' <summary>
    ''' Saves every edited exchange number in one transaction. A row is written when the trimmed
    ''' Text of TBdgAccNo or TBdgOffSetAccNo differs from its trimmed ToolTip. Any failure rolls
    ''' back all rows written in this click and shows the exception message instead.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim cn As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        cn.Open()
        Dim Cmd As SqlClient.SqlCommand
        Cmd = cn.CreateCommand
        Cmd.CommandType = CommandType.Text
        ' SqlClient requires a command on a connection with an open local transaction to have that
        ' transaction set, so Cmd is given tran before any row is written.
        Dim tran As SqlClient.SqlTransaction = cn.BeginTransaction
        Cmd.Connection = cn
        Cmd.Transaction = tran
        Try
            Dim I As Integer
            With Me.DataGrid1
                For I = 0 To .Items.Count - 1

                    ' Both sides are trimmed, so changing only leading or trailing spaces does not
                    ' mark the row as edited.
                    If Trim(CType(.Items(I).FindControl("TBdgAccNo"), TextBox).ToolTip) <> Trim(CType(.Items(I).FindControl("TBdgAccNo"), TextBox).Text) OrElse
                        Trim(CType(.Items(I).FindControl("TBdgOffSetAccNo"), TextBox).ToolTip) <> Trim(CType(.Items(I).FindControl("TBdgOffSetAccNo"), TextBox).Text) Then

                        ' Key values are read by fixed cell index. Cell 2 is the year, and cells
                        ' 14 to 24 are acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear,
                        ' acpPayNo, acvSubNo, acpPayNo1 and acvSubNo1, in UpdatePayActVisa's
                        ' parameter order. Val turns blank or non-numeric cell text into 0, so a
                        ' row whose cell 23 or 24 gives 0 is written to actPayVisa.
                        UpdatePayActVisa(Cmd, CType(.Items(I).FindControl("TBdgAccNo"), TextBox).Text, "actPayVisa" _
                                      , Val(.Items(I).Cells(2).Text) _
                                      , Val(.Items(I).Cells(14).Text) _
                                      , Val(.Items(I).Cells(15).Text) _
                                      , Val(.Items(I).Cells(16).Text) _
                                      , Val(.Items(I).Cells(17).Text) _
                                      , Val(.Items(I).Cells(18).Text) _
                                      , Val(.Items(I).Cells(19).Text) _
                                      , Val(.Items(I).Cells(20).Text) _
                                      , Val(.Items(I).Cells(21).Text) _
                                      , Val(.Items(I).Cells(22).Text) _
                                      , Val(.Items(I).Cells(23).Text) _
                                      , Val(.Items(I).Cells(24).Text) _
                                      , CType(.Items(I).FindControl("TBdgOffSetAccNo"), TextBox).Text)
                    End If
                Next
            End With
            ' The success message is reached only when the loop finishes without an exception, and
            ' Commit then applies all row updates together.
            ToolsFun.WebMsgFun.Show("更新成功。")
            tran.Commit()
        Catch ex As Exception
            ' Rollback undoes every row updated in this click, not just the one that failed.
            tran.Rollback()
            ToolsFun.WebMsgFun.Show(ex.Message)
        Finally
            Cmd.Dispose()
            tran.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    Private Sub GetGroupNoPayMoney(ByVal parSqlCm As SqlClient.SqlCommand, ByVal parGroupNo As String _
                                         , Optional ByVal parCn As SqlClient.SqlConnection = Nothing)
        Dim mySQL As String = ""
        mySQL += "  Select Sum(acvMoney) As PayTotalMoney From actPayVisa PVD " & vbCrLf &
                 " Join actPay PD On PD.acmYear=PVD.acmYear And PD.acmNo=PVD.acmNo " & vbCrLf &
                 " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo =PVD.acpPayNo " &
                        " Where  " &
                        " IsNull( PD.acpGroupNo,'') = @parGroupNo   "

    End Sub
    Private Sub GetGroupNoOffSetMoney(ByVal parSqlCm As SqlClient.SqlCommand, ByVal parGroupNo As String _
                                         , Optional ByVal parCn As SqlClient.SqlConnection = Nothing)
        Dim mySQL As String = ""
        mySQL += ", ( Select Sum(acvMoney) From actPayVisa PVD " & vbCrLf &
                 " Join actPay PD On PD.acmYear=PVD.acmYear And PD.acmNo=PVD.acmNo " & vbCrLf &
                 " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo =PVD.acpPayNo " &
                        " Where  " &
                        " IsNull( PD.acpGroupNo,'') = @parGroupNo ) As PayTotalMoney "
        mySQL += ", ( Select Sum(acvMoney) From actPayVisa1 PVD1 " & vbCrLf &
                 " Join actPay PD1 On PD1.acmYear=PVD1.acmYear And PD1.acmNo=PVD1.acmNo " & vbCrLf &
                 " And PD1.acpPayYear=PVD1.acpPayYear And PD1.acpPayNo =PVD1.acpPayNo " &
                        " Where  " &
                        " IsNull( PD1.acpGroupNo,'') = @parGroupNo ) As OffsetTotalMoney "
        mySQL += ", ( Select Sum(acvAdjustMoney) From actPayVisa1 PVD1 " & vbCrLf &
                 " Join actPay PD1 On PD1.acmYear=PVD1.acmYear And PD1.acmNo=PVD1.acmNo " & vbCrLf &
                 " And PD1.acpPayYear=PVD1.acpPayYear And PD1.acpPayNo =PVD1.acpPayNo " &
                        " Where  " &
                        " IsNull( PD1.acpGroupNo,'') = @parGroupNo ) As PayBackTotalMoney "


    End Sub

    Private Sub GetGroupNoPayBackMoney(ByVal parSqlCm As SqlClient.SqlCommand, ByVal parGroupNo As String _
                                         , Optional ByVal parCn As SqlClient.SqlConnection = Nothing)
        Dim mySQL As String = ""
        mySQL += ", ( Select Sum(acvMoney) From actPayVisa PVD " & vbCrLf &
                 " Join actPay PD On PD.acmYear=PVD.acmYear And PD.acmNo=PVD.acmNo " & vbCrLf &
                 " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo =PVD.acpPayNo " &
                        " Where  " &
                        " IsNull( PD.acpGroupNo,'') = @parGroupNo ) As PayTotalMoney "
        mySQL += ", ( Select Sum(acvMoney) From actPayVisa1 PVD1 " & vbCrLf &
                 " Join actPay PD1 On PD1.acmYear=PVD1.acmYear And PD1.acmNo=PVD1.acmNo " & vbCrLf &
                 " And PD1.acpPayYear=PVD1.acpPayYear And PD1.acpPayNo =PVD1.acpPayNo " &
                        " Where  " &
                        " IsNull( PD1.acpGroupNo,'') = @parGroupNo ) As OffsetTotalMoney "
        mySQL += ", ( Select Sum(acvAdjustMoney) From actPayVisa1 PVD1 " & vbCrLf &
                 " Join actPay PD1 On PD1.acmYear=PVD1.acmYear And PD1.acmNo=PVD1.acmNo " & vbCrLf &
                 " And PD1.acpPayYear=PVD1.acpPayYear And PD1.acpPayNo =PVD1.acpPayNo " &
                        " Where  " &
                        " IsNull( PD1.acpGroupNo,'') = @parGroupNo ) As PayBackTotalMoney "


    End Sub
    ''' <summary>
    ''' Returns the GetBaseSql rows alone, without the outer joins or the GetDetailSql filters. Only
    ''' the filters GetBaseSql handles apply: dates, exchange number and state, group number and
    ''' word number. The dates are converted with ToolsFun.WebDateFun.StrToDate as in
    ''' GetPayDetailDT2.
    ''' </summary>
    Private Function GetPayDetailDT11(Optional ByVal parAcmYear As Integer = 0 _
                                    , Optional ByVal parBDate As String = Nothing _
                                    , Optional ByVal parEDate As String = Nothing _
                                    , Optional ByVal parOulYear As Integer = 0 _
                                    , Optional ByVal parOulCode As String = Nothing _
                                    , Optional ByVal parPlanCode As String = Nothing _
                                    , Optional ByVal parAccKind As String = Nothing _
                                    , Optional ByVal parWorkDepCode As String = Nothing _
                                    , Optional ByVal parWorkUserName As String = Nothing _
                                    , Optional ByVal parBgtDepCode As String = Nothing _
                                    , Optional ByVal parBgtSource As String = Nothing _
                                    , Optional ByVal parBizCode As String = Nothing _
                                    , Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional ByVal parMemo As String = Nothing _
                                    , Optional ByVal parPayName As String = Nothing _
                                    , Optional ByVal parCaseNo As String = Nothing _
                                    , Optional ByVal parExchNo As String = Nothing _
                                    , Optional ByVal parExchNoState As String = Nothing _
                                    , Optional ByVal parGroupNo As String = Nothing _
                                    , Optional ByVal parPayMoney As Double = 0 _
                                    ) As DataTable
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = CInt(parOulCode.Split(":"c)(0))
                parOulCode = parOulCode.Split(":"c)(1)
            End If
        End If
        ' Years of 0 or below fall back to ToolsFun.WebDateFun.GetWorkCYear, as in the other
        ' listing methods.
        If parAcmYear <= 0 Then
            parAcmYear = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0)
        End If
        Dim payDT As DataTable
        Dim cn As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        cn.Open()
        Dim Cmd As New SqlClient.SqlCommand()
        With Cmd
            .CommandType = CommandType.Text
            .Connection = cn
            .CommandText += " Select "
            .CommandText += "  MyDS.*  "
            .CommandText += " From ( "
            .CommandText += Me.GetBaseSql(parEDate, parBDate, parExchNo, parExchNoState, parGroupNo, parAcmYear, parAcmWordNum)
            .CommandText += " ) MyDS "

            .CommandText += " Where 1=1    "
            ' Parameters are added only for the placeholders GetBaseSql writes, plus the two year
            ' parameters.
            With .Parameters
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@AcmYear", parAcmYear))
                If parBDate <> Nothing Then
                    parBDate = ToolsFun.WebDateFun.StrToDate(parBDate, 1)
                    .Add(New SqlClient.SqlParameter("@SDate", parBDate))
                End If
                If parEDate <> Nothing Then
                    parEDate = ToolsFun.WebDateFun.StrToDate(parEDate, 31)
                    .Add(New SqlClient.SqlParameter("@EDate", parEDate))
                End If
                If parAcmWordNum <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parAcmWordNum", parAcmWordNum))
                End If
                If parExchNo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parExchNo", parExchNo))
                End If
                If parGroupNo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parGroupNo", parGroupNo))
                End If
            End With
        End With
        ' The Finally disposes the command and closes the connection whether or not the query
        ' throws.
        Try
            payDT = ToolsFun.MsDbFun.GetDbTable(Cmd, Nothing, Nothing, -1)
        Catch ex As Exception
            Throw ex
        Finally
            Cmd.Dispose()
            ToolsFun.MsDbFun.CloseConn(cn)
        End Try
        Return payDT
    End Function
End Class
