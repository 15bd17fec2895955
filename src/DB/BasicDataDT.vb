Namespace Global.DB.BasicData.DAT
    ''' <summary>
    ''' 基本資料: teams and departments as Code, Name tables for dropdowns. The arguments whose
    ''' meaning no caller shows are not read.
    ''' </summary>
    Public Class BasicDataDT
        Public Shared Function GetTeamDT(Optional ByVal parOption1 As Object = Nothing, Optional ByVal parOption2 As Object = Nothing,
                                         Optional ByVal parOption3 As Object = Nothing, Optional ByVal parOption4 As Object = Nothing,
                                         Optional ByVal parOption5 As Object = Nothing, Optional ByVal parOption6 As Object = Nothing) As DataTable
            ' The string overload of GetDbTable wraps the SQL in a command that gets a connection
            ' of its own. Every row of codTeam comes back, with no year filter, sorted by
            ' temTeamNo.
            Return ToolsFun.MsDbFun.GetDbTable("SELECT temTeamNo AS Code, temTeamName AS Name FROM codTeam ORDER BY temTeamNo", Nothing, Nothing, Nothing, -1)
        End Function

        Public Shared Function GetDepDT(Optional ByVal parOption1 As Object = Nothing, Optional ByVal parOption2 As Object = Nothing,
                                        Optional ByVal parOption3 As Object = Nothing, Optional ByVal parOption4 As Object = Nothing,
                                        Optional ByVal parOption5 As Integer = 0, Optional ByVal parOption6 As Boolean = False,
                                        Optional ByVal parOption7 As Object = Nothing, Optional ByVal parOption8 As Object = Nothing) As DataTable
            ' Every department in codDepartName comes back, with no year or unit filter, sorted by
            ' dptCode. The integer and boolean options are ignored like the rest.
            Return ToolsFun.MsDbFun.GetDbTable("SELECT dptCode AS Code, dptName AS Name FROM codDepartName ORDER BY dptCode", Nothing, Nothing, Nothing, -1)
        End Function
    End Class
End Namespace
