''' <summary>
''' Stand-in for the back office's sign-in and sign-out, which are not part of this project.
''' /Logout.aspx?StaffID=N stores N in the session and opens the question setup page; without
''' StaffID it ends the session. It checks nothing.
''' </summary>
Public Class Logout
    Implements IHttpHandler, SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        If context.Request.QueryString("StaffID") Is Nothing Then
            context.Session.Abandon()
            context.Response.Write("Signed out.")
        Else
            context.Session("StaffID") = context.Request.QueryString("StaffID")
            context.Response.Redirect("Questions/question_setup.aspx")
        End If
    End Sub

End Class
