' Starts the site as the README's start command does (start.sh: the SQL Server stand-in on a fresh
' database, fastcgi-mono-server4 and nginx on free ports) and stops it when the tests are done.
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Root starts at the test binaries' folder and is moved up by the constructor.
    ''' </summary>
    Public ReadOnly Root As String = AppContext.BaseDirectory
    Public ReadOnly BaseUrl As String
    Public ReadOnly DbFile As String
    ''' <summary>
    ''' A new temporary folder for each run gives the site a fresh database.
    ''' </summary>
    Private ReadOnly DataDir As String = Path.Combine(Path.GetTempPath(), "travel-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Server As Process
    Private ReadOnly Log As New Text.StringBuilder

    Public Sub New()
        While Not File.Exists(Path.Combine(Root, "start.sh"))
            ' BaseDirectory ends with a slash. Without trimming it, GetDirectoryName would only
            ' drop the slash and the first step would not reach the parent folder.
            Root = Path.GetDirectoryName(Root.TrimEnd("/"c))
        End While
        Dim port As Integer = FreePorts()
        BaseUrl = "http://127.0.0.1:" & port & "/Admin/"
        DbFile = Path.Combine(DataDir, "travel.db")
        ' Output is redirected so the script's log can be shown if start-up fails.
        Dim psi As New ProcessStartInfo("bash", Path.Combine(Root, "start.sh")) With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.Environment("PORT") = port.ToString()
        psi.Environment("DATA") = DataDir
        Server = Process.Start(psi)
        ' The handlers run on other threads, so appends go through the lock. A null line at the
        ' end of a stream adds an empty line.
        AddHandler Server.OutputDataReceived, Sub(s, e) SyncLockAppend(e.Data)
        AddHandler Server.ErrorDataReceived, Sub(s, e) SyncLockAppend(e.Data)
        ' Reading both streams stops the script from blocking on a full pipe.
        Server.BeginOutputReadLine()
        Server.BeginErrorReadLine()
        ' The loop polls every half second until the login page returns 200. It throws with the
        ' collected log if the script exits or four minutes pass. Connection errors while the
        ' servers start are ignored.
        Dim deadline As DateTime = DateTime.Now.AddMinutes(4)
        Do
            If Server.HasExited OrElse DateTime.Now > deadline Then Throw New Exception("The site did not start:" & vbLf & Log.ToString())
            Try
                If NewBrowser().Get("login.aspx").Status = 200 Then Exit Do
            Catch ex As HttpRequestException
            End Try
            Threading.Thread.Sleep(500)
        Loop
    End Sub

    Private Sub SyncLockAppend(ByVal line As String)
        SyncLock Log
            Log.AppendLine(line)
        End SyncLock
    End Sub

    ' A free port whose next two are free too (the stand-in and the FastCGI server take them)
    Private Shared Function FreePorts() As Integer
        Do
            ' Port 0 lets the system choose a free port. That port and the two after it must each
            ' be bindable, otherwise the loop tries a new port.
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            Try
                For i As Integer = 0 To 2
                    Dim l As New Sockets.TcpListener(IPAddress.Loopback, port + i)
                    l.Start()
                    l.Stop()
                Next
                Return port
            Catch ex As Sockets.SocketException
            End Try
        Loop
    End Function

    Public Function NewBrowser() As Browser
        Return New Browser(BaseUrl)
    End Function

    ' Reads or changes the site's database directly, with @p0, @p1, ... as parameters
    Public Function Scalar(ByVal sql As String, ParamArray values() As Object) As Object
        ' Each call opens its own connection to the site's database file. Values are bound in
        ' order as @p0, @p1 and so on.
        Using conn As New SqliteConnection("Data Source=" & DbFile)
            conn.Open()
            Using cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = sql
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                ' The result is the first column of the first row, or Nothing when there are no
                ' rows.
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) ends the whole process tree, including the servers the script started.
        ' Waiting before the delete lets their files close, and an IOException from files still in
        ' use is ignored.
        Server.Kill(True)
        Server.WaitForExit()
        Try
            Directory.Delete(DataDir, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

''' <summary>
''' Every class marked Collection("site") shares one SiteFixture, so the site starts once. xUnit
''' runs the tests of one collection one after another.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

' One visitor: its own cookies, redirects not followed
Public Class Browser
    ''' <summary>
    ''' Cookies is public so tests can read the remember cookie and add cookies to another browser.
    ''' </summary>
    Public ReadOnly Cookies As New CookieContainer
    Private ReadOnly Http As HttpClient

    Public Sub New(ByVal baseUrl As String)
        ' With redirects not followed, tests see the redirect status and its Location.
        Http = New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = Cookies}) With {.BaseAddress = New Uri(baseUrl)}
    End Sub

    Public Function [Get](ByVal url As String) As Reply
        Return New Reply(Http.GetAsync(url).GetAwaiter().GetResult())
    End Function

    ' Fields as name, value, name, value, ...
    Public Function Post(ByVal url As String, ParamArray fields() As String) As Reply
        Dim pairs As New List(Of KeyValuePair(Of String, String))
        ' The fields are read as name and value pairs in order. Repeated names such as key_m stay
        ' separate fields.
        For i As Integer = 0 To fields.Length - 1 Step 2
            pairs.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Return New Reply(Http.PostAsync(url, New FormUrlEncodedContent(pairs)).GetAwaiter().GetResult())
    End Function

    Public Function SignIn(ByVal user As String, ByVal password As String, Optional ByVal remember As Boolean = False) As Reply
        ' Without remember the rememberme field is sent empty.
        Return Post("login.aspx", "username", user, "password", password, "rememberme", If(remember, "1", ""))
    End Function
End Class

Public Class Reply
    Public ReadOnly Status As Integer
    Public ReadOnly Location As String = ""
    Public ReadOnly Body As String

    Public Sub New(ByVal response As HttpResponseMessage)
        ' The status enum becomes its number, for example 200 or 302.
        Status = response.StatusCode
        If response.Headers.Location IsNot Nothing Then Location = response.Headers.Location.ToString()
        ' The body is read for every reply, including redirects.
        Body = response.Content.ReadAsStringAsync().Result
    End Sub

    ' The page a redirect goes to, e.g. "login.aspx"
    Public ReadOnly Property RedirectPage() As String
        Get
            ' For "/Admin/login.aspx?x=1" the query is cut off, leaving "/Admin/login.aspx". The
            ' text after the last slash is "login.aspx". With no Location the result is an empty
            ' string.
            Dim path As String = Location.Split("?"c)(0)
            Return path.Substring(path.LastIndexOf("/"c) + 1)
        End Get
    End Property
End Class
