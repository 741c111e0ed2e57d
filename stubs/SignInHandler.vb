' Stand-in for the program's sign-in, which is not part of this project: it copies UserCode,
' UserName and HoCode from its request into the session, where the page reads them.
Public Class SignInHandler
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        For Each sKey As String In {"UserCode", "UserName", "HoCode"}
            context.Session(sKey) = context.Request(sKey)
        Next
    End Sub

End Class
