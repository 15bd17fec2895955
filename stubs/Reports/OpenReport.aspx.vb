' Stand-in for the larger system's report viewer. The pages call it as
' OpenReport.aspx?_src=<page>?<filters>, with the filters not URL-encoded, so they arrive as
' further parameters of this request; it opens the page named by _src with all of them, as sent.
Public Class OpenReport
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Response.Redirect(Request.RawUrl.Substring(Request.RawUrl.IndexOf("_src=") + 5))
    End Sub
End Class
