' Stand-in for the hospital system's sign-in, which is not part of this page: it sets the session
' values the system's login sets (HoCode, UserCode, UserName, CounterName) from its query string,
' so that the prints run here as a signed-in user runs them. It checks no password.
Imports System.Web
Imports System.Web.SessionState

Public Class SignIn
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        For Each key As String In {"HoCode", "UserCode", "UserName", "CounterName"}
            context.Session(key) = context.Request.QueryString(key)
        Next
        context.Response.Write("Signed in as " & context.Request.QueryString("UserName"))
    End Sub
End Class
