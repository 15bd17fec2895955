Imports System.Data.SqlClient

Namespace Global.DB.LSBAct.DAT
    ''' <summary>
    ''' 代碼: account kinds, budget sources, business codes, plans and outlays of a year as Code,
    ''' Name tables for dropdowns. The parOption arguments are not read: no caller shows their
    ''' meaning.
    ''' </summary>
    Public Class BaseCodeDT
        ''' <summary>
        ''' Every query in this class goes through here. The command is built without a connection,
        ''' so MsDbFun.GetDbTable opens one of its own, fills the table and disposes of the
        ''' connection, which makes each call one round trip. When no parameters are passed,
        ''' parParams is an empty array and AddRange adds nothing.
        ''' </summary>
        Private Shared Function GetTable(ByVal parSQL As String, ParamArray parParams() As SqlParameter) As DataTable
            Dim cm As New SqlCommand(parSQL)
            cm.Parameters.AddRange(parParams)
            Return ToolsFun.MsDbFun.GetDbTable(cm, Nothing, Nothing, -1)
        End Function

        ''' <summary>
        ''' Account kinds come back for every year, sorted by ackCode. The query has no year filter,
        ''' unlike the other queries in this class.
        ''' </summary>
        Public Shared Function GetAccKindDT(Optional ByVal parOption1 As Object = Nothing, Optional ByVal parOption2 As Object = Nothing,
                                            Optional ByVal parOption3 As Object = Nothing, Optional ByVal parOption4 As Object = Nothing,
                                            Optional ByVal parOption5 As Object = Nothing) As DataTable
            Return GetTable("SELECT ackCode AS Code, ackName AS Name FROM codAccKind ORDER BY ackCode")
        End Function

        ''' <summary>
        ''' The budget sources of year parYear.
        ''' </summary>
        Public Shared Function GetBgtSourceDT(ByVal parOption1 As Object, ByVal parYear As Integer,
                                              Optional ByVal parOption3 As Object = Nothing, Optional ByVal parOption4 As Object = Nothing,
                                              Optional ByVal parOption5 As Integer = 0, Optional ByVal parOption6 As Object = Nothing,
                                              Optional ByVal parOption7 As Object = Nothing, Optional ByVal parOption8 As Object = Nothing,
                                              Optional ByVal parOption9 As Object = Nothing) As DataTable
            ' parYear is bound to codCodeVer. A year with no rows gives an empty table rather than
            ' an error.
            Return GetTable("SELECT bgsCode AS Code, bgsName AS Name FROM codBgtSource WHERE codCodeVer=@Year ORDER BY bgsCode",
                            New SqlParameter("@Year", parYear))
        End Function

        ''' <summary>
        ''' The business codes of year parYear, of department parDepCode when given, with Code
        ''' "year:code".
        ''' </summary>
        Public Shared Function GetDepBizDT(ByVal parOption1 As Object, ByVal parYear As Integer, ByVal parOption3 As Object,
                                           ByVal parDepCode As String, Optional ByVal parOption5 As Object = Nothing) As DataTable
            ' The Code is built on the server. STR right-aligns the year in ten characters and
            ' LTRIM strips the padding, so year 115 with bizCode "5301" gives "115:5301", and
            ' StrFun.atoi can read the year back from it. A Nothing or empty parDepCode becomes ''
            ' and so matches every department. DISTINCT then collapses the identical rows that
            ' several departments would give for one code. ORDER BY Code sorts as text.
            Return GetTable("SELECT DISTINCT LTRIM(STR(codCodeVer))+':'+bizCode AS Code, bizName AS Name FROM codDepBiz" &
                            " WHERE codCodeVer=@Year AND (@DepCode='' OR dptCode=@DepCode) ORDER BY Code",
                            New SqlParameter("@Year", parYear), New SqlParameter("@DepCode", parDepCode & ""))
        End Function

        ''' <summary>
        ''' The plans of year parYear, of department parDepCode when given, created by parMaxDate
        ''' ("yyyy/MM/dd") and not stopped, with Code "year" + parJoinFlag + "plan code".
        ''' </summary>
        Public Shared Function GetDepPlanDT(ByVal parOption1 As Object, ByVal parYear As Integer, ByVal parDepCode As String,
                                            ByVal parOption4 As Object, ByVal parMaxDate As String, ByVal parOption6 As Integer,
                                            ByVal parJoinFlag As String, Optional ByVal parOption8 As Boolean = False,
                                            Optional ByVal parOption9 As Integer = 0, Optional ByVal parOption10 As Object = Nothing,
                                            Optional ByVal parOption11 As Object = Nothing, Optional ByVal parOption12 As Boolean = False,
                                            Optional ByVal parOption13 As Boolean = False) As DataTable
            ' plnCreateDate is compared with @MaxDate as text, so parMaxDate must be zero-padded,
            ' as WebDateFun.StrToDate returns it. Otherwise "2026/3/5" would sort after
            ' "2026/03/31". A NULL create date becomes '' and passes any date, and a NULL stop
            ' flag counts as not stopped. The EXISTS test keeps one row per plan even when
            ' codDepPlan lists that plan more than once for the department. An empty parDepCode
            ' skips that test.
            Return GetTable("SELECT LTRIM(STR(A.codCodeVer))+@JoinFlag+A.plnPlanCode AS Code, A.plnPlanName AS Name FROM codPlanCode A" &
                            " WHERE A.codCodeVer=@Year AND ISNULL(A.plnCreateDate,'')<=@MaxDate AND ISNULL(A.plnStopFlag,'')<>'Y'" &
                            " AND (@DepCode='' OR EXISTS (SELECT 1 FROM codDepPlan D WHERE D.codCodeVer=A.codCodeVer AND D.plnPlanCode=A.plnPlanCode AND D.dptCode=@DepCode))" &
                            " ORDER BY A.plnPlanCode",
                            New SqlParameter("@JoinFlag", parJoinFlag), New SqlParameter("@Year", parYear),
                            New SqlParameter("@MaxDate", parMaxDate), New SqlParameter("@DepCode", parDepCode & ""))
        End Function

        ''' <summary>
        ''' parSelect over the outlay codes (codOutlayCode A) of year parYear, of plan parPlanCode
        ''' when given.
        ''' </summary>
        Public Shared Function GetDepPlanOutlayDT(ByVal parSelect As String, ByVal parYear As Integer, ByVal parOption3 As Object,
                                                  ByVal parPlanCode As String, ByVal parOption5 As Object, ByVal parOption6 As Object,
                                                  ByVal parOption7 As Object, ByVal parOption8 As String, ByVal parOption9 As Boolean,
                                                  Optional ByVal parOption10 As Object = Nothing, Optional ByVal parOption11 As Object = Nothing,
                                                  Optional ByVal parOption12 As Object = Nothing) As DataTable
            ' parSelect is pasted into the statement text, so it must be a column list over alias
            ' A, such as "A.oulOutlayCode AS Code". There is no ORDER BY, so rows come in whatever
            ' order the server returns them. An empty parPlanCode keeps every outlay code of the
            ' year.
            Return GetTable("SELECT " & parSelect & " FROM codOutlayCode A WHERE A.codCodeVer=@Year" &
                            " AND (@PlanCode='' OR EXISTS (SELECT 1 FROM codPlanOutlay P WHERE P.codCodeVer=A.codCodeVer AND P.oulOutlayCode=A.oulOutlayCode AND P.plnPlanCode=@PlanCode))",
                            New SqlParameter("@Year", parYear), New SqlParameter("@PlanCode", parPlanCode & ""))
        End Function
    End Class
End Namespace
