Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Each job as a user does it, over HTTP, on tests/data/test-data.sql (y = this ROC year).
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Every expected year below is built from this value, so the assertions follow whatever
    ''' WebClient.Roc returns rather than a fixed year.
    ''' </summary>
    Private Shared ReadOnly Y As Integer = WebClient.Roc
    ''' <summary>
    ''' This is the exact refusal script the pages write, and AssertRefused looks for it as a
    ''' substring of the HTML.
    ''' </summary>
    Private Const NoRight As String = "alert('您沒有權限進入此單元。')"

    ''' <summary>
    ''' Opens a list page directly with abc=2 and AcmYear set to Y. The filters string is appended
    ''' as given, so it must already be query-ready, e.g. "GroupNo=G1&amp;ExchNoState=2".
    ''' </summary>
    Private Shared Function List(ByVal page As String, ByVal filters As String) As WebClient
        Dim web As New WebClient
        web.Open("/UI.Voucher.Web/" & page & "?abc=2&AcmYear=" & Y & "&" & filters)
        Return web
    End Function

    ''' <summary>
    ''' Pairs alternate arguments as key and value. An odd count fails when pairs(i + 1) is read
    ''' past the end, and a repeated key keeps its last value.
    ''' </summary>
    Private Shared Function Fields(ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function

    ''' <summary>The alert a postback wrote, or "".</summary>
    Private Shared Function Alert(ByVal web As WebClient) As String
        ' Takes the text of the first alert('...') only, because the lazy match stops at the first
        ' "')". With no match, Groups(1).Value is "", which the save tests compare against.
        Return Regex.Unescape(Regex.Match(web.Html, "alert\('(.*?)'\)").Groups(1).Value)
    End Function

    ''' <summary>The address a query button's script loads into the report frame.</summary>
    Private Shared Function ReportFrameUrl(ByVal web As WebClient) As String
        ' The quoted address may contain no apostrophe. Regex.Unescape turns escaped characters
        ' back so the tests can open the address as it stands.
        Return Regex.Unescape(Regex.Match(web.Html, "parent\.frames\['PrintDetail'\]\.location='([^']*)'").Groups(1).Value)
    End Function

    ''' <summary>The menu refused: only the alert, in UTF-8 that a browser reads as such, and no frames.</summary>
    Private Shared Sub AssertRefused(ByVal web As WebClient)
        ' Together these checks require the refusal script, a content type of exactly UTF-8 HTML,
        ' and no frameset.
        Assert.Contains(NoRight, web.Html)
        Assert.Equal("text/html; charset=utf-8", web.ContentType)
        Assert.DoesNotContain("<frame", web.Html)
    End Sub

    <Fact>
    Public Sub MenuEntryOpensTheQueryFrameOrRefuses()
        Dim web As New WebClient
        web.Open("/UI.Voucher.Web/Default.aspx?MenuID=1")
        Assert.Contains("src=""FrmFindData.aspx?MenuID=1""", web.Html)
        Assert.Contains("name=""PrintDetail""", web.Html)
        ' An unknown MenuID and a missing MenuID must both be refused in the same way.
        For Each query In {"?MenuID=99", ""}
            web.Open("/UI.Voucher.Web/Default.aspx" & query)
            AssertRefused(web)
        Next
    End Sub

    <Fact>
    Public Sub Gba2MenuEntryPassesTheTargetPageOn()
        Dim web As New WebClient
        web.Open("/UI.Voucher.Web/FrmGBA2Default.aspx?MenuID=2")
        ' The menu passes its MenuID to the query frame together with TargetPage, and the query
        ' button later uses TargetPage as its list page.
        Assert.Contains("src=""FrmFindData.aspx?MenuID=2&TargetPage=FrmGBA2Voucher.aspx""", web.Html)
        Assert.Contains("name=""PrintDetail""", web.Html)
        web.Open("/UI.Voucher.Web/FrmGBA2Default.aspx?MenuID=99")
        AssertRefused(web)
    End Sub

    <Fact>
    Public Sub QueryFormShowsTheSessionDatesAndTheCodeTables()
        Dim web As New WebClient
        web.Open("/UI.Voucher.Web/FrmFindData.aspx?MenuID=1")
        ' The start box defaults to January 1 of Y. The end box gets the current month and its day
        ' count, e.g. in February of a leap year the expected suffix is /02/29.
        Assert.Equal(Y & "/01/01", WebClient.Attr(WebClient.Input(web.Html, "TBBDate"), "value"))
        Assert.Equal(Y & Format(Today, "/MM/") & Date.DaysInMonth(Today.Year, Today.Month), WebClient.Attr(WebClient.Input(web.Html, "TBEDate"), "value"))
        ' Comparing Keys as sequences also checks the order of the options, not just which options
        ' are present.
        Assert.Equal({CStr(Y)}, web.Options("DDLAcmYear").Keys)
        Assert.Equal("T1 第一組", web.Options("DDLTeamName")("T1"))
        Assert.Equal("D02 總務處", web.Options("DDLWorkDep")("D02"))
        Assert.Equal("D02 總務處", web.Options("DDLBgtDep")("D02"))
        Assert.Equal("2 資本門", web.Options("DDLAccKind")("2"))
        Assert.Equal({"", "S1"}, web.Options("DDLBgtSource").Keys)
        ' Options keyed by year:code begin with an empty choice. The O9 check shows that last
        ' year's budget items are not offered.
        Assert.Equal({"", Y & ":B01"}, web.Options("DDLBiz").Keys)
        Assert.Equal("O1   業務費", web.Options("DDLOul")(Y & ":O1"))
        Assert.False(web.Options("DDLOul").ContainsKey((Y - 1) & ":O9"))
        ' This year's plan that is not stopped, then the earlier year's plan used by this year's vouchers.
        Dim plans = web.Options("DDLPlan")
        Assert.Equal({"", Y & ":P01", (Y - 1) & ":P09"}, plans.Keys)
        Assert.Equal("P09 (" & (Y - 1) & "年度)舊年度計畫", plans((Y - 1) & ":P09"))
    End Sub

    <Theory>
    <InlineData("MenuID=1", "FrmVoucher.aspx")>
    <InlineData("MenuID=2&TargetPage=FrmGBA2Voucher.aspx", "FrmGBA2Voucher.aspx")>
    Public Sub QueryButtonOpensTheListOfItsFilters(ByVal query As String, ByVal page As String)
        Dim web As New WebClient
        web.Open("/UI.Voucher.Web/FrmFindData.aspx?" & query)
        ' The form posts Y-based dates, yet the expected BDate uses Today.Year, so the report
        ' address must carry the western year.
        web.PostBack(Fields("TBBDate", Y & "/1/1", "TBEDate", Y & "/12/31", "TBGroupNo", "G1", "DDLPlan", Y & ":P01"), "BtnPrint")
        Dim src As String = ReportFrameUrl(web)
        Assert.StartsWith("../Reports/OpenReport.aspx?_src=../UI.Voucher.Web/" & page & "?abc=2&AcmYear=" & Y & "&BDate=" & Today.Year & "/01/01&", src)
        ' The DDLPlan value Y:P01 reaches the address as OulYear Y and PlanCode P01, while OulCode
        ' stays empty.
        Assert.Contains("&OulYear=" & Y & "&OulCode=&PlanCode=P01&", src)
        web.Open(src)
        Assert.Contains("/UI.Voucher.Web/" & page, web.Url)
        ' Word numbers are sorted before comparing, so row order does not matter. A1 is expected
        ' twice because two rows carry it.
        Assert.Equal({"A1", "A1", "A2"}, web.WordNums().OrderBy(Function(w) w))
        ' Report flag 9 offers "all plans"; a payee name travels whole, & and all.
        web.Open("/UI.Voucher.Web/FrmFindData.aspx?" & query & "&RptFlag=9")
        ' DDLPlan "A" is the all-plans choice and yields an empty PlanCode. The payee name
        ' contains &, and finding only A60 shows the name arrived undivided.
        web.PostBack(Fields("DDLPlan", "A", "TBPayName", "受款人&甲"), "BtnPrint")
        Assert.Contains("&PlanCode=&", ReportFrameUrl(web))
        web.Open(ReportFrameUrl(web))
        Assert.Equal({"A60"}, web.WordNums())
    End Sub

    <Fact>
    Public Sub DatesTravelAsWesternDatesAndShowAsRoc()
        Dim web As New WebClient
        web.Open("/UI.Voucher.Web/FrmFindData.aspx?MenuID=1")
        web.PostBack(Fields("TBBDate", Y & "/3/1", "TBEDate", Y & "/3/31"), "BtnPrint")
        web.Open(ReportFrameUrl(web))
        Dim rows = web.GridRows()
        Assert.Equal({"T3"}, web.WordNums())
        ' March of Y is posted as Y/3/1 to Y/3/31. The grid's second cell must show the pass date
        ' back in Y form with zero padding, as Y/03/03.
        Assert.Equal(Y & "/03/03", WebClient.Cells(rows(0))(1))
    End Sub

    <Fact>
    Public Sub VoucherListShowsTheGroupsLinesAndTotals()
        Dim web = List("FrmVoucher.aspx", "GroupNo=G1")
        Dim rows = web.GridRows()
        Assert.Equal(3, rows.Count)
        ' A "1" in cell 23 marks the settlement line. Cells 8 to 11 of that line are then expected
        ' to hold 0, 800, 200 and G1.
        Dim settlement = rows.Single(Function(r) WebClient.Cells(r)(23) = "1")
        Assert.Equal({"0", "800", "200", "G1"}, WebClient.Cells(settlement).Skip(8).Take(4))
        Assert.Equal("X1", WebClient.Attr(WebClient.Input(rows.Single(Function(r) r.Contains("1,000")), "TBdgAccNo"), "value"))
        ' The totals are read from their labels as formatted text with thousands separators.
        Assert.Equal("4,000", web.Text("LBPayTotal"))
        Assert.Equal("800", web.Text("LBOffsetTotal"))
        Assert.Equal("200", web.Text("LBPayBackTotal"))
        ' Year and amount keys sent empty, as for blank fields, add no filter.
        web.Open("/UI.Voucher.Web/FrmVoucher.aspx?AcmYear=&OulYear=&payMoney=&GroupNo=G1")
        Assert.Equal(3, web.GridRows().Count)
    End Sub

    <Theory>
    <InlineData("WorkDepCode=D02")>
    <InlineData("BgtDepCode=D02")>
    <InlineData("PlanCode=P02")>
    <InlineData("OulCode=O2")>
    <InlineData("AccKind=2")>
    <InlineData("BgtSource=S2")>
    <InlineData("BizCode=B02")>
    <InlineData("WorkUserName=U003")>
    <InlineData("AcmWordNum=T3")>
    <InlineData("Memo=備採")>
    <InlineData("PayName=大同")>
    <InlineData("CaseNo=C0")>
    <InlineData("payMoney=120000")>
    <InlineData("OulYear=LASTYEAR")>
    Public Sub EachFilterNarrowsTheList(ByVal filter As String)
        ' LASTYEAR is replaced by Y - 1 here because attribute arguments must be constants. Each
        ' filter on its own must leave only voucher T3.
        Dim web = List("FrmVoucher.aspx", filter.Replace("LASTYEAR", CStr(Y - 1)))
        Assert.Equal({"T3"}, web.WordNums())
    End Sub

    <Fact>
    Public Sub ExchangeNumberStateSelectsTheLines()
        ' State 2: lines with a number; state 1: lines still without one; a number takes precedence.
        Assert.Equal({"1,000"}, List("FrmVoucher.aspx", "GroupNo=G1&ExchNoState=2").GridRows().Select(Function(r) WebClient.Cells(r)(8)))
        Assert.Equal({"0", "3,000"}, List("FrmVoucher.aspx", "GroupNo=G1&ExchNoState=1").GridRows().Select(Function(r) WebClient.Cells(r)(8)))
        Assert.Equal(1, List("FrmVoucher.aspx", "GroupNo=G1&ExchNoState=1&ExchNo=X1").GridRows().Count)
    End Sub

    ''' <summary>The postback target of the pager's link to page 2.</summary>
    Private Shared Function PageTwo(ByVal web As WebClient) As String
        ' HTML-decodes first so the quotes in the pager's href match the pattern. It returns ""
        ' when no link labelled 2 exists.
        Return Regex.Match(Net.WebUtility.HtmlDecode(web.Html), "__doPostBack\('([^']*)',''\)"">2<").Groups(1).Value
    End Function

    <Theory>
    <InlineData("FrmVoucher.aspx")>
    <InlineData("FrmGBA2Voucher.aspx")>
    Public Sub PagerShowsTheSecondPage(ByVal page As String)
        Dim web = List(page, "GroupNo=GP")
        ' Group GP has 25 lines, so the first page shows 20 and the second shows 5.
        Assert.Equal(20, web.GridRows().Count)
        web.PostBack(Fields("__EVENTTARGET", PageTwo(web)))
        Assert.Equal(5, web.GridRows().Count)
        ' The lines still without a number fill two pages. Another clerk numbers them all, a page
        ' a save, before page 2 is asked for; the list then shows none.
        web = List(page, "GroupNo=GP&ExchNoState=1")
        ' The target is taken before the clerk's saves, so the later postback asks for page 2 of a
        ' list that has since changed.
        Dim target As String = PageTwo(web)
        For round As Integer = 1 To 2
            Dim clerk = List(page, "GroupNo=GP&ExchNoState=1")
            ' Every shown row's TBdgAccNo field name is mapped to "P" plus the round number. Each
            ' save numbers one page, so two rounds leave no unnumbered lines.
            clerk.PostBack(clerk.GridRows().ToDictionary(Function(r) WebClient.Attr(WebClient.Input(r, "TBdgAccNo"), "name"), Function(r) "P" & round), "BtnSave")
        Next
        web.PostBack(Fields("__EVENTTARGET", target))
        ' Page 2 then has no rows, yet the save button must still be rendered.
        Assert.Empty(web.GridRows())
        Assert.NotEqual("", WebClient.Input(web.Html, "BtnSave"))
    End Sub

    ''' <summary>Opens the group's list, types numbers into rows (advance line 0, settlement 1) and saves.</summary>
    Private Shared Function Save(ByVal page As String, ByVal group As String, ParamArray typed() As String) As WebClient
        ' The typed arguments come in triples of row index, input id and value. For example, "1",
        ' "TBdgAccNo", "N40" puts N40 in the number box of row 1.
        Dim web = List(page, "GroupNo=" & group)
        Dim rows = web.GridRows()
        Dim form As New Dictionary(Of String, String)
        For i As Integer = 0 To typed.Length - 1 Step 3
            Dim row As String = rows(CInt(typed(i)))
            form(WebClient.Attr(WebClient.Input(row, typed(i + 1)), "name")) = typed(i + 2)
        Next
        web.PostBack(form, "BtnSave")
        Return web
    End Function

    Private Shared Function Numbers(ByVal page As String, ByVal group As String, ByVal box As String) As String()
        ' Returns each row's box value in grid order. A missing value attribute reads as ""
        ' through If(…, "").
        Return List(page, "GroupNo=" & group).GridRows().Select(Function(r) If(WebClient.Attr(WebClient.Input(r, box), "value"), "")).ToArray()
    End Function

    <Fact>
    Public Sub VoucherSaveWritesTheChangedNumbers()
        ' Rows by pass date, newest first: the settlement (row 0), then the advance line.
        Dim web = Save("FrmVoucher.aspx", "G40", "1", "TBdgAccNo", "N40", "0", "TBdgOffSetAccNo", "N40S")
        ' An empty alert is expected after a successful save on this page, whereas the GBA2 page
        ' reports a success message.
        Assert.Equal("", Alert(web))
        ' Row 1 received N40 in its number box and row 0 received N40S in its offset box, so the
        ' other two boxes stay empty.
        Assert.Equal({"", "N40"}, Numbers("FrmVoucher.aspx", "G40", "TBdgAccNo"))
        Assert.Equal({"N40S", ""}, Numbers("FrmVoucher.aspx", "G40", "TBdgOffSetAccNo"))
    End Sub

    <Fact>
    Public Sub VoucherSaveRollsBackEveryLineWhenOneFails()
        ' Thirty nines are too long for the number, so the second line fails. The first line's
        ' NEW41 must then be undone as well.
        Dim web = Save("FrmVoucher.aspx", "G41", "0", "TBdgAccNo", "NEW41", "1", "TBdgAccNo", New String("9"c, 30))
        Assert.Contains("too long", Alert(web))
        Assert.Equal({"OLD41", "OLD42"}, Numbers("FrmVoucher.aspx", "G41", "TBdgAccNo"))
    End Sub

    <Fact>
    Public Sub Gba2ListShowsRemittanceNumbersAndFiltersOnThem()
        Dim rows = List("FrmGBA2Voucher.aspx", "GroupNo=G1").GridRows()
        ' The same 1,000 line that shows X1 on the voucher list shows W1 here, and only W1 filters
        ' it.
        Assert.Equal("W1", WebClient.Attr(WebClient.Input(rows.Single(Function(r) r.Contains("1,000")), "TBdgAccNo"), "value"))
        Assert.Equal(1, List("FrmGBA2Voucher.aspx", "GroupNo=G1&ExchNo=W1").GridRows().Count)
        Assert.Empty(List("FrmGBA2Voucher.aspx", "GroupNo=G1&ExchNo=X1").GridRows())
        Dim web As New WebClient
        web.Open("/UI.Voucher.Web/FrmGBA2Voucher.aspx?AcmYear=&OulYear=&payMoney=&GroupNo=G1")
        Assert.Equal(3, web.GridRows().Count)
        ' A settlement line pairs with its own advance line, not with one that differs in acvNo2.
        Assert.Equal(3, List("FrmGBA2Voucher.aspx", "GroupNo=G50").GridRows().Count)
    End Sub

    <Fact>
    Public Sub Gba2SaveWritesRemittanceNumbersOrRollsBack()
        Dim web = Save("FrmGBA2Voucher.aspx", "G43", "1", "TBdgAccNo", "WN43", "0", "TBdgOffSetAccNo", "WN43S")
        Assert.Equal("更新成功。", Alert(web))
        Assert.Equal({"", "WN43"}, Numbers("FrmGBA2Voucher.aspx", "G43", "TBdgAccNo"))
        Assert.Equal({"WN43S", ""}, Numbers("FrmGBA2Voucher.aspx", "G43", "TBdgOffSetAccNo"))
        ' A single over-long number must produce the "too long" alert and leave OLD44 in place.
        web = Save("FrmGBA2Voucher.aspx", "G44", "0", "TBdgAccNo", New String("9"c, 30))
        Assert.Contains("too long", Alert(web))
        Assert.Equal({"OLD44"}, Numbers("FrmGBA2Voucher.aspx", "G44", "TBdgAccNo"))
    End Sub
End Class
