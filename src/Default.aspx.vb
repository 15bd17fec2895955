' Gates a menu-driven page: it reads MenuID from the query string and loads that menu's record. If
' either is missing, it ends with a no-permission message. Otherwise it parses the record's
' mnuMode settings and builds the public PrintKind field.
Imports Microsoft.VisualBasic
Imports System.Web

Public Class _Default
    Inherits System.Web.UI.Page

    Public PrintKind As String
    Private strModFlag As String
    Private strFrmID As String ' 切割後的查詢條件

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strMnuNo As String ' 功能選單代號
        Dim SL As System.Collections.SortedList
        Dim arydata() As String
        Dim i As Integer
 
        ' 從QueryString 得到MenuID
        strMnuNo = Request.QueryString("MenuID")
        ' VB compares an empty string as equal to Nothing, so an empty MenuID is rejected just
        ' like a missing one.
        If strMnuNo <> Nothing Then
            '將此單元的功能與模組從DB抓出

            SL = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strMnuNo, Nothing)

            If SL("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。") : Response.End()
            Else
                ' 整理模塊
                arydata = Split(SL("mnuMode") & "", "&")

                ' mnuMode holds &-separated key=value pairs, and keys match without regard to
                ' case, e.g. "Mod=E&FrmID=Rpt.aspx" yields mode "E" and form "Rpt.aspx".
                For i = 0 To UBound(arydata)
                    If LCase(Split(arydata(i), "=")(0)) = "mod" Then
                        strModFlag = Split(arydata(i), "=")(1)
                    ElseIf LCase(Split(arydata(i), "=")(0)) = "frmid" Then
                        strFrmID = Split(arydata(i), "=")(1)
                    End If
                Next
            End If
        Else
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。") : Response.End()
        End If
        If strFrmID <> "" Then
            ' PrintKind is the form target plus this request's whole query string, e.g.
            ' "Rpt.aspx?MenuID=12"; it stays Nothing when no frmid pair was found.
            PrintKind = strFrmID & "?" & Request.ServerVariables("query_string")
        End If
    End Sub

End Class
