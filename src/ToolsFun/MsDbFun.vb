Imports System.Data.SqlClient

Namespace Global.ToolsFun
    ''' <summary>
    ''' 資料庫存取: connections and queries on the database named in Web.config.
    ''' The parOption arguments are not read: every caller passes Nothing or -1.
    ''' </summary>
    Public Class MsDbFun
        ''' <summary>
        ''' A new, unopened connection with the "DBConn" connection string of Web.config.
        ''' </summary>
        Public Shared Function NewConn(ByVal parOption1 As Object, ByVal parOption2 As Object) As SqlConnection
            Return New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DBConn").ConnectionString)
        End Function

        Public Shared Sub CloseConn(ByVal parCn As SqlConnection)
            If parCn IsNot Nothing Then parCn.Dispose()
        End Sub

        ''' <summary>
        ''' Runs parSQL on a connection of its own and returns the rows.
        ''' </summary>
        Public Shared Function GetDbTable(ByVal parSQL As String, ByVal parOption1 As Object, ByVal parOption2 As Object, ByVal parOption3 As Object, ByVal parOption4 As Integer) As DataTable
            Return GetDbTable(New SqlCommand(parSQL), Nothing, Nothing, -1)
        End Function

        ''' <summary>
        ''' Runs parCmd on its connection (and transaction), or on a connection of its own when it
        ''' has none, and returns the rows.
        ''' </summary>
        Public Shared Function GetDbTable(ByVal parCmd As SqlCommand, ByVal parOption1 As Object, ByVal parOption2 As Object, ByVal parOption3 As Integer) As DataTable
            Dim dt As New DataTable
            Dim cn As SqlConnection = Nothing
            If parCmd.Connection Is Nothing Then
                cn = NewConn(Nothing, Nothing)
                parCmd.Connection = cn
            End If
            Try
                Using da As New SqlDataAdapter(parCmd)
                    da.Fill(dt)
                End Using
            Finally
                CloseConn(cn)
            End Try
            Return dt
        End Function

        ''' <summary>
        ''' Runs parCmd on its connection (and transaction) and returns the first value of the
        ''' first row, Nothing when there is none or it is NULL.
        ''' </summary>
        Public Shared Function GetDbVal(ByVal parCmd As SqlCommand, ByVal parOption1 As Object, ByVal parOption2 As Object, ByVal parOption3 As Integer) As Object
            Dim objVal As Object = parCmd.ExecuteScalar()
            If objVal Is DBNull.Value Then Return Nothing
            Return objVal
        End Function
    End Class
End Namespace
