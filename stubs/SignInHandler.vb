''' <summary>
''' Stand-in for the hospital application's sign-in, which is not part of this project: it puts
''' the user code and hospital code it is given into the session, as signing in would.
''' SignIn.axd?UserCode=u1&amp;HoCode=H1
''' </summary>
Public Class SignInHandler
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Session("UserCode") = context.Request("UserCode")
        context.Session("HoCode") = context.Request("HoCode")
        context.Response.Write("Signed in")
    End Sub
End Class
