Imports DB.Base.BIZ.BaseBiz
Imports DB.SystemData.DAT
Imports DB.BasicData.DAT
Imports DB.BasicData.DAT.BasicDataDT
Imports DB.LSBAct.DAT
Imports DB.LSBAct.DAT.BaseCodeDT
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.StrFun
Imports ToolsFun.MsDbFun

Partial Public Class FrmFindData
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' When it equals "2", LoadPlanData and GetPreviousPlan skip the filter on the selected budget
    ''' department; any other value, including Nothing, filters by DDLBgtDep.
    ''' </summary>
    Private strModFlag As String
    Private strRptFlag As String
    ''' <summary>
    ''' Defaults for the current user, read from Session at the start of every request; intDefYear
    ''' is a year 1911 less than the matching Today.Year value.
    ''' </summary>
    Private intDefYear As Integer, intDefMonth As Integer, strDefDepNo As String, strDefUserNo As String, strDefUserName As String, strDefDepName As String, strDefRankNo As String, strDefTeamNo As String, strDefTeamName As String, strLoginDepName As String, strLoginUserName As String, strLoginDepNo As String, strLoginUserNo As String
    ''' <summary>
    ''' Page name from the TargetPage query parameter; when absent, BtnPrint_Click sends the report
    ''' to FrmVoucher.aspx.
    ''' </summary>
    Private strDefTargetPage As String
    ''' <summary>
    ''' Page_Load reads the session defaults on every request, because page fields do not survive
    ''' between requests, but fills the controls only on first load. Order matters: DDLBgtDep must
    ''' be filled before LoadBizData and LoadPlanData, which read its SelectedValue. DDLPlan must be
    ''' filled before LoadOulData, which splits DDLPlan's selected value.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'Put user code to initialize the page here
        intDefYear = CType(Session("Default_Year"), Integer)
        intDefMonth = CType(Session("Default_Month"), Integer)
        strDefDepNo = CType(Session("Default_UnitNo"), String)
        strDefUserNo = CType(Session("Default_UserNo"), String)
        strDefUserName = CType(Session("Default_UserName"), String)
        strDefDepName = CType(Session("Default_UnitName"), String)
        strDefRankNo = CType(Session("Default_RankNo"), String)
        strDefTeamNo = CType(Session("default_TeamNo"), String)
        strDefTeamName = CType(Session("default_TeamName"), String)
        strLoginDepName = CType(Session("Login_UnitName"), String)
        strLoginUserName = CType(Session("Login_UserName"), String)
        strLoginDepNo = CType(Session("Login_UnitNo"), String)
        strLoginUserNo = CType(Session("Login_UserNo"), String)
        strDefTargetPage = Request.QueryString("TargetPage")

        If Not IsPostBack Then
            ' The start date is always January 1 of the default year; adding 1911 gives the year
            ' in the form Today.Year uses, e.g. 112 becomes "2023/01/01" before WDateToCDate
            ' converts it.
            TBBDate.Text = WDateToCDate(CStr(intDefYear + 1911) & "/" & "01" & "/01")
            ' The end date depends on how the default year compares with the current year: a later
            ' year ends on January 31, an earlier year on December 31, and the current year on the
            ' last day of the default month.
            If intDefYear > Today.Year - 1911 Then
                TBEDate.Text = WDateToCDate(CStr(intDefYear + 1911) & "/" & "01" & "/31")
            ElseIf intDefYear < Today.Year - 1911 Then
                TBEDate.Text = WDateToCDate(CStr(intDefYear + 1911) & "/" & "12" & "/31")
            Else
                ' Example: default year 113, month 2 gives DaysInMonth(2024, 2) = 29, so
                ' "2024/2/29"; the month here is not zero-padded, unlike the two branches above.
                TBEDate.Text = WDateToCDate(CStr(intDefYear + 1911) & "/" & CStr(intDefMonth) & "/" & CStr(Date.DaysInMonth(intDefYear + 1911, intDefMonth)))

            End If

            WebDDListFun.SetItems(DDLTeamName, GetTeamDT(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing), "......", Nothing, False, False)
            LoadYearData()
            WebDDListFun.SetItems(DDLBgtDep, GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            WebDDListFun.SetItems(DDLWorkDep, GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            WebDDListFun.SetItems(DDLAccKind, GetAccKindDT(Nothing, Nothing, Nothing, Nothing, Nothing), "......", Nothing, False, True)
            ' Budget sources are limited to the default year; the other lists pass Nothing for
            ' that year argument.
            WebDDListFun.SetItems(DDLBgtSource, GetBgtSourceDT(Nothing, intDefYear, Nothing, Nothing, 1, Nothing, Nothing, Nothing, Nothing), "......", Nothing, False, True)
            LoadBizData()
            LoadPlanData()
            LoadOulData()

        End If
    End Sub

    ''' <summary>
    ''' Puts only the default year into DDLAcmYear, so BtnPrint_Click always sends intDefYear as
    ''' AcmYear.
    ''' </summary>
    Private Sub LoadYearData()
        Dim itmX As ListItem
        DDLAcmYear.Items.Clear()
        itmX = New ListItem
        itmX.Value = intDefYear
        itmX.Text = intDefYear
        DDLAcmYear.Items.Add(itmX)
    End Sub

    ''' <summary>
    ''' Business list for the default year and the budget department currently selected; it must run
    ''' after DDLBgtDep is filled.
    ''' </summary>
    Private Sub LoadBizData()
        WebDDListFun.SetItems(DDLBiz, GetDepBizDT(Nothing, intDefYear, Nothing, DDLBgtDep.SelectedValue, Nothing), "......", Nothing, False, True)
    End Sub

    Private Sub LoadPlanData()
        Dim strMaxDate As String

        ' December 31 of the default year, e.g. 112 gives "2023/12/31", passed as the upper date
        ' bound for plans.
        strMaxDate = CStr(intDefYear + 1911) & "/12/31"
        If strModFlag = "2" Then
            WebDDListFun.SetItems(DDLPlan, GetDepPlanDT(Nothing, 0, intDefYear _
              , Nothing, strMaxDate, 1, ":", False, 2, Nothing, Nothing, False, False), "......", Nothing, False, True)
        Else
            WebDDListFun.SetItems(DDLPlan, GetDepPlanDT(Nothing, intDefYear, DDLBgtDep.SelectedValue _
              , Nothing, strMaxDate, 1, ":", False, 2, Nothing, Nothing, False, False), "......", Nothing, False, True)
        End If

        ' Called after the list is filled so the plans found by the SQL are added as extra items
        ' after the loaded ones.
        GetPreviousPlan()
    End Sub

    ''' <summary>
    ''' Rebuilds the outlay list for the plan selected in DDLPlan; when parOulCode is given,
    ''' reselects that outlay among the new items.
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        Dim iOutYr As Integer = 0
        Dim strPlanCode As String = ""
        Dim strtemp As String()


        ' Plan values have the form "year:code", e.g. "112:P01" gives iOutYr 112 and strPlanCode
        ' "P01"; values without exactly one colon, such as the "A" and "B" items from
        ' GetPreviousPlan, leave year 0 and an empty code.
        If DDLPlan.SelectedValue <> "" Then
            strtemp = DDLPlan.SelectedValue.Split(CChar(":"))
            If UBound(strtemp) = 1 Then
                iOutYr = CInt(Val(strtemp(0)))
                strPlanCode = strtemp(1)
            Else
                iOutYr = 0
                strPlanCode = ""
            End If
        End If


        Dim strMaxDate As String
        strMaxDate = CStr(intDefYear + 1911) & "/12/31"
        ' A missing year falls back to the default year, so the outlay query never receives year
        ' 0.
        If iOutYr = 0 Then iOutYr = intDefYear
        ' The select fragment makes each value "version:outlayCode" and each text the outlay code,
        ' three spaces and the name; BtnPrint_Click later splits that value on the colon.
        WebDDListFun.SetItems(DDLOul, GetDepPlanOutlayDT(" DISTINCT " &
                                                         " LTRIM(STR(A.codCodeVer))+'" & ":" & "'+A.oulOutlayCode as Code," &
                                                         " A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", iOutYr,
                                                                 Nothing, strPlanCode, Nothing, strMaxDate, Nothing, ":", True, Nothing, Nothing, Nothing), "......", Nothing, False, False)
        If parOulCode <> Nothing Then
            ' The search key is built in the same "year:code" form as the item values so FindIdx
            ' can match it.
            DDLOul.SelectedIndex = WebDDListFun.FindIdx(DDLOul.Items, IIf(iOutYr = 0, CStr(intDefYear) & ":" & parOulCode, CStr(iOutYr) & ":" & parOulCode), False)
        End If
    End Sub

    ''' <summary>
    ''' Appends to DDLPlan the plans returned by GetLastPlanCodeSQL with GetFlag 2; each row
    ''' supplies the value in column 0 and the text in column 1. For RptFlag 9 or 16 it also adds
    ''' items with the values "A" and "B".
    ''' </summary>
    Private Sub GetPreviousPlan()
        Dim objDT As DataTable
        Dim iRow As Integer
        Dim strSQL As String

        If strModFlag = "2" Then
            strSQL = GetLastPlanCodeSQL(, , , , , , , , , , 2)
        Else
            strSQL = GetLastPlanCodeSQL(, DDLBgtDep.SelectedValue, , , , , , , , , 2)
        End If
        objDT = GetDbTable(strSQL, Nothing, Nothing, Nothing, -1)
        For iRow = 0 To objDT.Rows.Count - 1
            WebDDListFun.AddItem(DDLPlan.Items, CStr(objDT.Rows(iRow).Item(0)), CStr(objDT.Rows(iRow).Item(1)), -1)
        Next iRow
        If Request.QueryString("RptFlag") = "9" Or Request.QueryString("RptFlag") = "16" Then
            Dim itmX As ListItem
            itmX = New ListItem
            itmX.Value = "A"
            itmX.Text = "全部(本年度)"
            ' Insert(1) needs DDLPlan to hold at least one item already; the two items go right
            ' after the first entry, with "B" following "A".
            DDLPlan.Items.Insert(1, itmX)
            itmX = New ListItem
            itmX.Value = "B"
            itmX.Text = "全部(以前年度)"
            DDLPlan.Items.Insert(2, itmX)
        End If
    End Sub

    ''' <summary>
    ''' Builds SQL text but does not run it. The query lists plans referenced by vouchers (actVisa W
    ''' joined to actMain M) whose outlay year is earlier than the voucher's year. Each optional
    ''' argument adds one condition; GetFlag chooses how child plans are handled.
    ''' </summary>
    Public Shared Function GetLastPlanCodeSQL(Optional ByVal WorkYear As Integer = 0,
                                        Optional ByVal DepCode As String = Nothing,
                                        Optional ByVal TeamKind As String = Nothing,
                                        Optional ByVal OutlayCode As String = Nothing,
                                        Optional ByVal LevelStr As String = Nothing,
                                        Optional ByVal DateStr As String = Nothing,
                                        Optional ByVal oulYear As Integer = 0,
                                        Optional ByVal Code As String = Nothing,
                                        Optional ByVal SelectField As String = Nothing,
                                        Optional ByVal Filter As String = Nothing,
                                        Optional ByVal GetFlag As Integer = 1,
                                        Optional ByVal FullNameFlag As Boolean = False,
                                        Optional ByVal JoinCodeFlag As String = ":") As String
        Dim strSQL As String
        '建立查詢字串
        If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
            strSQL = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                ' With ":" the Code column becomes "version:plan", e.g. version 111 and plan "A12"
                ' give "111:A12"; LTRIM removes the leading spaces that STR pads in.
                strSQL = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                strSQL = "SELECT DISTINCT "
            End If
            ' FullNameFlag puts the parent plan's name, from the C join below, before the plan
            ' name whenever a parent exists.
            If FullNameFlag Then '短代碼加名稱
                strSQL += "A.plnPlanCode as Code," +
                    "A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE" _
                    & " WHEN C.plnPlanCode IS NULL THEN A.plnPlanName" _
                    & " WHEN C.plnPlanCode IS NOT NULL" _
                    & " THEN C.plnPlanName + '－' + A.plnPlanName" _
                    & " END As Name "
            Else
                strSQL += "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"
            End If
            If SelectField <> Nothing Then
                strSQL = strSQL & SelectField
            End If
        End If
        ' The join keeps only vouchers whose outlay year is below the voucher year; a plan matches
        ' when the voucher's plan code is blank or begins with the plan code. Outlay year 0
        ' matches every code version.
        strSQL = strSQL & " FROM actVisa W" _
             & " JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear" _
           & " JOIN codPlanCode A ON " _
           & "(W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or " _
           & " W.acvPlanCode Like A.plnPlanCode+'%')"
        If GetFlag > 0 Then '僅最低一層
            ' B holds child plans of A; '_%' requires at least one more character, so a plan is
            ' never its own child. GetFlag 1 uses B being NULL to keep only leaf plans.
            strSQL = strSQL & " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            If LevelStr <> Nothing Then
                ' A numeric LevelStr such as "3" gives ">= 3"; when atoi returns 0, LevelStr is
                ' pasted after A.plnLevel unchanged, so it must carry its own comparison operator.
                If atoi(LevelStr) <> 0 Then
                    strSQL = strSQL & " AND A.plnLevel >=" & atoi(LevelStr) & " "
                Else
                    strSQL = strSQL & " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then '短代碼加名稱
            strSQL = strSQL & " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If
        Dim strFilter As String = ""
        '取得年度及計畫代碼
        If JoinCodeFlag <> "" Then
            Dim tmpOulYear As Integer = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                tmpOulYear = atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                tmpOulYear = atoi(OutlayCode)
            End If
            If tmpOulYear <> 0 Then oulYear = tmpOulYear
        End If
        ' For an Integer parameter, Nothing equals 0, so a missing WorkYear is derived from
        ' DateStr by GetWorkCYear.
        If WorkYear = Nothing Then WorkYear = GetWorkCYear(DateStr, 0)
        strFilter = " W.acmYear=" & WorkYear
        If DateStr <> Nothing Then
            Dim strtemp As String(), strSYMD As String, strEYMD As String
            ' DateStr is either "start,end" or one date used for both bounds. A plan qualifies
            ' when it was created by the end date and is either not stopped or stopped after the
            ' start date.
            If DateStr.IndexOf(",") >= 0 Then
                strtemp = DateStr.Split(CChar(","))
                strSYMD = StrToDate(strtemp(0), 1)
                strEYMD = StrToDate(strtemp(1), 31)
            Else
                strSYMD = StrToDate(DateStr, 1)
                strEYMD = StrToDate(DateStr, 31)
            End If
            strFilter = strFilter & "  AND (ISNULL( A.plnCreateDate,'')<='" & strEYMD & "'" &
             " AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" & strSYMD & "') "
        End If
        '依傳入參數設檢核條件
        If Code <> Nothing Then
            ' With a "version:plan" code, only the part after the colon is compared; LIKE lets
            ' callers pass wildcards such as "A1%".
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                strFilter = strFilter & " AND A.plnPlanCode Like '" & Code.Split(CChar(JoinCodeFlag))(1) & "' "
            Else
                strFilter = strFilter & " AND A.plnPlanCode Like '" & Code & "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If atoi(LevelStr) <> 0 Then
                strFilter = strFilter & " AND A.plnLevel >=" & atoi(LevelStr) & " "
            Else
                strFilter = strFilter & " AND A.plnLevel " & LevelStr & " "
            End If
        End If
        If DepCode <> Nothing Then
            ' The department is matched against the budget unit, falling back to the work unit
            ' when the budget unit is NULL or empty; single quotes are doubled before embedding.
            strFilter = strFilter & " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode.Replace("'", "''") & "')"
        End If
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                strFilter = strFilter & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(CChar(JoinCodeFlag))(1) & "')"
            Else
                strFilter = strFilter & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode & "')"
            End If
        End If
        If Filter <> Nothing Then
            strFilter = strFilter & " AND " & Filter
        End If
        If strFilter <> Nothing Then
            strSQL &= " WHERE (" & strFilter & ")"
        Else
            strSQL &= " WHERE 1=1 "
        End If
        ' GetFlag 2 adds an OR with the same filter applied to B's columns, placed after the
        ' closing parenthesis of the WHERE clause. GetFlag 1 keeps only leaf plans or, with
        ' FullNameFlag, plans that have a parent.
        If GetFlag = 2 Then
            strSQL = strSQL & " OR (" & strFilter.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then '短代碼加名稱
                strSQL += " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                strSQL += " AND B.plnPlanCode IS NULL"
            End If
        End If
        Return strSQL
    End Function

    ''' <summary>
    ''' Collects the search fields into a query string and opens the report page in the PrintDetail
    ''' frame of the parent window.
    ''' </summary>
    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        Dim strQuery As String
        Dim iOutYr As Integer
        Dim lsPlan As String
        Dim lsOul As String
        Dim lsBiz As String
        Dim strBDate As String
        Dim strEDate As String
        ' A blank date box leaves its variable Nothing, so the query string carries an empty BDate
        ' or EDate.
        If Trim(TBBDate.Text) <> "" Then strBDate = StrToDate(Server.HtmlEncode(TBBDate.Text), 0)
        If Trim(TBEDate.Text) <> "" Then strEDate = StrToDate(Server.HtmlEncode(TBEDate.Text), 0)

        ' The outlay year is overwritten by each later non-empty selection, so business wins over
        ' outlay, which wins over plan. Example: plan "111:P1" and outlay "110:O2" send
        ' OulYear=110. Plan values without a colon, such as "A", leave PlanCode empty.
        If DDLPlan.SelectedValue.IndexOf(":") > 0 Then
            iOutYr = CInt(Server.HtmlEncode(DDLPlan.SelectedValue).Split(CChar(":"))(0))
            lsPlan = Server.HtmlEncode(DDLPlan.SelectedValue).Split(CChar(":"))(1)
        End If

        If DDLOul.SelectedValue <> "" Then
            iOutYr = CInt(Server.HtmlEncode(DDLOul.SelectedValue).Split(CChar(":"))(0))
            lsOul = Server.HtmlEncode(DDLOul.SelectedValue).Split(CChar(":"))(1)
        End If

        If DDLBiz.SelectedValue <> "" Then
            iOutYr = CInt(Server.HtmlEncode(DDLBiz.SelectedValue).Split(CChar(":"))(0))
            lsBiz = Server.HtmlEncode(DDLBiz.SelectedValue).Split(CChar(":"))(1)
        End If

        ' Free-text fields are URL-encoded; payMoney strips thousands separators before Val, so
        ' "1,234" becomes 1234 and non-numeric text becomes 0.
        strQuery = "abc=2" _
            & "&" & "AcmYear=" & Server.UrlEncode(DDLAcmYear.SelectedValue) _
            & "&" & "BDate=" & strBDate _
            & "&" & "EDate=" & strEDate _
            & "&" & "OulYear=" & iOutYr _
            & "&" & "OulCode=" & lsOul _
            & "&" & "PlanCode=" & lsPlan _
            & "&" & "AccKind=" & Server.UrlEncode(DDLAccKind.SelectedValue) _
            & "&" & "WorkDepCode=" & Server.UrlEncode(DDLWorkDep.SelectedValue) _
            & "&" & "WorkUserName=" & Server.UrlEncode(TBStaffName.Text) _
            & "&" & "BgtDepCode=" & Server.UrlEncode(DDLBgtDep.SelectedValue) _
            & "&" & "BgtSource=" & Server.UrlEncode(DDLBgtSource.SelectedValue) _
            & "&" & "BizCode=" & lsBiz _
            & "&" & "AcmWordNum=" & Server.UrlEncode(TBacmWordNum.Text) _
            & "&" & "Memo=" & Server.UrlEncode(TBMemo.Text) _
            & "&" & "PayName=" & Server.UrlEncode(TBPayName.Text) _
            & "&" & "CaseNo=" & Server.UrlEncode(TBCaseNo.Text) _
            & "&" & "ExchNo=" & Server.UrlEncode(TBExchNo.Text) _
            & "&" & "ExchNoState=" & Server.UrlEncode(DDLExchNoState.SelectedValue) _
            & "&" & "GroupNo=" & Server.UrlEncode(TBGroupNo.Text) _
            & "&" & "payMoney=" & Val(Replace(Server.HtmlEncode(TBPayMoney.Text), ",", ""))

        ' Appending "" turns a Nothing TargetPage into an empty string, so a missing parameter
        ' selects FrmVoucher.aspx.
        If (strDefTargetPage & "") = "" Then
            OpenRptInFrame("../Reports/OpenReport.aspx?_src=" _
            & "../UI.Voucher.Web/FrmVoucher.aspx?" & strQuery, "PrintDetail", Me)
        Else
            OpenRptInFrame("../Reports/OpenReport.aspx?_src=" _
            & "../UI.Voucher.Web/" & strDefTargetPage & "?" & strQuery, "PrintDetail", Me)
        End If

    End Sub

    ''' <summary>
    ''' Writes a script that points the named frame of the parent window to parPath. Both values are
    ''' JavaScript-string-encoded so quotes inside them cannot end the script literals. The function
    ''' declares no return type and returns Nothing.
    ''' </summary>
    Function OpenRptInFrame(ByVal parPath As String, ByVal parFrameName As String, parPage As System.Web.UI.Page)

        Dim strScript As String = "<SCRIPT>OpenPageInFrame(); function OpenPageInFrame(){parent.frames['" &
           System.Web.HttpUtility.JavaScriptStringEncode(parFrameName) & "'].location='" & System.Web.HttpUtility.JavaScriptStringEncode(parPath) & "'; }</SCRIPT>"
        Response.Write(strScript)
    End Function

    Public Function OpenRptInWindows(ByVal parPath As String, Optional ByVal parFrameName As String = Nothing)

        ' Opens OpenReport.aspx, relative to the current page, in a resizable window named
        ' parFrameName, with parPath as the _src parameter.
        Dim strScript As String = "<script>" _
            & "window.open('OpenReport.aspx?_src=" & System.Web.HttpUtility.JavaScriptStringEncode(parPath) & "', '" & System.Web.HttpUtility.JavaScriptStringEncode(parFrameName) _
            & "','resizable=yes, scrollbars=yes, menubar=yes, toolbar=no, status=no, location=no');" _
            & "</script>"
        Response.Write(strScript)
    End Function

End Class
