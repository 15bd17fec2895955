Imports DB.BasicData.DAT    '----每頁上方必備
Imports DB.SystemData.DAT
Imports DB.IxreVio.DAT
Imports DB.Base.BIZ
Imports ToolsFun.MsDbFun
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI.WebControls
Imports ToolsFun.WebMsgFun
Imports ToolsFun.GlobalSageFun
Imports ToolsFun.GlobalVarsFun
Imports ToolsFun.StrFun
Imports ToolsFun.NumFun
Imports ToolsFun.WebDateFun

Partial Class FrmVoucher
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request, but only the first request loads data. LoadDataSet reads every filter
    ''' from the query string, so the URL alone decides which lines are listed. The same call fills
    ''' the three total labels when GroupNo is present, because GetDataDT checks IsPostBack itself.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The grid is bound only on the first load. Postbacks do not rebind here, so BtnSave works
        ' on the grid items as restored for the postback.
        If IsPostBack = False Then
            ' The whole result set is fetched, not one page. The DataGrid picks the rows of
            ' CurrentPageIndex out of it, which is 0 on a first load.
            DataGrid1.DataSource = LoadDataSet()
            ' DataBind raises ItemDataBound once for each row it creates, and that handler
            ' rewrites the text of cell 1 in every data row.
            DataGrid1.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Passes every filter straight to GetPayDetailDT and returns its table unchanged. On the first
    ''' request with a group number, it also sums three amount columns of that same table into the
    ''' labels, so the totals always describe exactly the rows the grid receives.
    ''' </summary>
    Private Function GetDataDT(Optional parAcmYear As Integer = 0, Optional parBDate As String = Nothing, Optional parEDate As String = Nothing,
                                Optional parOulYear As Integer = 0, Optional parOulCode As String = Nothing,
                                Optional parPlanCode As String = Nothing, Optional parAccKind As String = Nothing,
                                Optional parWorkDepCode As String = Nothing, Optional parWorkUserName As String = Nothing,
                                Optional parBgtDepCode As String = Nothing, Optional parBgtSource As String = Nothing,
                                Optional parBizCode As String = Nothing, Optional parAcmWordNum As String = Nothing,
                                Optional parMemo As String = Nothing, Optional parPayName As String = Nothing, Optional parCaseNo As String = Nothing,
                                Optional parExchNo As String = Nothing, Optional parExchNoState As String = Nothing, Optional parGroupNo As String = Nothing, Optional parPayMoney As Double = 0,
                                        Optional parNewPageIndex As Integer = -1) As DataTable
        ' vDT holds every matching line across all grid pages, so the totals below cover the whole
        ' group and not just the visible page.
        Dim vDT As DataTable = GetPayDetailDT(parAcmYear, parBDate, parEDate,
                                parOulYear, parOulCode,
                                parPlanCode, parAccKind,
                                parWorkDepCode, parWorkUserName,
                                parBgtDepCode, parBgtSource,
                                parBizCode, parAcmWordNum,
                                parMemo, parPayName, parCaseNo,
                                parExchNo, parExchNoState, parGroupNo, parPayMoney)
        ' Totals are computed only on the first request and only when a group number is given.
        ' Postbacks such as paging leave the labels unchanged.
        If Not IsPostBack AndAlso parGroupNo <> Nothing Then '---其他交易計價顯示在label
            Dim vRowI As Integer
            Dim vPayTotal As Double = 0
            Dim vOffsetTotal As Double = 0
            Dim vPayBackTotal As Double = 0
            ' An empty table skips the loop and leaves all three totals at 0, which Format turns
            ' into "0" in each label.
            For vRowI = 0 To vDT.Rows.Count - 1
                ' Appending "" turns DBNull into "", and Val gives 0 for it, so a NULL amount adds
                ' nothing.
                vPayTotal += Val(vDT.Rows(vRowI).Item("報支金額") & "")
                ' For example, settlement rows with 轉正金額 values of 4200, NULL and 300 add up to
                ' 4500 here.
                vOffsetTotal += Val(vDT.Rows(vRowI).Item("轉正金額") & "")
                ' 繳回款 comes straight from acvAdjustMoney, so advance lines, where that column is
                ' NULL, add nothing to this total.
                vPayBackTotal += Val(vDT.Rows(vRowI).Item("繳回款") & "")
            Next vRowI
            ' "#,0" rounds to whole units with thousands separators; for example 1234567.6 shows
            ' "1,234,568".
            LBPayTotal.Text = Format(vPayTotal, "#,0")
            LBOffsetTotal.Text = Format(vOffsetTotal, "#,0")
            LBPayBackTotal.Text = Format(vPayBackTotal, "#,0")
        End If
        Return vDT
    End Function

    ''' <summary>
    ''' Called on the first load and again on each page change, so both read the same query-string
    ''' values. Text that is not a number becomes 0 through Val, which reads leading digits only.
    ''' For example, AcmYear=112 gives 112, and AcmYear=abc gives 0.
    ''' </summary>
    Private Function LoadDataSet(Optional parNewPageIndex As Integer = -1) _
            As DataTable
        ' Val turns a missing or empty value into 0. Year 0 later falls back to the working year,
        ' while outlay year 0 and amount 0 add no filter.
        Return GetDataDT(Val(Request.QueryString("AcmYear")), Request.QueryString("BDate"), Request.QueryString("EDate"),
                Val(Request.QueryString("OulYear")), Request.QueryString("OulCode"),
                Request.QueryString("PlanCode"), Request.QueryString("AccKind"),
                Request.QueryString("WorkDepCode"), Request.QueryString("WorkUserName"),
                Request.QueryString("BgtDepCode"), Request.QueryString("BgtSource"),
                Request.QueryString("BizCode"), Request.QueryString("AcmWordNum"),
                Request.QueryString("Memo"), Request.QueryString("PayName"), Request.QueryString("CaseNo"),
                Request.QueryString("ExchNo"), Request.QueryString("ExchNoState"), Request.QueryString("GroupNo"),
                               Val(Request.QueryString("payMoney")),
                               parNewPageIndex)
    End Function

    ''' <summary>
    ''' 抓取暫付暨相關的報支--暫付還在，沒有轉正的報支
    ''' </summary>
    Private Function GetBaseSql(Optional EDate As String = Nothing, Optional SDate As String = Nothing,
                                 Optional parExchNo As String = Nothing, Optional parExchNoState As String = Nothing,
                                 Optional parGroupNo As String = Nothing, Optional parAcmYear As Integer = 0, Optional parAcmWordNum As String = Nothing) As String
        ' Year 0 falls back to GetWorkCYear. UNION ALL matches columns by position, so both
        ' SELECTs must keep the same number and order of columns. The first half gives advance
        ' lines; the second gives settlement lines joined back to their advance line.
        If parAcmYear = 0 Then parAcmYear = GetWorkCYear(Nothing, 0)
        ' StrSql starts as Nothing. VB's string concatenation treats Nothing as an empty string,
        ' so the first &= works without an explicit initial value.
        Dim StrSql As String
        ' A line with no group gets a key of "_" + pay number + "-0"; for example, acpPayNo 15
        ' gives "_15-0". GetDetailSql shows any key starting with "_" as empty.
        StrSql &= " SELECT PV.acmYear,ISNULL(P.acpGroupNo,'_'+LTRIM(P.acpPayNo)+'-0') AS acpGroupNo,ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag) As acvPrePayFlag" & vbCrLf
        ' P.acpMemo also serves below as the fallback for acvMemo when the line itself has no
        ' memo.
        StrSql &= ",P.acpMemo,P.acpPayCnt" & vbCrLf
        ' The outlay year, plan code and outlay code chosen here feed GetDetailSql's name lookups
        ' in codPlanCode and codOutlayCode, as well as its prefix filters. A GBA override
        ' therefore changes both the names shown and which filters a line passes.
        StrSql &= ",ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) AS acvOutlayYear,ISNULL(PVB.acvBgtSourceCode,PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        StrSql &= ",ISNULL(PVB.acvAccKind,PV.acvAccKind) AS acvAccKind,ISNULL(PVB.acvPlanCode,PV.acvPlanCode) AS acvPlanCode,ISNULL(PVB.acvOutlayCode,PV.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        ' Prv_acvExchNo and expanlno are NULL in this half only to keep the column list aligned
        ' with the settlement half. There, Prv_acvExchNo carries the advance line's exchange
        ' number.
        StrSql &= ",ISNULL(PV.acvMemo,P.acpMemo) AS acvMemo,PV.acvMoney,NULL AS Prv_acvExchNo,NULL AS expanlno" & vbCrLf
        ' The payee name comes from actMain2 first, then actMain1, then ActMain. Each subquery
        ' runs only when its key column is not NULL.
        StrSql &= ",ISNULL(ISNULL((CASE WHEN PV.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV.acmYear And M2.acmNo=PV.acmNo And M2.acmNo1=PV.acmNo1 And M2.acmNo2=PV.acmNo2) END)" & vbCrLf
        ' If neither subquery finds a name, ActMain's acmPayName is used. The subqueries are
        ' correlated, so they run for each output row.
        StrSql &= "       ,(CASE WHEN PV.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV.acmYear And M1.acmNo=PV.acmNo And M1.acmNo1=PV.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf
        ' NULLIF turns an empty top or source word number into NULL, so the next one is used
        ' instead.
        StrSql &= ",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo"
        ' When neither flag is set, trnExchKind defaults to '0'. The GBA_ActTran join below uses
        ' the same expression, so the value shown is the kind the transaction row was matched on.
        StrSql &= ",ISNULL(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag),'0') As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf
        ' GBAFlag is 1 when an ActPayVisaGBA row matched, and the ISNULL(PVB..., PV...) columns
        ' then take that row's values.
        StrSql &= ",PV.acmNo,PV.acvNo,PV.acmNo1,PV.acvNo1,PV.acmNo2,PV.acvNo2,PV.acpPayYear,PV.acpPayNo,PV.acvSubNo,NULL AS acpPayNo1,NULL AS acvSubNo1,(CASE WHEN PVB.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV.acvTranBNo,'') As acvTranBNo" & vbCrLf
        ' acvTranID is passed through as stored. UpdatePayActVisa sets it to NULL when a line's
        ' first exchange number is cleared.
        StrSql &= " , PV.acvTranID "
        StrSql &= " , '1' As SelectFlag "
        ' acvExchNo1 and acvAdjustMoney exist only on settlement lines, so they are NULL in this
        ' half. As a result, 繳回款 is NULL for every advance line in GetDetailSql.
        StrSql &= " , PV.acvExchNo, Null As acvExchNo1, Null As acvAdjustMoney  "
        StrSql &= " , P.acpMarkDate  "
        ' GetDetailSql filters on acvBizCode when parBizCode is given. In the settlement half, the
        ' line's own code falls back to the advance line's.
        StrSql &= " ,   PV.acvBizCode "
        ' GetDetailSql sorts on acpPassDate, newest first, after the group number.
        StrSql &= " , P.acpPassDate  "
        ' The year is an Integer written into the text. The date conditions below belong to this
        ' join's ON clause, which filters an inner join the same way WHERE does.
        StrSql &= " FROM ActPayVisa PV Join ActPay P ON PV.acmYear=" & parAcmYear & vbCrLf
        ' Each bound is appended only when it is given, so a range can be open at either end. For
        ' example, with only EDate "2023/12/31", every payment up to that date is kept. When
        ' neither bound is given, no date condition is added at all.
        If SDate <> Nothing OrElse EDate <> Nothing Then
            If SDate <> Nothing Then
                ' This builds "yyyy/MM/dd" from the stored year plus 1911 and a zero-padded month
                ' and day; for example 112, 3, 5 gives "2023/03/05". The test compares strings, so
                ' @SDate and @EDate must be in this same padded format.
                StrSql &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                StrSql &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If
        ' The line's year must equal its pay year, so an advance line paid in a different year
        ' does not appear in this half. When acmNoPrv is set, it replaces acmNo for linking the
        ' line to its pay header.
        StrSql &= " And PV.acmYear=PV.acpPayYear AND PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv,PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo" & vbCrLf
        StrSql &= " LEFT OUTER JOIN" & vbCrLf
        ' A NULL key column on either side fails the equality. The line then keeps its own values
        ' and gets GBAFlag 0.
        StrSql &= " ActPayVisaGBA PVB ON PVB.acmYear=PV.acmYear And IsNull(PVB.acmNoPrv,PVB.acmNo)=IsNull(PV.acmNoPrv,PV.acmNo) And PVB.acvNo=PV.acvNo" & vbCrLf
        StrSql &= " And PVB.acpPayYear=PV.acpPayYear And PVB.acpPayNo=PV.acpPayNo And PVB.acvSubNo=PV.acvSubNo" & vbCrLf
        StrSql &= " And PVB.acmNo1=PV.acmNo1 And PVB.acvNo1=PV.acvNo1" & vbCrLf
        StrSql &= " And PVB.acmNo2=PV.acmNo2 And PVB.acvNo2=PV.acvNo2" & vbCrLf
        ' ActMain is an inner join, so a line with no main record under acmNoPrv or acmNo drops
        ' out of the result.
        StrSql &= " JOIN ActMain M ON M.acmYear=PV.acmYear AND M.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) " & vbCrLf
        ' The plan code must start with trnPlanCode, and an empty trn column matches anything. A
        ' line that matches several GBA_ActTran rows comes out once for each match.
        StrSql &= " JOIN GBA_ActTran T ON T.trnYear=PV.acmYear AND ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR  T.trnExchKind=ISNULL(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag),'0'))" & vbCrLf
        ' The year is limited a second time here in WHERE. The ON clause above already holds
        ' PV.acmYear to the same value.
        StrSql &= " WHERE 1=1 And PV.acmYear =" & parAcmYear & vbCrLf
        ' Only advance lines are filtered on a non-zero amount this way. Settlement lines use
        ' their own rule further down, which also counts the refund.
        StrSql &= " And Isnull(PV.acvMoney,0) <> 0 " & vbCrLf  '--金額必須為0的不顯示--(因有時可把暫付款的金額扣到零，但還存在有合併交易計價的關係，故將零元抓出來處理)
        ' The exchange tests in this half look only at acvExchNo, because advance lines have no
        ' acvExchNo1 column.
        If parExchNo <> Nothing Then
            ' When an exchange number is given, it takes precedence over parExchNoState.
            StrSql &= " And ( PV.acvExchNo =@parExchNo )"
        Else
            If parExchNoState = "2" Then '-- 2:已產生交易計價
                ' LIKE '_%' matches any value at least one character long. State "2" keeps lines
                ' that have a number, state "1" keeps NULL or empty ones, and any other state adds
                ' no condition.
                StrSql &= " And ( PV.acvExchNo Like '_%' )"
            ElseIf parExchNoState = "1" Then '---1:未產生
                StrSql &= " And (  IsNull(PV.acvExchNo,'') Not Like '_%' )  "
            End If
        End If
        ' ISNULL maps a missing group to ''. However, @parGroupNo is bound only when it is
        ' non-empty, so this filter never selects lines that have no group.
        If parGroupNo <> Nothing Then
            StrSql &= " And IsNull(P.acpGroupNo,'') = @parGroupNo "
        End If
        ' As in the acmWordNum column above, an empty top or source word number is skipped.
        If parAcmWordNum <> Nothing Then StrSql &= " And  IsNull(IsNull(NULLIF(M.acmTopWordNum,''), NULLIF(M.acmSourWordNum,'')),M.acmWordNum) =@parAcmWordNum "
        ' UNION ALL keeps every row from both halves without removing duplicates. The total is
        ' therefore the advance rows plus the settlement rows, each already multiplied by its
        ' GBA_ActTran matches.
        StrSql &= " UNION ALL " & vbCrLf
        ' The settlement group key adds the settlement number; for example, payNo 15 with payNo1 2
        ' gives "_15-2". Each value falls back to the advance line's value when neither the
        ' settlement line nor its GBA row has one.
        StrSql &= " SELECT PV1.acmYear,ISNULL(P1.acpGroupNo,'_'+LTRIM(P1.acpPayNo)+'-'+LTRIM(P1.acpPayNo1)) AS acpGroupNo,ISNULL(ISNULL(PV1B.acvPrePayFlag,PV1.acvPrePayFlag),PV.acvPrePayFlag) As acvPrePayFlag" & vbCrLf
        ' acpPayCnt always comes from the advance header P, even on settlement lines.
        StrSql &= ",ISNULL(P1.acpMemo,P.acpMemo) AS acpMemo,P.acpPayCnt" & vbCrLf
        StrSql &= ",ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) AS acvOutlayYear,ISNULL(ISNULL(PV1B.acvBgtSourceCode,PV1.acvBgtSourceCode),PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        StrSql &= ",ISNULL(ISNULL(PV1B.acvAccKind,PV1.acvAccKind),PV.acvAccKind) AS acvAccKind,ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(PV1B.acvOutlayCode,PV1.acvOutlayCode),PV.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        ' Prv_acvExchNo carries the linked advance line's exchange number on every settlement row.
        ' The SelectFlag expression below tests the same value.
        StrSql &= ",ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),P.acpMemo) AS acvMemo,PV1.acvMoney ,PV.acvExchNo AS Prv_acvExchNo,NULL AS expanlno" & vbCrLf
        ' The payee chain is the same as in the advance half, but it uses the settlement line's
        ' own acmNo, acmNo1 and acmNo2.
        StrSql &= ",ISNULL(ISNULL((CASE WHEN PV1.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV1.acmYear And M2.acmNo=PV1.acmNo And M2.acmNo1=PV1.acmNo1 And M2.acmNo2=PV1.acmNo2) END)" & vbCrLf
        StrSql &= "       ,(CASE WHEN PV1.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV1.acmYear And M1.acmNo=PV1.acmNo And M1.acmNo1=PV1.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf
        StrSql &= ",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo"
        ' Settlement lines always use exchange kind "2", both here and in the GBA_ActTran join.
        StrSql &= ",'2' As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf
        ' In this half, acpPayNo1 and acvSubNo1 hold real values. GetDetailSql uses acpPayNo1 to
        ' tell settlement lines from advance lines, and BtnSave passes both values to
        ' UpdatePayActVisa to pick actPayVisa1.
        StrSql &= ",PV1.acmNo,PV1.acvNo,PV1.acmNo1,PV1.acvNo1,PV1.acmNo2,PV1.acvNo2,PV1.acpPayYear,PV1.acpPayNo,PV1.acvSubNo,PV1.acpPayNo1,PV1.acvSubNo1,(CASE WHEN PV1B.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV1.acvTranBNo,'') As acvTranBNo" & vbCrLf
        StrSql &= " , PV1.acvTranID"
        ' SelectFlag is "0" only for a settlement line whose advance line has no exchange number
        ' yet. Every other line gets "1".
        StrSql &= " , (Case When PV1.acpPayNo1 is Null Then '1' When IsNull(PV1.acpPayNo1 ,'')<>'' And IsNull(PV.acvExchNo ,'')='' Then '0' Else '1' End ) As SelectFlag "
        ' acvExchNo1 is the exchange number for the refund part. acvAdjustMoney is the refund
        ' amount, which GetDetailSql shows as 繳回款 and which the refund-side filters test.
        StrSql &= " , PV1.acvExchNo, PV1.acvExchNo1, PV1.acvAdjustMoney  "
        StrSql &= " , P1.acpMarkDate  "
        ' The settlement line's business code wins, and the advance line's code is used only when
        ' it is NULL.
        StrSql &= " , IsNull(PV1.acvBizCode, PV.acvBizCode) As acvBizCode  "
        StrSql &= " , P1.acpPassDate  "
        ' PV1 and P1 are the settlement line and its header. Further down, each settlement row is
        ' tied to its advance line PV on every key column.
        StrSql &= " FROM ActPayVisa1 PV1 Join ActPay1 P1 ON PV1.acmYear=" & parAcmYear & vbCrLf
        If SDate <> Nothing OrElse EDate <> Nothing Then
            If SDate <> Nothing Then
                ' Here the date string uses acpPayYear1 when it is set, so a settlement dated in a
                ' later year is compared using that year. For example, acpPayYear 112, acpPayYear1
                ' 113, month 1 and day 8 give "2024/01/08".
                StrSql &= "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                StrSql &= "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If
        ' The settlement year is acpPayYear1 when it is set, otherwise acpPayYear; the date test
        ' above uses the same rule.
        StrSql &= " And  P1.acmYear=IsNull(P1.acpPayYear1, P1.acpPayYear) AND PV1.acmYear=P1.acmYear And IsNull(PV1.acmNoPrv,PV1.acmNo)=P1.acmNo And PV1.acpPayYear=P1.acpPayYear And PV1.acpPayNo=P1.acpPayNo " & vbCrLf  '--報銷年以報銷年度查詢
        ' acpPayNo1 is part of the header key, so each settlement number under one pay number
        ' joins its own header row.
        StrSql &= " And PV1.acpPayNo1=P1.acpPayNo1 " & vbCrLf
        StrSql &= " LEFT OUTER JOIN" & vbCrLf
        ' The settlement GBA override has to match the full settlement key, acpPayNo1 and
        ' acvSubNo1 included. Otherwise the line keeps its own values and GBAFlag is 0.
        StrSql &= " ActPayVisa1GBA PV1B ON PV1B.acmYear=PV1.acmYear And IsNull(PV1B.acmNoPrv, PV1B.acmNo)=IsNull(PV1.acmNoPrv,PV1.acmNo) And PV1B.acvNo=PV1.acvNo" & vbCrLf
        StrSql &= " And PV1B.acpPayYear=PV1.acpPayYear And PV1B.acpPayNo=PV1.acpPayNo And PV1B.acvSubNo=PV1.acvSubNo" & vbCrLf
        StrSql &= " And PV1B.acmNo1=PV1.acmNo1 And PV1B.acvNo1=PV1.acvNo1" & vbCrLf
        StrSql &= " And PV1B.acmNo2=PV1.acmNo2 And PV1B.acvNo2=PV1.acvNo2" & vbCrLf
        StrSql &= " And PV1B.acpPayNo1=PV1.acpPayNo1 And PV1B.acvSubNo1=PV1.acvSubNo1 And PV1B.acvSubNo=PV1.acvSubNo " & vbCrLf
        StrSql &= " JOIN ActMain M ON M.acmYear=PV1.acmYear AND M.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) "
        ' The advance line and its header are inner joined, so a settlement line with no matching
        ' advance line is not listed. Unlike the first half, this join does not require the
        ' advance line's year to equal its pay year.
        StrSql &= " JOIN (ActPayVisa PV Join ActPay P ON     PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv,PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo) " & vbCrLf
        ' The advance line is matched on every key column, so Prv_acvExchNo and the fallback
        ' values come from the line with this key.
        StrSql &= "   ON PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo   And PV1.acvNo=PV.acvNo   And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1   And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2  And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo " & vbCrLf
        ' Budget kind and product visa kind come from the advance header P and ActMain M. The
        ' settlement header P1 is not consulted for this match.
        StrSql &= " JOIN GBA_ActTran T ON T.trnYear=PV1.acmYear AND ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR T.trnExchKind='2') " & vbCrLf
        StrSql &= " WHERE 1=1 And PV1.acmYear =" & parAcmYear & " " & vbCrLf
        ' A settlement line stays if either its amount or its refund is non-zero.
        StrSql &= " And Not ( IsNull(PV1.acvMoney,0) = 0 And Isnull(PV1.acvAdjustMoney,0) = 0) "
        If parExchNo <> Nothing Then
            ' The same exchange number can be on the settlement amount or on the refund, so both
            ' columns are searched.
            StrSql &= " And ( PV1.acvExchNo =@parExchNo Or PV1.acvExchNo1 =@parExchNo )"
        Else
            If parExchNoState = "2" Then '-- 2:已產生交易計價
                ' State "2" keeps a settlement line when either its amount or its refund already
                ' has an exchange number.
                StrSql &= " And ( PV1.acvExchNo Like '_%' Or PV1.acvExchNo1  Like '_%' )"
            ElseIf parExchNoState = "1" Then '---1:未產生
                ' AND binds tighter than OR, so this keeps lines with a positive amount and no
                ' acvExchNo, or lines with a positive refund and no acvExchNo1.
                StrSql &= " And ( IsNull(PV1.acvMoney,0) > 0  And IsNull(PV1.acvExchNo,'') Not Like '_%' Or  " &
                        "  ( IsNull(PV1.acvAdjustMoney,0) >0 And IsNull(PV1.acvExchNo1,'')  Not Like '_%' ) )  "  '---轉正且繳回款產生，只在繳回上產生一筆
            End If
        End If
        ' Settlement lines are grouped by the settlement header's group number, not the advance
        ' header's.
        If parGroupNo <> Nothing Then
            StrSql &= " And IsNull(P1.acpGroupNo,'') = @parGroupNo "
        End If
        If parAcmWordNum <> Nothing Then StrSql &= " And  IsNull(IsNull(NULLIF(M.acmTopWordNum,''), NULLIF(M.acmSourWordNum,'')),M.acmWordNum) =@parAcmWordNum "

        ' The text has no ORDER BY. GetDetailSql wraps it as the derived table MyDS and sorts
        ' outside.
        Return StrSql
    End Function

    ''' <summary>
    ''' 抓取暫付暨相關的報支--暫付還在，沒有轉正的報支
    ''' </summary>
    Private Function GetBaseSql2(Optional EDate As String = Nothing, Optional SDate As String = Nothing,
                                 Optional parExchNo As String = Nothing, Optional parExchNoState As String = Nothing,
                                 Optional parGroupNo As String = Nothing, Optional parAcmYear As Integer = 0, Optional parAcmWordNum As String = Nothing) As String
        ' This variant takes the year as both @acmYear and @parAcmYear, so whoever runs it must
        ' add both parameters.
        If parAcmYear = 0 Then parAcmYear = GetWorkCYear(Nothing, 0)
        Dim StrSql As String
        StrSql &= " SELECT PV.acmYear,ISNULL(P.acpGroupNo,'_'+LTRIM(P.acpPayNo)+'-0') AS acpGroupNo,ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag) As acvPrePayFlag" & vbCrLf
        StrSql &= ",P.acpMemo,P.acpPayCnt" & vbCrLf
        StrSql &= ",ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) AS acvOutlayYear,ISNULL(PVB.acvBgtSourceCode,PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        StrSql &= ",ISNULL(PVB.acvAccKind,PV.acvAccKind) AS acvAccKind,ISNULL(PVB.acvPlanCode,PV.acvPlanCode) AS acvPlanCode,ISNULL(PVB.acvOutlayCode,PV.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        StrSql &= ",ISNULL(PV.acvMemo,P.acpMemo) AS acvMemo,PV.acvMoney,NULL AS Prv_acvExchNo,NULL AS expanlno" & vbCrLf
        StrSql &= ",ISNULL(ISNULL((CASE WHEN PV.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV.acmYear And M2.acmNo=PV.acmNo And M2.acmNo1=PV.acmNo1 And M2.acmNo2=PV.acmNo2) END)" & vbCrLf
        StrSql &= "       ,(CASE WHEN PV.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV.acmYear And M1.acmNo=PV.acmNo And M1.acmNo1=PV.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf
        StrSql &= ",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo"
        StrSql &= ",ISNULL(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag),'0') As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf
        StrSql &= ",PV.acmNo,PV.acvNo,PV.acmNo1,PV.acvNo1,PV.acmNo2,PV.acvNo2,PV.acpPayYear,PV.acpPayNo,PV.acvSubNo,NULL AS acpPayNo1,NULL AS acvSubNo1,(CASE WHEN PVB.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV.acvTranBNo,'') As acvTranBNo" & vbCrLf
        StrSql &= " , PV.acvTranID "
        StrSql &= " , '1' As SelectFlag "
        StrSql &= " , PV.acvExchNo, Null As acvExchNo1, Null As acvAdjustMoney  "
        ' The column list ends at acpMarkDate. Unlike GetBaseSql, there are no acvBizCode or
        ' acpPassDate columns in either half.
        StrSql &= " , P.acpMarkDate  "
        ' The year is written as @acmYear in both ON clauses and as @parAcmYear in both WHERE
        ' clauses. Both names must be bound to the same year.
        StrSql &= " FROM ActPayVisa PV Join ActPay P ON PV.acmYear=@acmYear "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            If SDate <> Nothing Then
                StrSql &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                StrSql &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If
        StrSql &= " And PV.acmYear=PV.acpPayYear AND PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv,PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo" & vbCrLf
        StrSql &= " LEFT OUTER JOIN" & vbCrLf
        StrSql &= " ActPayVisaGBA PVB ON PVB.acmYear=PV.acmYear And IsNull(PVB.acmNoPrv,PVB.acmNo)=IsNull(PV.acmNoPrv,PV.acmNo) And PVB.acvNo=PV.acvNo" & vbCrLf
        StrSql &= " And PVB.acpPayYear=PV.acpPayYear And PVB.acpPayNo=PV.acpPayNo And PVB.acvSubNo=PV.acvSubNo" & vbCrLf
        StrSql &= " And PVB.acmNo1=PV.acmNo1 And PVB.acvNo1=PV.acvNo1" & vbCrLf
        StrSql &= " And PVB.acmNo2=PV.acmNo2 And PVB.acvNo2=PV.acvNo2" & vbCrLf
        StrSql &= " JOIN ActMain M ON M.acmYear=PV.acmYear AND M.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) " & vbCrLf
        StrSql &= " JOIN GBA_ActTran T ON T.trnYear=PV.acmYear AND ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR  T.trnExchKind=ISNULL(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag),'0'))" & vbCrLf
        ' This advance half has no non-zero amount condition, so lines whose amount is 0 or NULL
        ' are returned as well.
        StrSql &= " WHERE 1=1 And PV.acmYear =@parAcmYear " & vbCrLf
        If parExchNo <> Nothing Then
            StrSql &= " And ( PV.acvExchNo =@parExchNo )"
        Else
            If parExchNoState = "2" Then '-- 2:已產生交易計價
                StrSql &= " And ( PV.acvExchNo Like '_%' )"
            ElseIf parExchNoState = "1" Then '---1:未產生
                ' Here state "1" also requires a zero or NULL adjustment amount.
                StrSql &= " And ( IsNull(PV.acvAdjustMoney,0) =0 And IsNull(PV.acvExchNo,'') Not Like '_%' )  "
            End If
        End If
        If parGroupNo <> Nothing Then
            StrSql &= " And IsNull(P.acpGroupNo,'') = @parGroupNo "
        End If
        ' No NULLIF is applied in this filter, so an empty top word number is compared as ''
        ' instead of falling back to the source or plain word number.
        If parAcmWordNum <> Nothing Then StrSql &= " And  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) =@parAcmWordNum "
        StrSql &= " UNION ALL " & vbCrLf
        StrSql &= " SELECT PV1.acmYear,ISNULL(P1.acpGroupNo,'_'+LTRIM(P1.acpPayNo)+'-'+LTRIM(P1.acpPayNo1)) AS acpGroupNo,ISNULL(ISNULL(PV1B.acvPrePayFlag,PV1.acvPrePayFlag),PV.acvPrePayFlag) As acvPrePayFlag" & vbCrLf
        StrSql &= ",ISNULL(P1.acpMemo,P.acpMemo) AS acpMemo,P.acpPayCnt" & vbCrLf
        StrSql &= ",ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) AS acvOutlayYear,ISNULL(ISNULL(PV1B.acvBgtSourceCode,PV1.acvBgtSourceCode),PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        StrSql &= ",ISNULL(ISNULL(PV1B.acvAccKind,PV1.acvAccKind),PV.acvAccKind) AS acvAccKind,ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(PV1B.acvOutlayCode,PV1.acvOutlayCode),PV.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        StrSql &= ",ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),P.acpMemo) AS acvMemo,PV1.acvMoney ,PV.acvExchNo AS Prv_acvExchNo,NULL AS expanlno" & vbCrLf
        StrSql &= ",ISNULL(ISNULL((CASE WHEN PV1.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV1.acmYear And M2.acmNo=PV1.acmNo And M2.acmNo1=PV1.acmNo1 And M2.acmNo2=PV1.acmNo2) END)" & vbCrLf
        StrSql &= "       ,(CASE WHEN PV1.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV1.acmYear And M1.acmNo=PV1.acmNo And M1.acmNo1=PV1.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf
        StrSql &= ",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo"
        StrSql &= ",'2' As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf
        StrSql &= ",PV1.acmNo,PV1.acvNo,PV1.acmNo1,PV1.acvNo1,PV1.acmNo2,PV1.acvNo2,PV1.acpPayYear,PV1.acpPayNo,PV1.acvSubNo,PV1.acpPayNo1,PV1.acvSubNo1,(CASE WHEN PV1B.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV1.acvTranBNo,'') As acvTranBNo" & vbCrLf
        StrSql &= " , PV1.acvTranID"
        StrSql &= " , (Case When PV1.acpPayNo1 is Null Then '1' When IsNull(PV1.acpPayNo1 ,'')<>'' And IsNull(PV.acvExchNo ,'')='' Then '0' Else '1' End ) As SelectFlag "
        StrSql &= " , PV1.acvExchNo, PV1.acvExchNo1, PV1.acvAdjustMoney  "
        StrSql &= " , P1.acpMarkDate  "
        StrSql &= " FROM ActPayVisa1 PV1 Join ActPay1 P1 ON PV1.acmYear=@acmYear "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            If SDate <> Nothing Then
                ' The settlement date here is built from acpPayYear alone, without the acpPayYear1
                ' fallback that GetBaseSql uses.
                StrSql &= "AND (LTRIM(P1.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                StrSql &= "AND (LTRIM(P1.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If
        ' Settlement lines must have acmYear equal to acpPayYear here. GetBaseSql instead compares
        ' the header year with acpPayYear1 when it is set.
        StrSql &= " And  PV1.acmYear=PV1.acpPayYear AND PV1.acmYear=P1.acmYear And IsNull(PV1.acmNoPrv,PV1.acmNo)=P1.acmNo And PV1.acpPayYear=P1.acpPayYear And PV1.acpPayNo=P1.acpPayNo " & vbCrLf  '--審核年以審核年度查詢
        StrSql &= " And PV1.acpPayNo1=P1.acpPayNo1 " & vbCrLf
        StrSql &= " LEFT OUTER JOIN" & vbCrLf
        StrSql &= " ActPayVisa1GBA PV1B ON PV1B.acmYear=PV1.acmYear And IsNull(PV1B.acmNoPrv, PV1B.acmNo)=IsNull(PV1.acmNoPrv,PV1.acmNo) And PV1B.acvNo=PV1.acvNo" & vbCrLf
        StrSql &= " And PV1B.acpPayYear=PV1.acpPayYear And PV1B.acpPayNo=PV1.acpPayNo And PV1B.acvSubNo=PV1.acvSubNo" & vbCrLf
        StrSql &= " And PV1B.acmNo1=PV1.acmNo1 And PV1B.acvNo1=PV1.acvNo1" & vbCrLf
        StrSql &= " And PV1B.acmNo2=PV1.acmNo2 And PV1B.acvNo2=PV1.acvNo2" & vbCrLf
        StrSql &= " And PV1B.acpPayNo1=PV1.acpPayNo1 And PV1B.acvSubNo1=PV1.acvSubNo1 And PV1B.acvSubNo=PV1.acvSubNo " & vbCrLf
        StrSql &= " JOIN ActMain M ON M.acmYear=PV1.acmYear AND M.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) "
        ' Unlike GetBaseSql, this matches the advance line on acmYear, acmNo, acpPayYear, acpPayNo
        ' and acvSubNo only. A settlement line can therefore pair with several advance lines that
        ' share these values.
        StrSql &= " JOIN (ActPayVisa PV Join ActPay P ON PV.acmYear=PV.acpPayYear AND PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv,PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo) " & vbCrLf
        StrSql &= " ON PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo " & vbCrLf
        StrSql &= " JOIN GBA_ActTran T ON T.trnYear=PV1.acmYear AND ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR T.trnExchKind='2') " & vbCrLf
        StrSql &= " WHERE 1=1 And PV1.acmYear =@parAcmYear " & vbCrLf
        If parExchNo <> Nothing Then
            StrSql &= " And ( PV1.acvExchNo =@parExchNo Or PV1.acvExchNo1 =@parExchNo )"    '--憑證不論是報支，或轉正繳回，產生的交易計價是相同的
        Else
            If parExchNoState = "2" Then '-- 2:已產生交易計價
                StrSql &= " And ( PV1.acvExchNo Like '_%' Or PV1.acvExchNo1  Like '_%' )"
            ElseIf parExchNoState = "1" Then '---1:未產生
                ' State "1" here keeps a settlement line with no refund and no acvExchNo, or one
                ' with a positive refund and no acvExchNo1. GetBaseSql's first branch tests for a
                ' positive amount instead of a zero refund.
                StrSql &= " And ( IsNull(PV1.acvAdjustMoney,0) =0 And IsNull(PV1.acvExchNo,'') Not Like '_%' Or  " &
                        "  ( IsNull(PV1.acvAdjustMoney,0) >0 And IsNull(PV1.acvExchNo1,'')  Not Like '_%' ) )  "  '---轉正且繳回款產生，只在繳回上產生一筆
            End If
        End If
        If parGroupNo <> Nothing Then
            StrSql &= " And IsNull(P1.acpGroupNo,'') = @parGroupNo "
        End If
        If parAcmWordNum <> Nothing Then StrSql &= " And  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) =@parAcmWordNum "

        ' Only SQL text is returned. The caller binds @acmYear, @parAcmYear and each optional
        ' parameter whose test wrote it into the text.
        Return StrSql
    End Function

    ''' <summary>
    ''' Builds the same advance and settlement UNION ALL as GetBaseSql, limited only by the year and
    ''' an optional date range. Lines link to headers, GBA rows and ActMain on acmNo directly, with
    ''' no acmNoPrv fallback. Lines with a zero amount are kept in both halves.
    ''' </summary>
    Private Function GetBaseSql1(Optional EDate As String = Nothing, Optional SDate As String = Nothing) As String
        Dim StrSql As String
        StrSql &= " SELECT PV.acmYear,ISNULL(P.acpGroupNo,'_'+LTRIM(P.acpPayNo)+'-0') AS acpGroupNo,ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag) As acvPrePayFlag" & vbCrLf
        StrSql &= ",P.acpMemo,P.acpPayCnt" & vbCrLf
        StrSql &= ",ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) AS acvOutlayYear,ISNULL(PVB.acvBgtSourceCode,PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        StrSql &= ",ISNULL(PVB.acvAccKind,PV.acvAccKind) AS acvAccKind,ISNULL(PVB.acvPlanCode,PV.acvPlanCode) AS acvPlanCode,ISNULL(PVB.acvOutlayCode,PV.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        StrSql &= ",ISNULL(PV.acvMemo,P.acpMemo) AS acvMemo,PV.acvMoney,NULL AS Prv_acvExchNo,NULL AS expanlno" & vbCrLf
        StrSql &= ",ISNULL(ISNULL((CASE WHEN PV.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV.acmYear And M2.acmNo=PV.acmNo And M2.acmNo1=PV.acmNo1 And M2.acmNo2=PV.acmNo2) END)" & vbCrLf
        StrSql &= "       ,(CASE WHEN PV.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV.acmYear And M1.acmNo=PV.acmNo And M1.acmNo1=PV.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf
        StrSql &= ",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo"
        StrSql &= ",ISNULL(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag),'0') As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf
        StrSql &= ",PV.acmNo,PV.acvNo,PV.acmNo1,PV.acvNo1,PV.acmNo2,PV.acvNo2,PV.acpPayYear,PV.acpPayNo,PV.acvSubNo,NULL AS acpPayNo1,NULL AS acvSubNo1,(CASE WHEN PVB.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV.acvTranBNo,'') As acvTranBNo" & vbCrLf
        StrSql &= " , PV.acvTranID "
        StrSql &= " , '1' As SelectFlag "
        StrSql &= " , PV.acvExchNo, Null As acvExchNo1, Null As acvAdjustMoney  "
        StrSql &= " , P.acpMarkDate  "
        ' The year comes in as the parameter @acmYear, so the command that runs this text must
        ' bind that name.
        StrSql &= " FROM ActPayVisa PV Join ActPay P ON PV.acmYear=@acmYear "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            If SDate <> Nothing Then
                StrSql &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                StrSql &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If
        StrSql &= " And PV.acmYear=PV.acpPayYear AND PV.acmYear=P.acmYear And PV.acmNo=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo" & vbCrLf
        StrSql &= " LEFT OUTER JOIN" & vbCrLf
        StrSql &= " ActPayVisaGBA PVB ON PVB.acmYear=PV.acmYear And PVB.acmNo=PV.acmNo And PVB.acvNo=PV.acvNo" & vbCrLf
        StrSql &= " And PVB.acpPayYear=PV.acpPayYear And PVB.acpPayNo=PV.acpPayNo And PVB.acvSubNo=PV.acvSubNo" & vbCrLf
        StrSql &= " And PVB.acmNo1=PV.acmNo1 And PVB.acvNo1=PV.acvNo1" & vbCrLf
        StrSql &= " And PVB.acmNo2=PV.acmNo2 And PVB.acvNo2=PV.acvNo2" & vbCrLf
        StrSql &= " JOIN ActMain M ON M.acmYear=PV.acmYear AND M.acmNo=PV.acmNo " & vbCrLf
        StrSql &= " JOIN GBA_ActTran T ON T.trnYear=PV.acmYear AND ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR  T.trnExchKind=ISNULL(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag),'0'))" & vbCrLf
        ' WHERE 1=1 adds no condition, so the only year limit in this half is the ON clause above.
        StrSql &= " WHERE 1=1 " & vbCrLf
        StrSql &= " UNION ALL " & vbCrLf
        StrSql &= " SELECT PV1.acmYear,ISNULL(P1.acpGroupNo,'_'+LTRIM(P1.acpPayNo)+'-'+LTRIM(P1.acpPayNo1)) AS acpGroupNo,ISNULL(ISNULL(PV1B.acvPrePayFlag,PV1.acvPrePayFlag),PV.acvPrePayFlag) As acvPrePayFlag" & vbCrLf
        StrSql &= ",ISNULL(P1.acpMemo,P.acpMemo) AS acpMemo,P.acpPayCnt" & vbCrLf
        StrSql &= ",ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) AS acvOutlayYear,ISNULL(ISNULL(PV1B.acvBgtSourceCode,PV1.acvBgtSourceCode),PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        StrSql &= ",ISNULL(ISNULL(PV1B.acvAccKind,PV1.acvAccKind),PV.acvAccKind) AS acvAccKind,ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(PV1B.acvOutlayCode,PV1.acvOutlayCode),PV.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        StrSql &= ",ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),P.acpMemo) AS acvMemo,PV1.acvMoney ,PV.acvExchNo AS Prv_acvExchNo,NULL AS expanlno" & vbCrLf
        StrSql &= ",ISNULL(ISNULL((CASE WHEN PV1.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV1.acmYear And M2.acmNo=PV1.acmNo And M2.acmNo1=PV1.acmNo1 And M2.acmNo2=PV1.acmNo2) END)" & vbCrLf
        StrSql &= "       ,(CASE WHEN PV1.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV1.acmYear And M1.acmNo=PV1.acmNo And M1.acmNo1=PV1.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf
        StrSql &= ",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo"
        StrSql &= ",'2' As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf
        StrSql &= ",PV1.acmNo,PV1.acvNo,PV1.acmNo1,PV1.acvNo1,PV1.acmNo2,PV1.acvNo2,PV1.acpPayYear,PV1.acpPayNo,PV1.acvSubNo,PV1.acpPayNo1,PV1.acvSubNo1,(CASE WHEN PV1B.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV1.acvTranBNo,'') As acvTranBNo" & vbCrLf
        StrSql &= " , PV1.acvTranID"
        StrSql &= " , (Case When PV1.acpPayNo1 is Null Then '1' When IsNull(PV1.acpPayNo1 ,'')<>'' And IsNull(PV.acvExchNo ,'')='' Then '0' Else '1' End ) As SelectFlag "
        StrSql &= " , PV1.acvExchNo, PV1.acvExchNo1, PV1.acvAdjustMoney  "
        StrSql &= " , P1.acpMarkDate  "
        StrSql &= " FROM ActPayVisa1 PV1 Join ActPay1 P1 ON PV1.acmYear=@acmYear "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            If SDate <> Nothing Then
                StrSql &= "AND (LTRIM(P1.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                StrSql &= "AND (LTRIM(P1.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If
        ' Settlement lines here need acmYear equal to acpPayYear, and their date string is built
        ' from acpPayYear only.
        StrSql &= " And  PV1.acmYear=PV1.acpPayYear AND PV1.acmYear=P1.acmYear And PV1.acmNo=P1.acmNo And PV1.acpPayYear=P1.acpPayYear And PV1.acpPayNo=P1.acpPayNo " & vbCrLf
        StrSql &= " And PV1.acpPayNo1=P1.acpPayNo1 " & vbCrLf
        StrSql &= " LEFT OUTER JOIN" & vbCrLf
        StrSql &= " ActPayVisa1GBA PV1B ON PV1B.acmYear=PV1.acmYear And PV1B.acmNo=PV1.acmNo And PV1B.acvNo=PV1.acvNo" & vbCrLf
        StrSql &= " And PV1B.acpPayYear=PV1.acpPayYear And PV1B.acpPayNo=PV1.acpPayNo And PV1B.acvSubNo=PV1.acvSubNo" & vbCrLf
        StrSql &= " And PV1B.acmNo1=PV1.acmNo1 And PV1B.acvNo1=PV1.acvNo1" & vbCrLf
        StrSql &= " And PV1B.acmNo2=PV1.acmNo2 And PV1B.acvNo2=PV1.acvNo2" & vbCrLf
        StrSql &= " And PV1B.acpPayNo1=PV1.acpPayNo1 And PV1B.acvSubNo1=PV1.acvSubNo1 And PV1B.acvSubNo=PV1.acvSubNo " & vbCrLf
        StrSql &= " JOIN ActMain M ON M.acmYear=PV1.acmYear AND M.acmNo=PV1.acmNo "
        ' As in GetBaseSql2, the advance line is matched on year, acmNo, pay year, pay number and
        ' sub number only.
        StrSql &= " JOIN (ActPayVisa PV Join ActPay P ON PV.acmYear=PV.acpPayYear AND PV.acmYear=P.acmYear And PV.acmNo=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo) " & vbCrLf
        StrSql &= " ON PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo " & vbCrLf
        StrSql &= " JOIN GBA_ActTran T ON T.trnYear=PV1.acmYear AND ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR T.trnExchKind='2') " & vbCrLf
        StrSql &= " WHERE 1=1 " & vbCrLf
        Return StrSql
    End Function

    ''' <summary>
    ''' Wraps GetBaseSql as the derived table MyDS and adds display names, three amount columns,
    ''' further filters and the sort order. Date, exchange, group and word-number filters act inside
    ''' each half. The rest act here on the joined main records and codes. The caller must bind an @
    ''' parameter for each filter given, under the same test that wrote it. The outlay year and
    ''' amount go in as text, so they need no parameter; for example, outlay year 112 becomes
    ''' acvOutlayYear ='112'.
    ''' </summary>
    Private Function GetDetailSql(Optional parAcmYear As Integer = 0, Optional parBDate As String = Nothing, Optional parEDate As String = Nothing,
                                Optional parOulYear As Integer = 0, Optional parOulCode As String = Nothing,
                                Optional parPlanCode As String = Nothing, Optional parAccKind As String = Nothing,
                                Optional parWorkDepCode As String = Nothing, Optional parWorkUserName As String = Nothing,
                                Optional parBgtDepCode As String = Nothing, Optional parBgtSource As String = Nothing,
                                Optional parBizCode As String = Nothing, Optional parAcmWordNum As String = Nothing,
                                Optional parMemo As String = Nothing, Optional parPayName As String = Nothing, Optional parCaseNo As String = Nothing,
                                    Optional parExchNo As String = Nothing, Optional parExchNoState As String = Nothing, Optional parGroupNo As String = Nothing, Optional parPayMoney As Double = 0) As String
        Dim StrSql As String
        StrSql &= " Select "
        ' This chain has no NULLIF, so unlike the acmWordNum built inside GetBaseSql, an empty top
        ' word number shows as empty rather than falling back.
        StrSql &= " IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) As acmWordNum,  DN.dptName as WorkDepName , PN.plnPlanName as PlanName , O.oulOutlayName as OulName "
        ' Work unit, work user and mark date take actMain1's value when a matching actMain1 row
        ' has one, otherwise ActMain's. WorkDepName is looked up with the same work unit.
        StrSql &= " , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) as  acmWorkUnitNo  "
        StrSql &= " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) as  acmWorkUserNo  "
        StrSql &= " , IsNull(M1.acmMarkDate, M.acmMarkDate) as  acmMarkDate  "
        ' The memo comes from the line, then actMain1, then ActMain. The parMemo filter below
        ' searches the same chain.
        StrSql &= " , MyDS.acvMoney, IsNull(IsNull(MyDS.acvMemo, M1.acmMemo), M.acmMemo) AS acvMemo  "
        ' The full key of each line is carried into the result so that an exchange number can
        ' later be written back to exactly one stored row.
        StrSql &= ", MyDS.acmYear , MyDS.acmNo, MyDS.acmNo1, MyDS.acmNo2, MyDS.acvNo,  MyDS.acvNo1,  MyDS.acvNo2,  MyDS.acpPayYear, MyDS.acpPayNo,  MyDS.acpPayNo1,  MyDS.acvSubNo,  MyDS.acvNo,  MyDS.acvSubNo1  "
        ' 報支金額 holds the amount only for advance lines and 轉正金額 only for settlement lines, so each
        ' line counts in exactly one of them. For example, an advance line of 5000 gives 5000 and
        ' 0, while a settlement line of 4200 with a refund of 800 gives 0, 4200 and 800. GetDataDT
        ' reads these three columns by name.
        StrSql &= " , (Case When MyDS.acpPayNo>0 and IsNull(MyDS.acpPayNo1,0)=0 Then MyDS.acvMoney Else 0 End) As 報支金額 "
        StrSql &= " , (Case When IsNull(MyDS.acpPayNo1,0)>0 Then MyDS.acvMoney Else 0 End) As 轉正金額, MyDS.acvAdjustMoney AS 繳回款   "
        StrSql &= " , MyDS.acvExchNo "
        StrSql &= " , MyDS.acvExchNo1, MyDS.acvAdjustMoney "
        ' Keys that start with "_" are shown as empty.
        StrSql &= ", (Case When Left( acpGroupNo,1)='_' Then '' Else acpGroupNo  End) As acpGroupNo "
        ' Several names in MyDS.* repeat columns listed above, such as acvMoney, acvExchNo and
        ' acpGroupNo.
        StrSql &= " , MyDS.*  "
        StrSql &= " From ( "
        ' GetBaseSql takes the end date first, so parEDate is passed ahead of parBDate.
        StrSql &= GetBaseSql(parEDate, parBDate, parExchNo, parExchNoState, parGroupNo, parAcmYear, parAcmWordNum)
        StrSql &= " ) MyDS "
        ' actMain1 and actMain2 are optional, and their values take priority where present.
        StrSql &= " Left Join actMain M On MyDS.acmYear= M.acmYear And MyDS.acmNo=M.acmNo  " &
                " Left Join actMain1 M1 On M1.acmYear = MyDS.acmYear And M1.acmNo=MyDS.acmNo And M1.acmNo1=MyDS.acmNo1 " &
                " Left Join actMain2 M2 On M2.acmYear = MyDS.acmYear And M2.acmNo=MyDS.acmNo And M2.acmNo1=MyDS.acmNo1 And M2.acmNo2=MyDS.acmNo2 "
        ' Plan and outlay names are looked up by code within the outlay year's code version. A
        ' code with no entry gives a NULL name and does not drop the line.
        StrSql &= " Left Join codPlanCode PN On PN.codCodeVer = MyDS.acvOutlayYear And PN.plnPlanCode = MyDS.acvPlanCode   "
        StrSql &= " Left Join codOutlayCode O On O.codCodeVer = MyDS.acvOutlayYear And O.oulOutlayCode = MyDS.acvOutlayCode   "
        ' A line with no work unit on either main record looks up department code ''.
        StrSql &= " Left Join codDepartName DN On DN.dptCode = IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo), '')   "
        StrSql &= " Where 1=1    "
        ' The budget unit falls back to the work unit. actMain1's pair is tried first, and only
        ' when both of its values are NULL is ActMain's pair used.
        If parBgtDepCode <> Nothing Then StrSql &= " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))=@parBgtDepCode "
        If parWorkDepCode <> Nothing Then StrSql &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode "
        ' These are prefix matches, so a % or _ in the input acts as a wildcard.
        If parOulCode <> Nothing Then StrSql &= " And MyDS.acvOutlayCode like @parOulCode +'%' "
        ' An outlay year of 0 or less adds no condition.
        If parOulYear > 0 Then StrSql &= " And MyDS.acvOutlayYear ='" & parOulYear & "' "
        If parPlanCode <> Nothing Then StrSql &= " And MyDS.acvPlanCode Like @parPlanCode + '%' "
        ' Account kind, budget source and business code must match exactly, unlike the prefix
        ' filters on outlay and plan codes.
        If parAccKind <> Nothing Then StrSql &= " And MyDS.acvAccKind = @parAccKind  "
        If parBgtSource <> Nothing Then StrSql &= " And MyDS.acvBgtSourceCode = @parBgtSource "
        If parBizCode <> Nothing Then StrSql &= " And MyDS.acvBizCode =@parBizCode "
        ' Work user is matched by prefix on the same actMain1-then-ActMain value that is shown as
        ' acmWorkUserNo.
        If parWorkUserName <> Nothing Then StrSql &= " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) Like @parWorkUserName +'%' "
        ' Payee name tries actMain2, then actMain1, then ActMain. For example, parPayName "ABC"
        ' matches any name that starts with "ABC".
        If parPayName <> Nothing Then StrSql &= " And IsNull(IsNull(M2.acmPayName , M1.acmPayName), M.acmPayName ) Like @parPayName +'%' "
        ' actMain2 is left joined, so when a case number is set, lines with no actMain2 row drop
        ' out.
        If parCaseNo <> Nothing Then StrSql &= " And  M2.acmProdCaseNum Like @parCaseNo +'%' "
        ' The memo filter matches the text anywhere in the memo, not only at the start.
        If parMemo <> Nothing Then StrSql &= " And IsNull(IsNull(MyDS.acvMemo, M1.acmMemo), M.acmMemo) Like '%' + @parMemo +'%'"
        ' A non-zero amount matches either the line amount or the refund; 0 means no filter.
        If parPayMoney <> 0 Then StrSql &= " And  (MyDS.acvMoney=" & parPayMoney & " Or MyDS.acvAdjustMoney=" & parPayMoney & " )  "
        ' Real group numbers sort first, in descending order. Lines without a group show '' and
        ' sort after them. Within that order, rows go by pass date and then word number, newest
        ' first.
        StrSql &= " Order By (Case When Left( acpGroupNo,1)='_' Then '' Else acpGroupNo  End) Desc, MyDS.acpPassDate Desc, IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) Desc "


        ' Only the SQL text is returned. GetPayDetailDT binds the parameters and runs it.
        Return StrSql
    End Function


    ''' <summary>
    ''' 取得資料
    ''' </summary>
    ''' <param name="parAcmWordNum">年度憑證編號</param>
    Private Function GetPayDetailDT(Optional parAcmYear As Integer = 0, Optional parBDate As String = Nothing, Optional parEDate As String = Nothing,
                                Optional parOulYear As Integer = 0, Optional parOulCode As String = Nothing,
                                Optional parPlanCode As String = Nothing, Optional parAccKind As String = Nothing,
                                Optional parWorkDepCode As String = Nothing, Optional parWorkUserName As String = Nothing,
                                Optional parBgtDepCode As String = Nothing, Optional parBgtSource As String = Nothing,
                                Optional parBizCode As String = Nothing, Optional parAcmWordNum As String = Nothing,
                                Optional parMemo As String = Nothing, Optional parPayName As String = Nothing, Optional parCaseNo As String = Nothing,
                                    Optional parExchNo As String = Nothing, Optional parExchNoState As String = Nothing, Optional parGroupNo As String = Nothing, Optional parPayMoney As Double = 0) As DataTable
        ' A "year:code" value is split; for example, "112:5301" gives year 112 and code "5301". A
        ' colon in the first position is not split, and a non-numeric year makes CInt throw.
        If parOulCode <> Nothing Then
            ' A code with no colon is used as given, and parOulYear keeps the value from the query
            ' string.
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = CInt(parOulCode.Split(":")(0))
                ' Only the part after the first colon is kept; for example, "112:53:01" gives year
                ' 112 and code "53".
                parOulCode = parOulCode.Split(":")(1)
            End If
        End If
        ' Zero or negative years are replaced here before GetDetailSql runs, so GetBaseSql always
        ' receives a year already set.
        If parAcmYear <= 0 Then parAcmYear = GetWorkCYear(Nothing, 0)
        Dim dt As DataTable
        ' This query gets its own connection, which the Finally block below closes.
        Dim cn As SqlConnection = NewConn(Nothing, Nothing)
        cn.Open()
        Dim cm As SqlCommand = New SqlCommand

        Try
            Dim sqlstr As String

            ' All arguments are positional. Both GetDetailSql and GetBaseSql depend on this order,
            ' so changing either signature shifts values between filters without any compile
            ' error.
            sqlstr = GetDetailSql(parAcmYear, parBDate, parEDate,
                                parOulYear, parOulCode,
                                parPlanCode, parAccKind,
                                parWorkDepCode, parWorkUserName,
                                parBgtDepCode, parBgtSource,
                                parBizCode, parAcmWordNum,
                                parMemo, parPayName, parCaseNo,
                                parExchNo, parExchNoState, parGroupNo, parPayMoney)

            With cm
                .CommandType = CommandType.Text
                .Connection = cn
                .CommandText = sqlstr
                With .Parameters
                    ' Each parameter is added under the same "<> Nothing" test that puts its @name
                    ' into the SQL. In VB a Nothing string equals "", so an empty query-string
                    ' value means no filter. The dates are passed on unchanged and must already be
                    ' "yyyy/MM/dd".
                    If parBDate <> Nothing Then .Add(New SqlParameter("@SDate", parBDate))
                    If parEDate <> Nothing Then .Add(New SqlParameter("@EDate", parEDate))
                    ' The exchange state needs no parameter, because GetBaseSql writes its test as
                    ' fixed SQL text.
                    If parExchNo <> Nothing Then .Add(New SqlParameter("@parExchNo", parExchNo))
                    If parGroupNo <> Nothing Then .Add(New SqlParameter("@parGroupNo", parGroupNo))
                    If parAcmWordNum <> Nothing Then .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
                    If parBgtDepCode <> Nothing Then .Add(New SqlParameter("@parBgtDepCode", parBgtDepCode))
                    If parWorkDepCode <> Nothing Then .Add(New SqlParameter("@parWorkDepCode", parWorkDepCode))
                    ' parOulCode is bound after any "year:code" split above, so the filter sees
                    ' only the code part.
                    If parOulCode <> Nothing Then .Add(New SqlParameter("@parOulCode", parOulCode))
                    If parPlanCode <> Nothing Then .Add(New SqlParameter("@parPlanCode", parPlanCode))
                    If parAccKind <> Nothing Then .Add(New SqlParameter("@parAccKind", parAccKind))
                    If parBgtSource <> Nothing Then .Add(New SqlParameter("@parBgtSource", parBgtSource))
                    If parBizCode <> Nothing Then .Add(New SqlParameter("@parBizCode", parBizCode))
                    If parWorkUserName <> Nothing Then .Add(New SqlParameter("@parWorkUserName", parWorkUserName))
                    If parPayName <> Nothing Then .Add(New SqlParameter("@parPayName", parPayName))
                    If parCaseNo <> Nothing Then .Add(New SqlParameter("@parCaseNo", parCaseNo))
                    If parMemo <> Nothing Then .Add(New SqlParameter("@parMemo", parMemo))
                End With
            End With

            ' GetDbTable runs the command on the open connection and returns the rows as a
            ' DataTable.
            dt = GetDbTable(cm, Nothing, Nothing, -1)
        Catch ex As Exception
            ' The error reaches the caller only after the Finally block has disposed the command
            ' and closed the connection.
            Throw ex
        Finally
            ' The command and connection are released whether the query succeeds or throws.
            cm.Dispose()
            CloseConn(cn)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Builds the same outer query as GetDetailSql directly on the command, over GetBaseSql. It
    ''' binds the outlay year and amount as parameters, converts the dates with StrToDate, and sorts
    ''' by group number and mark date rather than pass date.
    ''' </summary>
    Private Function GetPayDetailDT2(Optional parAcmYear As Integer = 0, Optional parBDate As String = Nothing, Optional parEDate As String = Nothing,
                                Optional parOulYear As Integer = 0, Optional parOulCode As String = Nothing,
                                Optional parPlanCode As String = Nothing, Optional parAccKind As String = Nothing,
                                Optional parWorkDepCode As String = Nothing, Optional parWorkUserName As String = Nothing,
                                Optional parBgtDepCode As String = Nothing, Optional parBgtSource As String = Nothing,
                                Optional parBizCode As String = Nothing, Optional parAcmWordNum As String = Nothing,
                                Optional parMemo As String = Nothing, Optional parPayName As String = Nothing, Optional parCaseNo As String = Nothing,
                                    Optional parExchNo As String = Nothing, Optional parExchNoState As String = Nothing, Optional parGroupNo As String = Nothing, Optional parPayMoney As Double = 0) As DataTable
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = CInt(parOulCode.Split(":")(0))
                parOulCode = parOulCode.Split(":")(1)
            End If
        End If
        If parAcmYear <= 0 Then parAcmYear = GetWorkCYear(Nothing, 0)
        Dim dt As DataTable
        Dim cn As SqlConnection = NewConn(Nothing, Nothing) '---新cn:避免其他SESSION冲突
        cn.Open()
        Dim cm As SqlCommand = New SqlCommand
        With cm
            .CommandType = CommandType.Text
            .Connection = cn
            ' A new SqlCommand starts with an empty CommandText, so these appends build the whole
            ' statement in place.
            .CommandText &= " Select "
            .CommandText &= " IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) As acmWordNum,  DN.dptName as WorkDepName , PN.plnPlanName as PlanName , O.oulOutlayName as OulName "
            .CommandText &= " , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) as  acmWorkUnitNo  "
            .CommandText &= " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) as  acmWorkUserNo  "
            .CommandText &= " , IsNull(M1.acmMarkDate, M.acmMarkDate) as  acmMarkDate  "
            .CommandText &= " , MyDS.acvMoney, IsNull(IsNull(MyDS.acvMemo, M1.acmMemo), M.acmMemo) AS acvMemo  "
            .CommandText &= ", MyDS.acmYear , MyDS.acmNo, MyDS.acmNo1, MyDS.acmNo2, MyDS.acvNo,  MyDS.acvNo1,  MyDS.acvNo2,  MyDS.acpPayYear, MyDS.acpPayNo,  MyDS.acpPayNo1,  MyDS.acvSubNo,  MyDS.acvNo,  MyDS.acvSubNo1  "
            .CommandText &= " , (Case When MyDS.acpPayNo>0 and IsNull(MyDS.acpPayNo1,0)=0 Then MyDS.acvMoney Else 0 End) As 報支金額 "
            .CommandText &= " , (Case When IsNull(MyDS.acpPayNo1,0)>0 Then MyDS.acvMoney Else 0 End) As 轉正金額, MyDS.acvAdjustMoney AS 繳回款   "
            .CommandText &= " , MyDS.acvExchNo "
            .CommandText &= " , MyDS.acvExchNo1, MyDS.acvAdjustMoney "
            .CommandText &= ", (Case When Left( acpGroupNo,1)='_' Then '' Else acpGroupNo  End) As acpGroupNo "
            .CommandText &= " , MyDS.*  "
            .CommandText &= " From ( "
            .CommandText &= GetBaseSql(parEDate, parBDate, parExchNo, parExchNoState, parGroupNo, parAcmYear, parAcmWordNum)
            .CommandText &= " ) MyDS "
            .CommandText &= " Left Join actMain M On MyDS.acmYear= M.acmYear And MyDS.acmNo=M.acmNo  " &
                " Left Join actMain1 M1 On M1.acmYear = MyDS.acmYear And M1.acmNo=MyDS.acmNo And M1.acmNo1=MyDS.acmNo1 " &
                " Left Join actMain2 M2 On M2.acmYear = MyDS.acmYear And M2.acmNo=MyDS.acmNo And M2.acmNo1=MyDS.acmNo1 And M2.acmNo2=MyDS.acmNo2 "
            .CommandText &= " Left Join codPlanCode PN On PN.codCodeVer = MyDS.acvOutlayYear And PN.plnPlanCode = MyDS.acvPlanCode   "
            .CommandText &= " Left Join codOutlayCode O On O.codCodeVer = MyDS.acvOutlayYear And O.oulOutlayCode = MyDS.acvOutlayCode   "
            .CommandText &= " Left Join codDepartName DN On DN.dptCode = IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo), '')   "
            .CommandText &= " Where 1=1    "
            If parBgtDepCode <> Nothing Then .CommandText &= " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))=@parBgtDepCode "
            If parWorkDepCode <> Nothing Then .CommandText &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode "
            If parOulCode <> Nothing Then .CommandText &= " And MyDS.acvOutlayCode like @parOulCode +'%' "
            ' Here the outlay year is the parameter @parOulYear, bound below under the same > 0
            ' test.
            If parOulYear > 0 Then .CommandText &= " And MyDS.acvOutlayYear =@parOulYear "
            If parPlanCode <> Nothing Then .CommandText &= " And MyDS.acvPlanCode Like @parPlanCode + '%' "
            If parAccKind <> Nothing Then .CommandText &= " And MyDS.acvAccKind =@parAccKind  "
            If parBgtSource <> Nothing Then .CommandText &= " And MyDS.acvBgtSourceCode = @parBgtSource "
            If parBizCode <> Nothing Then .CommandText &= " And MyDS.acvBizCode =@parBizCode "
            If parWorkUserName <> Nothing Then .CommandText &= " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) Like @parWorkUserName +'%' "
            If parPayName <> Nothing Then .CommandText &= " And IsNull(IsNull(M2.acmPayName , M1.acmPayName), M.acmPayName ) Like @parPayName +'%' "
            If parCaseNo <> Nothing Then .CommandText &= " And  M2.acmProdCaseNum Like @parCaseNo +'%' "
            If parMemo <> Nothing Then .CommandText &= " And IsNull(IsNull(MyDS.acvMemo, M1.acmMemo), M.acmMemo) Like '%' + @parMemo +'%'"
            ' The amount is bound below as @parPayMoney under the same <> 0 test, and it is
            ' compared with both the line amount and the refund.
            If parPayMoney <> 0 Then .CommandText &= " And  (MyDS.acvMoney=@parPayMoney Or MyDS.acvAdjustMoney=@parPayMoney )  "

            With .Parameters
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@AcmYear", parAcmYear))  '--從BaseSql帶入
                If parBDate <> Nothing Then
                    ' Here the dates go through StrToDate before they are bound, unlike in
                    ' GetPayDetailDT.
                    parBDate = StrToDate(parBDate, 1)
                    .Add(New SqlParameter("@SDate", parBDate))
                End If
                If parEDate <> Nothing Then
                    parEDate = StrToDate(parEDate, 31)
                    .Add(New SqlParameter("@EDate", parEDate))
                End If
                If parOulYear > 0 Then .Add(New SqlParameter("@parOulYear", parOulYear))
                If parOulCode <> Nothing Then .Add(New SqlParameter("@parOulCode", parOulCode))
                If parBgtDepCode <> Nothing Then .Add(New SqlParameter("@parBgtDepCode", parBgtDepCode))  '縣府
                If parWorkDepCode <> Nothing Then .Add(New SqlParameter("@parWorkDepCode", parWorkDepCode))  '局處
                If parExchNo <> Nothing Then .Add(New SqlParameter("@parExchNo", parExchNo))  '憑證編號
                If parPlanCode <> Nothing Then .Add(New SqlParameter("@parPlanCode", parPlanCode))
                If parAccKind <> Nothing Then .Add(New SqlParameter("@parAccKind", parAccKind))
                If parWorkUserName <> Nothing Then .Add(New SqlParameter("@parWorkUserName", parWorkUserName))
                If parBgtSource <> Nothing Then .Add(New SqlParameter("@parBgtSource", parBgtSource))
                If parBizCode <> Nothing Then .Add(New SqlParameter("@parBizCode", parBizCode))
                If parAcmWordNum <> Nothing Then .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
                If parPayName <> Nothing Then .Add(New SqlParameter("@parPayName", parPayName))
                If parCaseNo <> Nothing Then .Add(New SqlParameter("@parCaseNo", parCaseNo))
                If parMemo <> Nothing Then .Add(New SqlParameter("@parMemo", parMemo))
                If parGroupNo <> Nothing Then .Add(New SqlParameter("@parGroupNo", parGroupNo))
                If parPayMoney <> 0 Then .Add(New SqlParameter("@parPayMoney", parPayMoney))
            End With
            ' Appending the sort after the parameters have been added is fine, because parameters
            ' are matched by name when the command runs. The second sort key here is acpMarkDate.
            .CommandText &= " Order By acpGroupNo Desc, MyDS.acpMarkDate Desc , IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) Desc "
        End With
        Try
            dt = GetDbTable(cm, Nothing, Nothing, -1)
        Catch ex As Exception
            Throw ex
        Finally
            cm.Dispose()
            CloseConn(cn)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Lists lines from ReportFun.GetPayDetailSQL instead of GetBaseSql, keeping only rows whose
    ''' acvMoney_ResFlag is '1' and whose acvMoney_Kind is above 10. It joins actPayVisa,
    ''' actPayVisa1, actPay and actPay1 again to get exchange numbers and group numbers. All
    ''' exchange-state, exchange-number and group filters are applied to those joined rows.
    ''' </summary>
    Private Function GetPayDetailDT1(Optional parAcmYear As Integer = 0, Optional parBDate As String = Nothing, Optional parEDate As String = Nothing,
                                Optional parOulYear As Integer = 0, Optional parOulCode As String = Nothing,
                                Optional parPlanCode As String = Nothing, Optional parAccKind As String = Nothing,
                                Optional parWorkDepCode As String = Nothing, Optional parWorkUserName As String = Nothing,
                                Optional parBgtDepCode As String = Nothing, Optional parBgtSource As String = Nothing,
                                Optional parBizCode As String = Nothing, Optional parAcmWordNum As String = Nothing,
                                Optional parMemo As String = Nothing, Optional parPayName As String = Nothing, Optional parCaseNo As String = Nothing,
                                     Optional parExchNo As String = Nothing, Optional parExchNoState As String = Nothing, Optional parGroupNo As String = Nothing, Optional parPayMoney As Double = 0) As DataTable
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = CInt(parOulCode.Split(":")(0))
                parOulCode = parOulCode.Split(":")(1)
            End If
        End If
        If parAcmYear <= 0 Then parAcmYear = GetWorkCYear(Nothing, 0)
        Dim dt As DataTable
        Dim cn As SqlConnection = NewConn(Nothing, Nothing) '---新cn:避免其他SESSION冲突
        cn.Open()
        Dim cm As SqlCommand = New SqlCommand
        With cm
            .CommandType = CommandType.Text
            .Connection = cn
            .CommandText &= " Select "
            ' The word number here is M.acmWordNum itself, with no top or source fallback. The
            ' parAcmWordNum filter compares against the same column.
            .CommandText &= " M.acmWordNum,  DN.dptName as WorkDepName , PN.plnPlanName as PlanName , O.oulOutlayName as OulName "
            .CommandText &= " , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) as  acmWorkUnitNo  "
            .CommandText &= " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) as  acmWorkUserNo  "
            .CommandText &= " , IsNull(M1.acmMarkDate, M.acmMarkDate) as  acmMarkDate  "
            .CommandText &= " , MyDS.acvMoney, IsNull(IsNull(MyDS.acvMemo, M1.acmMemo), M.acmMemo) AS acvMemo  "
            .CommandText &= ", MyDS.acmYear , MyDS.acmNo, MyDS.acmNo1, MyDS.acmNo2, MyDS.acvNo,  MyDS.acvNo1,  MyDS.acvNo2,  MyDS.acpPayYear, MyDS.acpPayNo,  MyDS.acpPayNo1,  MyDS.acvSubNo,  MyDS.acvNo,  MyDS.acvSubNo1  "
            ' PVMoney and PV1Money come from ReportFun.GetPayDetailSQL's result and are shown
            ' without change.
            .CommandText &= " , PVMoney As 報支金額 "
            .CommandText &= " , PV1Money As 轉正金額 "
            ' The refund counts only for kind-12 lines whose ActMain year equals the pay year; all
            ' other lines show 0.
            .CommandText &= " , (CASE WHEN MyDS.acvMoney_Kind=12 AND M.acmYear=MyDS.acpPayYear THEN MyDS.acvAdjustMoney ELSE 0 END) AS 繳回款 " 'GBA_ActTran的資料應該只會到accyear同樣的代碼
            ' Advance lines take the exchange number from actPayVisa, and settlement lines take it
            ' from actPayVisa1.
            .CommandText &= " , (Case When IsNull(MyDS.acpPayNo1,0) = 0  Then MyPV.acvExchNo Else MyPV1.acvExchNo End ) As acvExchNo "
            ' The group number comes from actPay for lines without acpPayNo1 and from actPay1
            ' otherwise. When the joined header has no group, '' is shown.
            .CommandText &= " , MyPV1.acvExchNo1, MyPV1.acvAdjustMoney  , ( Case When IsNull(MyDS.acpPayNo1,0) = 0  Then ISNULL(MyP.acpGroupNo,'')  Else ISNULL(MyP1.acpGroupNo,'')  End ) AS acpGroupNo "
            .CommandText &= " , MyDS.*  "
            .CommandText &= " From ( "
            ' parEDate is passed before parBDate, and the year is passed as parAcmYear. The other
            ' arguments are fixed values.
            .CommandText &= ReportFun.GetPayDetailSQL(parEDate, parBDate, 3, parAcmYear, True, True, True, True, True, Nothing, 5, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            .CommandText &= " ) MyDS "
            .CommandText &= " Left Join actMain M On MyDS.acmYear= M.acmYear And MyDS.acmNo=M.acmNo  " &
            " Left Join actMain1 M1 On M1.acmYear = MyDS.acmYear And M1.acmNo=MyDS.acmNo And M1.acmNo1=MyDS.acmNo1 " &
            " Left Join actMain2 M2 On M2.acmYear = MyDS.acmYear And M2.acmNo=MyDS.acmNo And M2.acmNo1=MyDS.acmNo1 And M2.acmNo2=MyDS.acmNo2 "
            .CommandText &= " Left Join codPlanCode PN On PN.codCodeVer = MyDS.acvOutlayYear And PN.plnPlanCode = MyDS.acvPlanCode   "
            .CommandText &= " Left Join codOutlayCode O On O.codCodeVer = MyDS.acvOutlayYear And O.oulOutlayCode = MyDS.acvOutlayCode   "
            .CommandText &= " Left Join codDepartName DN On DN.dptCode = IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo), '')   "
            ' IsNull(...,0) lets a NULL key column match a row stored with 0. The last condition
            ' joins actPayVisa only for lines without acpPayNo1.
            .CommandText &= " Left Join actPayVisa MyPV On MyPV.acmYear   = MyDS.acmYear " &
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
            ' actPayVisa1 is joined on the full settlement key. For a row whose acpPayNo1 is NULL,
            ' IsNull turns it into 0, so a match is found only where a row is stored with
            ' acpPayNo1 0.
            .CommandText &= " Left Join actPayVisa1 MyPV1 On MyPV1.acmYear       = MyDS.acmYear " &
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
            ' actPay needs only year, acmNo, pay year and pay number, and it is joined only for
            ' rows without acpPayNo1.
            .CommandText &= " Left Join actPay MyP On MyP.acmYear       = MyDS.acmYear " &
            " And MyP.acmNo      = IsNull(MyDS.acmNo, 0) " &
            " And MyP.acpPayYear = IsNull(MyDS.acpPayYear, 0) " &
            " And MyP.acpPayNo   = IsNull(MyDS.acpPayNo, 0) " &
            " And IsNull(MyDS.acpPayNo1,0) = 0  "
            ' actPay1 adds acpPayNo1 to the key, so each settlement number finds its own header.
            .CommandText &= " Left Join actPay1 MyP1 On MyP1.acmYear       = MyDS.acmYear " &
            " And MyP1.acmNo      = IsNull(MyDS.acmNo, 0) " &
            " And MyP1.acpPayYear = IsNull(MyDS.acpPayYear, 0) " &
            " And MyP1.acpPayNo   = IsNull(MyDS.acpPayNo, 0) " &
            " And MyP1.acpPayNo1  = IsNull(MyDS.acpPayNo1, 0) "
            ' Only rows with acvMoney_ResFlag '1' and acvMoney_Kind above 10 are listed.
            .CommandText &= " Where MyDS.acmYear=@parAcmYear " & " And acvMoney_ResFlag='1' " & " And acvMoney_Kind>10 "
            If parBgtDepCode <> Nothing Then .CommandText &= " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))=@parBgtDepCode "
            If parWorkDepCode <> Nothing Then .CommandText &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode "
            If parOulCode <> Nothing Then .CommandText &= " And MyDS.acvOutlayCode like @parOulCode +'%' "
            If parOulYear > 0 Then .CommandText &= " And MyDS.acvOutlayYear =@parOulYear "
            If parPlanCode <> Nothing Then .CommandText &= " And MyDS.acvPlanCode Like @parPlanCode + '%' "
            If parAccKind <> Nothing Then .CommandText &= " And MyDS.acvAccKind =@parAccKind  "
            If parWorkUserName <> Nothing Then .CommandText &= " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) Like @parWorkUserName +'%' "
            If parBgtSource <> Nothing Then .CommandText &= " And MyDS.acvBgtSourceCode = @parBgtSource "
            If parBizCode <> Nothing Then .CommandText &= " And MyDS.acvBizCode =@parBizCode "
            If parAcmWordNum <> Nothing Then .CommandText &= " And M.acmWordNum =@parAcmWordNum "
            If parPayName <> Nothing Then .CommandText &= " And IsNull(IsNull(M2.acmPayName , M1.acmPayName), M.acmPayName ) Like @parPayName +'%' "
            If parCaseNo <> Nothing Then .CommandText &= " And  M2.acmProdCaseNum Like @parCaseNo +'%' "
            ' The memo chain is longer here: line memo, then settlement header, advance header,
            ' actMain1 and ActMain.
            If parMemo <> Nothing Then .CommandText &= " And IsNull(IsNull(IsNull(IsNull(MyDS.acvMemo, MyP1.acpMemo), MyP.acpMemo), M1.acmMemo), M.acmMemo) Like '%' + @parMemo +'%'"

            ' In this variant only a positive amount filters, and it is compared with PVMoney or
            ' PV1Money.
            If parPayMoney > 0 Then .CommandText &= " And  (PVMoney=@parPayMoney Or PV1Money=@parPayMoney )  "
            ' IsNull prefers the settlement header's group. When no actPay1 row was joined,
            ' actPay's group is used.
            If parGroupNo <> Nothing Then .CommandText &= " And IsNull(MyP1.acpGroupNo, MyP.acpGroupNo) = @parGroupNo "
            If parExchNo <> Nothing Then
                ' A row passes if any one of its three exchange numbers equals @parExchNo.
                .CommandText &= " And ( MyPV.acvExchNo =@parExchNo Or MyPV1.acvExchNo =@parExchNo Or MyPV1.acvExchNo1 =@parExchNo )"    '--憑證不論是報支，或轉正繳回，產生的交易計價是相同的
            Else
                If parExchNoState = "2" Then '-- 2:已產生交易計價
                    .CommandText &= " And ( MyPV.acvExchNo Like '_%' Or MyPV1.acvExchNo  Like '_%' Or MyPV1.acvExchNo1  Like '_%' )"
                ElseIf parExchNoState = "1" Then '---1:未產生
                    ' IsNull(MyPV1.acmYear,0)>0 tests whether the actPayVisa1 join found a row.
                    .CommandText &= " And ( IsNull(MyPV.acvExchNo,'') Not Like '_%' Or" & " (  IsNull(MyPV1.acmYear,0)>0 " & " And ( IsNull(MyPV1.acvExchNo,'') Not Like '_%' Or IsNull(MyPV1.acvExchNo1,'')  Not Like '_%' )) )  "
                End If
            End If

            ' @parAcmYear is used by the WHERE clause above. Both year names are bound to the same
            ' value.
            With .Parameters
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@AcmYear", parAcmYear))  '--從BaseSql帶入
                ' The dates are bound as given here, without StrToDate.
                If parBDate <> Nothing Then .Add(New SqlParameter("@SDate", parBDate))
                If parEDate <> Nothing Then .Add(New SqlParameter("@EDate", parEDate))
                If parOulYear > 0 Then .Add(New SqlParameter("@parOulYear", parOulYear))
                If parOulCode <> Nothing Then .Add(New SqlParameter("@parOulCode", parOulCode))
                If parBgtDepCode <> Nothing Then .Add(New SqlParameter("@parBgtDepCode", parBgtDepCode))  '縣府
                If parWorkDepCode <> Nothing Then .Add(New SqlParameter("@parWorkDepCode", parWorkDepCode))  '局處
                If parExchNo <> Nothing Then .Add(New SqlParameter("@parExchNo", parExchNo))  '憑證編號
                If parPlanCode <> Nothing Then .Add(New SqlParameter("@parPlanCode", parPlanCode))
                If parAccKind <> Nothing Then .Add(New SqlParameter("@parAccKind", parAccKind))
                If parWorkUserName <> Nothing Then .Add(New SqlParameter("@parWorkUserName", parWorkUserName))
                If parBgtSource <> Nothing Then .Add(New SqlParameter("@parBgtSource", parBgtSource))
                If parBizCode <> Nothing Then .Add(New SqlParameter("@parBizCode", parBizCode))
                If parAcmWordNum <> Nothing Then .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
                If parPayName <> Nothing Then .Add(New SqlParameter("@parPayName", parPayName))
                If parCaseNo <> Nothing Then .Add(New SqlParameter("@parCaseNo", parCaseNo))
                If parMemo <> Nothing Then .Add(New SqlParameter("@parMemo", parMemo))
                If parGroupNo <> Nothing Then .Add(New SqlParameter("@parGroupNo", parGroupNo))
                If parPayMoney > 0 Then .Add(New SqlParameter("@parPayMoney", parPayMoney))
            End With
            .CommandText &= " Order By acpGroupNo Desc,  M.acmWordNum Desc "
        End With
        ' This Try has no Catch, so an error goes straight to the caller after the command and
        ' connection have been released.
        Try
            dt = GetDbTable(cm, Nothing, Nothing, -1)
        Finally
            cm.Dispose()
            CloseConn(cn)
        End Try

        Return dt
    End Function

    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub

    '--------------每頁都必備
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        ' Header, footer and pager rows are skipped, so only data rows have cell 1 HTML-encoded
        ' and passed through BaseBiz.WDateToCDate.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Or
            e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.EditItem Then
            ' The encoded text is converted and written back into the same cell, replacing what
            ' the bound column produced.
            e.Item.Cells(1).Text = BaseBiz.WDateToCDate(Server.HtmlEncode(e.Item.Cells(1).Text))
        End If
    End Sub

    ''' <summary>
    ''' Handles a pager click by reloading every matching line and rebinding at the requested page.
    ''' </summary>
    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        ' The index is set before the reload, because the page-count check below may lower it.
        DataGrid1.CurrentPageIndex = e.NewPageIndex
        ' The data is reloaded from the query string on every page change. The totals are not
        ' recomputed, because this is a postback.
        Dim DT As DataTable = LoadDataSet()

        ' The page count rounds up; for example, 45 rows with PageSize 20 gives 2 plus 1, which is
        ' 3 pages. A requested index past the last page moves to the last one, or to the first when
        ' no rows are left, which covers data that shrank since the pager was drawn.
        Dim vPageCount As Integer = DT.Rows.Count \ DataGrid1.PageSize
        If DT.Rows.Count Mod DataGrid1.PageSize > 0 Then vPageCount += 1
        If (e.NewPageIndex > vPageCount - 1) Then
            DataGrid1.CurrentPageIndex = Math.Max(vPageCount - 1, 0)
        End If
        ' The new table replaces the old source, and DataBind runs ItemDataBound again for the
        ' rows of the new page.
        DataGrid1.DataSource = DT
        DataGrid1.DataBind()
    End Sub

    ''' <summary>
    ''' Writes one line's exchange numbers back to the row with exactly this key, on the caller's
    ''' command and inside the caller's transaction. An omitted Integer is 0, which selects the
    ''' advance table.
    ''' </summary>
    Private Sub UpdatePayActVisa(ByVal parSqlCm As SqlCommand, ByVal parAccNo As String, ByVal parTableName As String,
            ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcmNo2 As Integer,
            ByVal parAcvNo As Integer, ByVal parAcvNo1 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvSubNo As Integer,
            Optional ByVal parAcpPayNo1 As Integer = Nothing, Optional ByVal parAcvSubNo1 As Integer = Nothing,
            Optional ByVal parAccNo1 As String = Nothing)
        With parSqlCm
            ' Parameters are cleared first because the caller reuses one command for every line.
            If .Parameters.Count > 0 Then .Parameters.Clear()
            ' actPayVisa1 and its two extra key columns are used only when both acpPayNo1 and
            ' acvSubNo1 are above 0. Otherwise the row in actPayVisa is updated.
            .CommandText = " Update " & IIf(parAcpPayNo1 > 0 And parAcvSubNo1 > 0, "actPayVisa1", "actPayVisa") & " Set  " &
                                " acvExchNo = @parAccNo "
            ' Clearing the advance number also clears acvTranID.
            If parAccNo = "" Then .CommandText &= " , acvTranID = Null "
            '--轉正
            If parAcpPayNo1 > 0 And parAcvSubNo1 > 0 Then
                ' acvExchNo1 is written only for settlement rows. For advance rows the statement
                ' sets acvExchNo alone.
                .CommandText &= " , acvExchNo1= @parAccNo1 "
                ' For example, a settlement row saved with its first box "A1" and its second box
                ' empty sets acvExchNo and acvExchNo1, clears acvTranID1 and keeps acvTranBNo.
                If parAccNo1 = "" Then .CommandText &= " , acvTranID1 = Null "
            End If
            ' acvTranBNo is cleared only when both numbers are empty. A Nothing parAccNo1 counts
            ' as empty too, because VB treats Nothing as equal to "".
            If parAccNo = "" AndAlso parAccNo1 = "" Then .CommandText &= " , acvTranBNo = Null "
            ' The key is compared column by column, so only rows with exactly these values change.
            ' If nothing matches, ExecuteNonQuery affects no rows and raises no error.
            .CommandText &= " Where acmYear    = @parAcmYear " &
                                    " And acmNo      = @parAcmNo " &
                                    " And acmNo1     = @parAcmNo1 " &
                                    " And acmNo2     = @parAcmNo2 " &
                                    " And acvNo      = @parAcvNo " &
                                    " And acvNo1     = @parAcvNo1 " &
                                    " And acvNo2     = @parAcvNo2 " &
                                    " And acpPayYear = @parAcpPayYear " &
                                    " And acpPayNo   = @parAcpPayNo " &
                                    " And acvSubNo   = @parAcvSubNo "
            '--轉正
            If parAcpPayNo1 > 0 And parAcvSubNo1 > 0 Then
                .CommandText &= " And acpPayNo1  = @paracpPayNo1" & " And acvSubNo1  = @parAcvSubNo1 "
            End If

            With .Parameters
                ' An empty advance number is sent as DBNull, so acvExchNo becomes NULL.
                .Add(New SqlParameter("@parAccNo", IIf(parAccNo = "", DBNull.Value, parAccNo)))
                ' The key values arrive as Integers. BtnSave passes Val results, which VB converts
                ' to Integer when it makes the call.
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlParameter("@parAcmNo2", parAcmNo2))
                .Add(New SqlParameter("@parAcvNo", parAcvNo))
                .Add(New SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlParameter("@parAcvNo2", parAcvNo2))
                .Add(New SqlParameter("@parAcpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@parAcpPayNo", parAcpPayNo))
                .Add(New SqlParameter("@parAcvSubNo", parAcvSubNo))
                '--轉正
                If parAcpPayNo1 > 0 And parAcvSubNo1 > 0 Then
                    .Add(New SqlParameter("@parAcpPayNo1", parAcpPayNo1))
                    .Add(New SqlParameter("@parAcvSubNo1", parAcvSubNo1))
                    ' acvExchNo1 receives the text as given, so a cleared settlement box stores an
                    ' empty string rather than NULL.
                    .Add(New SqlParameter("@parAccNo1", parAccNo1))
                End If
            End With
            ' Runs inside the caller's transaction. An error here reaches BtnSave, which rolls
            ' back every line written so far.
            .ExecuteNonQuery()
        End With
    End Sub

    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        ' Saves every changed grid line in one transaction on a new connection. The grid is not
        ' reloaded afterwards.
        Dim cn As SqlConnection = NewConn(Nothing, Nothing)
        cn.Open()
        Dim cm As SqlCommand = cn.CreateCommand
        cm.CommandType = Data.CommandType.Text
        ' The transaction begins only after the connection is open. It stays open until the Commit
        ' or Rollback below.
        Dim tran As SqlTransaction = cn.BeginTransaction()
        cm.Connection = cn
        ' A command on a connection with an open local transaction must carry that transaction or
        ' ADO.NET refuses to run it. This one command is reused for every line.
        cm.Transaction = tran
        Try
            Dim vRowI As Integer
            With DataGrid1
                ' DataGrid1.Items holds only the rows of the current page, so a save covers the
                ' lines shown on that page. An empty bound cell usually renders as "&nbsp;", which
                ' Val reads as 0; advance lines therefore pass 0 for both settlement keys and
                ' update actPayVisa.
                For vRowI = 0 To .Items.Count - 1
                    ' A line is written only when either box's trimmed text differs from its
                    ' trimmed ToolTip, so untouched lines and whitespace-only edits cause no
                    ' update. The untrimmed Text is what gets saved.
                    If Trim(CType(.Items(vRowI).FindControl("TBdgAccNo"), TextBox).ToolTip) <> Trim(CType(.Items(vRowI).FindControl("TBdgAccNo"), TextBox).Text) OrElse Trim(CType(.Items(vRowI).FindControl("TBdgOffSetAccNo"), TextBox).ToolTip) <> Trim(CType(.Items(vRowI).FindControl("TBdgOffSetAccNo"), TextBox).Text) Then
                        ' These cell indexes must match the grid's column layout. Cell 2 is the
                        ' year, and cells 14 to 24 are acmNo, acmNo1, acmNo2, acvNo, acvNo1,
                        ' acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1 and acvSubNo1, in the
                        ' order UpdatePayActVisa takes them. Val turns empty or non-numeric cell
                        ' text into 0 and stops at the first non-digit, so "1,234" reads as 1.
                        Call UpdatePayActVisa(cm, CType(.Items(vRowI).FindControl("TBdgAccNo"), TextBox).Text, "actPayVisa",
                                          Val(.Items(vRowI).Cells(2).Text),
                                          Val(.Items(vRowI).Cells(14).Text), Val(.Items(vRowI).Cells(15).Text), Val(.Items(vRowI).Cells(16).Text),
                                          Val(.Items(vRowI).Cells(17).Text), Val(.Items(vRowI).Cells(18).Text), Val(.Items(vRowI).Cells(19).Text),
                                          Val(.Items(vRowI).Cells(20).Text), Val(.Items(vRowI).Cells(21).Text), Val(.Items(vRowI).Cells(22).Text),
                                          Val(.Items(vRowI).Cells(23).Text), Val(.Items(vRowI).Cells(24).Text), CType(.Items(vRowI).FindControl("TBdgOffSetAccNo"), TextBox).Text)
                    End If
                Next
            End With
            ' Commit is reached only after every changed line has been written.
            tran.Commit()
        Catch ex As Exception
            ' A failure on any line rolls back the lines already written in this click and shows
            ' the message, so a save keeps all changed lines or none.
            tran.Rollback()
            ' Show is called after the rollback has finished, so the message appears with nothing
            ' from this click saved.
            Call Show(ex.Message)
        Finally
            ' Cleanup runs after either Commit or Rollback, and it always closes the connection
            ' this click opened.
            cm.Dispose()
            tran.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    Private Sub GetGroupNoPayMoney(ByVal parSqlCm As SqlCommand, ByVal parGroupNo As String, Optional ByVal parCn As SqlConnection = Nothing)
        Dim strSql As String
        strSql &= "  Select Sum(acvMoney) As PayTotalMoney From actPayVisa PVD " & vbCrLf &
                 " Join actPay PD On PD.acmYear=PVD.acmYear And PD.acmNo=PVD.acmNo " & vbCrLf &
                " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo =PVD.acpPayNo " &
                " Where   IsNull( PD.acpGroupNo,'') = @parGroupNo   "
    End Sub

    Private Sub GetGroupNoOffSetMoney(ByVal parSqlCm As SqlCommand, ByVal parGroupNo As String, Optional ByVal parCn As SqlConnection = Nothing)
        Dim strSql As String
        '--報支
        strSql &= ", ( Select Sum(acvMoney) From actPayVisa PVD " & vbCrLf &
                 " Join actPay PD On PD.acmYear=PVD.acmYear And PD.acmNo=PVD.acmNo " & vbCrLf &
                " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo =PVD.acpPayNo " &
                " Where   IsNull( PD.acpGroupNo,'') = @parGroupNo ) As PayTotalMoney "
        '--轉正
        strSql &= ", ( Select Sum(acvMoney) From actPayVisa1 PVD1 " & vbCrLf &
                 " Join actPay PD1 On PD1.acmYear=PVD1.acmYear And PD1.acmNo=PVD1.acmNo " & vbCrLf &
                " And PD1.acpPayYear=PVD1.acpPayYear And PD1.acpPayNo =PVD1.acpPayNo " &
                " Where   IsNull( PD1.acpGroupNo,'') = @parGroupNo ) As OffsetTotalMoney "
        strSql &= ", ( Select Sum(acvAdjustMoney) From actPayVisa1 PVD1 " & vbCrLf &
                 " Join actPay PD1 On PD1.acmYear=PVD1.acmYear And PD1.acmNo=PVD1.acmNo " & vbCrLf &
                " And PD1.acpPayYear=PVD1.acpPayYear And PD1.acpPayNo =PVD1.acpPayNo " &
                " Where   IsNull( PD1.acpGroupNo,'') = @parGroupNo ) As PayBackTotalMoney "
    End Sub

    Private Sub GetGroupNoPayBackMoney(ByVal parSqlCm As SqlCommand, ByVal parGroupNo As String, Optional ByVal parCn As SqlConnection = Nothing)
        Dim strSql As String
        '--報支
        strSql &= ", ( Select Sum(acvMoney) From actPayVisa PVD " & vbCrLf &
                 " Join actPay PD On PD.acmYear=PVD.acmYear And PD.acmNo=PVD.acmNo " & vbCrLf &
                " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo =PVD.acpPayNo " &
                " Where   IsNull( PD.acpGroupNo,'') = @parGroupNo ) As PayTotalMoney "
        '--轉正
        strSql &= ", ( Select Sum(acvMoney) From actPayVisa1 PVD1 " & vbCrLf &
                 " Join actPay PD1 On PD1.acmYear=PVD1.acmYear And PD1.acmNo=PVD1.acmNo " & vbCrLf &
                " And PD1.acpPayYear=PVD1.acpPayYear And PD1.acpPayNo =PVD1.acpPayNo " &
                " Where   IsNull( PD1.acpGroupNo,'') = @parGroupNo ) As OffsetTotalMoney "
        strSql &= ", ( Select Sum(acvAdjustMoney) From actPayVisa1 PVD1 " & vbCrLf &
                 " Join actPay PD1 On PD1.acmYear=PVD1.acmYear And PD1.acmNo=PVD1.acmNo " & vbCrLf &
                " And PD1.acpPayYear=PVD1.acpPayYear And PD1.acpPayNo =PVD1.acpPayNo " &
                " Where   IsNull( PD1.acpGroupNo,'') = @parGroupNo ) As PayBackTotalMoney "
    End Sub

    ''' <summary>
    ''' 取得資料
    ''' </summary>
    ''' <param name="parAcmWordNum">年度憑證編號</param>
    Private Function GetPayDetailDT11(Optional parAcmYear As Integer = 0, Optional parBDate As String = Nothing, Optional parEDate As String = Nothing,
                                Optional parOulYear As Integer = 0, Optional parOulCode As String = Nothing,
                                Optional parPlanCode As String = Nothing, Optional parAccKind As String = Nothing,
                                Optional parWorkDepCode As String = Nothing, Optional parWorkUserName As String = Nothing,
                                Optional parBgtDepCode As String = Nothing, Optional parBgtSource As String = Nothing,
                                Optional parBizCode As String = Nothing, Optional parAcmWordNum As String = Nothing,
                                Optional parMemo As String = Nothing, Optional parPayName As String = Nothing, Optional parCaseNo As String = Nothing,
                                Optional parExchNo As String = Nothing, Optional parExchNoState As String = Nothing, Optional parGroupNo As String = Nothing, Optional parPayMoney As Double = 0) As DataTable
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = CInt(parOulCode.Split(":")(0))
                parOulCode = parOulCode.Split(":")(1)
            End If
        End If
        If parAcmYear <= 0 Then parAcmYear = GetWorkCYear(Nothing, 0)
        ' Like the other loaders, this one opens its own connection for the single query.
        Dim dt As DataTable
        Dim cn As SqlConnection = NewConn(Nothing, Nothing) '---新cn:避免其他SESSION冲突
        cn.Open()
        Dim cm As SqlCommand = New SqlCommand
        With cm
            .CommandType = CommandType.Text
            .Connection = cn
            ' Returns the plain GetBaseSql columns with no names or amount columns added. Only the
            ' date, word number, exchange number and group filters apply.
            .CommandText &= " Select "
            .CommandText &= "  MyDS.*  "
            .CommandText &= " From ( "
            ' The end date is passed first, as GetBaseSql expects. The exchange state is turned
            ' into fixed SQL text inside GetBaseSql.
            .CommandText &= GetBaseSql(parEDate, parBDate, parExchNo, parExchNoState, parGroupNo, parAcmYear, parAcmWordNum)
            .CommandText &= " ) MyDS "
            .CommandText &= " Where 1=1    "
            With .Parameters
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@AcmYear", parAcmYear))  '--從BaseSql帶入
                If parBDate <> Nothing Then
                    ' The start date goes through StrToDate before it is bound, as in
                    ' GetPayDetailDT2.
                    parBDate = StrToDate(parBDate, 1)
                    .Add(New SqlParameter("@SDate", parBDate))
                End If
                If parEDate <> Nothing Then
                    parEDate = StrToDate(parEDate, 31)
                    .Add(New SqlParameter("@EDate", parEDate))
                End If
                ' Each of these three is bound only when it is given, which matches the tests
                ' GetBaseSql uses to write the @ name.
                If parAcmWordNum <> Nothing Then .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
                If parExchNo <> Nothing Then .Add(New SqlParameter("@parExchNo", parExchNo))
                If parGroupNo <> Nothing Then .Add(New SqlParameter("@parGroupNo", parGroupNo))
            End With
        End With
        Try
            ' The rows come back in no set order, because GetBaseSql has no ORDER BY and none is
            ' added here.
            dt = GetDbTable(cm, Nothing, Nothing, -1)
        Catch ex As Exception
            Throw ex
        Finally
            cm.Dispose()
            CloseConn(cn)
        End Try

        Return dt
    End Function

End Class
