Namespace Global.ToolsFun
    ''' <summary>
    ''' 網頁訊息: shows a message to the user as a browser alert.
    ''' </summary>
    Public Class WebMsgFun
        ''' <summary>
        ''' Writes a script that alerts parMsg into the current response.
        ''' </summary>
        Public Shared Sub Show(ByVal parMsg As String)
            System.Web.HttpContext.Current.Response.Write("<script>alert('" & System.Web.HttpUtility.JavaScriptStringEncode(parMsg) & "');</script>")
        End Sub
    End Class
End Namespace
