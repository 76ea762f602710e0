' The site as start.sh serves it, on a free port for the tests; Sql reaches its database.
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Four levels up from the test build output is the folder holding start.sh and src.
    ''' </summary>
    Public Shared ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "../../../.."))
    Public ReadOnly Port As Integer
    Private ReadOnly Server As Process

    Public Sub New()
        ' Port 0 makes the operating system pick a free port. The listener is stopped at once so
        ' the server can bind that port.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim start As New ProcessStartInfo("bash", "start.sh") With {.WorkingDirectory = Root, .UseShellExecute = False}
        start.EnvironmentVariables("PORT") = Port
        Server = Process.Start(start)
        ' Polls once a second for up to 120 tries, and connection errors count as not ready. If
        ' the site never answers, the constructor still returns and the tests fail on their first
        ' request.
        For i = 1 To 120
            Threading.Thread.Sleep(1000)
            Try
                If New Browser(Port).Open("/logon.aspx").IsSuccessStatusCode Then Return
            Catch
            End Try
        Next
    End Sub

    ' Runs statements with the values as @p0, @p1, … and returns the first value.
    Public Shared Function Sql(statement As String, ParamArray values As Object()) As Object
        ' This is the same database file the site uses, so rows written here are what its pages
        ' read.
        Using connection As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Root & "/src/App_Data/app.db"), command = connection.CreateCommand()
            connection.Open()
            command.CommandText = statement
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            ' ExecuteScalar gives the first column of the first row returned, or Nothing when no
            ' row comes back.
            Return command.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the bash process started above receives the kill. The call waits for the kill
        ' command to finish, not for the server to exit.
        Process.Start("kill", Server.Id).WaitForExit()
    End Sub
End Class

' One user's browser, with the cookie of its own session.
Public Class Browser
    Private ReadOnly Client As HttpClient
    Public Response As HttpResponseMessage
    Public Html As String

    Public Sub New(port As Integer)
        ' Each Browser has a CookieContainer of its own, so each one carries its own session
        ' cookie. Redirects are followed by default.
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri("http://127.0.0.1:" & port)}
    End Sub

    Public Function Open(path As String) As HttpResponseMessage
        Return Read(Client.GetAsync(path))
    End Function

    ' Posts the page back as its form does: its __VIEWSTATE and __EVENTVALIDATION, the event and the given fields.
    Public Function Post(target As String, argument As String, ParamArray fields As String()) As HttpResponseMessage
        Dim form As New Dictionary(Of String, String) From {{"__EVENTTARGET", target}, {"__EVENTARGUMENT", argument}}
        ' The view state and event validation come from the last page read into Html, so Post must
        ' follow an Open or another Post.
        For Each field As Match In Regex.Matches(Html, "name=""(__VIEWSTATE|__EVENTVALIDATION)"" id=""\w+"" value=""([^""]*)""")
            form(field.Groups(1).Value) = field.Groups(2).Value
        Next
        ' Fields come as name/value pairs, and a later pair with the same name overwrites an
        ' earlier value.
        For i = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return Read(Client.PostAsync("/passwordlistdocuments.aspx", New FormUrlEncodedContent(form)))
    End Function

    Private Function Read(request As Threading.Tasks.Task(Of HttpResponseMessage)) As HttpResponseMessage
        Response = request.Result
        ' Blocking on Result keeps each request finished before the next begins, so Html always
        ' belongs to Response.
        Html = Response.Content.ReadAsStringAsync().Result
        Return Response
    End Function

    Public Function Path() As String
        ' After redirects RequestMessage is the last request sent, so this gives the final path
        ' and query.
        Return Response.RequestMessage.RequestUri.PathAndQuery
    End Function
End Class
