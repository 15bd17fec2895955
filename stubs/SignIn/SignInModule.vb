' Stand-in for the larger system's sign-in, which fills the session before the pages run. This
' one signs nobody in: it only gives a session without a working year and month today's ROC
' (民國) year and month, as Default_Year and Default_Month. The unit and user keys stay empty.
Imports System.Web

Public Class SignInModule
    Implements IHttpModule

    Public Sub Init(ByVal app As HttpApplication) Implements IHttpModule.Init
        AddHandler app.PostAcquireRequestState, AddressOf FillSession
    End Sub

    Private Sub FillSession(ByVal sender As Object, ByVal e As EventArgs)
        Dim session As SessionState.HttpSessionState = HttpContext.Current.Session
        If session Is Nothing OrElse session("Default_Year") IsNot Nothing Then Return
        session("Default_Year") = Today.Year - 1911
        session("Default_Month") = Today.Month
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub
End Class
