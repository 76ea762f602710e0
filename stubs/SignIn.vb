' Stand-in for the larger program's sign-in, served as /logon.aspx: fills the session that the page reads
' from the query string, then sends the user on to ReturnUrl or to the page.
Public Class SignIn
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim query = context.Request.QueryString
        If query("UserID") Is Nothing Then
            context.Response.Write("Give UserID, PasswordListID and the other session values in the query string.")
            Return
        End If
        For Each key As String In query
            context.Session(key) = query(key)
        Next
        context.Response.Redirect(If(query("ReturnUrl"), "/passwordlistdocuments.aspx"))
    End Sub
End Class
