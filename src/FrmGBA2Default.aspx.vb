' Parses the menu record's mode string, named by the MenuID query value, into mode, form and
' target-page settings. It ends the response with a no-permission message when the ID or record is
' missing. When a form is named, it builds PrintKind as a link to it.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data.SqlClient

Imports DB.SystemData.DAT
Imports DB.SystemData.DAT.SysDataDT
Imports ToolsFun.ADO.clsADO
Imports ToolsFun
Partial Class FrmGBA2Default
    Inherits System.Web.UI.Page
    Public PrintKind As String
    Dim strModFlag, strFrmID, strDefTargetPage As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strMnuNo As String = Request.QueryString("MenuID")
        Dim lsRes As Collections.SortedList
        If strMnuNo <> Nothing Then
            lsRes = SysDataDT.GetMenuModeDT(strMnuNo, Nothing)
            ' Appending "" turns a missing value into an empty string, so an absent record counts
            ' as no permission.
            If lsRes("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                Dim strBuffer() As String
                ' "mod=E&frmid=X.aspx" splits into two pairs; mod and frmid match in any case,
                ' TargetPage only exactly.
                strBuffer = Split(lsRes("mnuMode") & "", "&")
                Dim i As Integer
                For i = 0 To UBound(strBuffer)
                    If LCase(Split(strBuffer(i), "=")(0)) = "mod" Then
                        strModFlag = Split(strBuffer(i), "=")(1)
                    ElseIf LCase(Split(strBuffer(i), "=")(0)) = "frmid" Then
                        strFrmID = Split(strBuffer(i), "=")(1)
                    ElseIf Split(strBuffer(i), "=")(0) = "TargetPage" Then
                        strDefTargetPage = Split(strBuffer(i), "=")(1)
                    End If
                Next
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        If strFrmID <> "" Then

            ' frmid "X.aspx", query "MenuID=5", target "Y" gives "X.aspx?MenuID=5&TargetPage=Y".
            PrintKind = strFrmID & "?" & Request.ServerVariables("query_string") & "&TargetPage=" & strDefTargetPage
        End If

    End Sub
End Class
