Imports System.Data.SqlClient

Namespace Global.DB.SystemData.DAT
    Public Class SysDataDT
        ''' <summary>
        ''' The sysMenu row of menu parMnuNo as column name -> value (PK_MnuNo, mnuMode, ...);
        ''' empty when there is no such row. parOption is not read: every caller passes Nothing.
        ''' </summary>
        Public Shared Function GetMenuModeDT(ByVal parMnuNo As String, ByVal parOption As Object) As Collections.SortedList
            Dim SL As New Collections.SortedList
            Dim cm As New SqlCommand("SELECT * FROM sysMenu WHERE PK_MnuNo=@MnuNo")
            cm.Parameters.Add(New SqlParameter("@MnuNo", parMnuNo))
            Dim dt As DataTable = ToolsFun.MsDbFun.GetDbTable(cm, Nothing, Nothing, -1)
            If dt.Rows.Count > 0 Then
                For Each col As DataColumn In dt.Columns
                    SL(col.ColumnName) = dt.Rows(0).Item(col)
                Next
            End If
            Return SL
        End Function
    End Class
End Namespace
