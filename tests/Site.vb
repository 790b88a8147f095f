''' <summary>The site as the README starts it (start.sh), on a port of its own, with its database
''' (src/App_Data/emr.db) reachable for seeding. Stopped at the end of the run.</summary>
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Fixed port handed to start.sh as PORT and used by Url, so every request in the run goes to
    ''' the server this fixture starts.
    ''' </summary>
    Public Const Port As Integer = 18080
    ''' <summary>
    ''' Points at the repository's own database file rather than a temporary copy, so rows seeded
    ''' through Db are the rows the running site reads.
    ''' </summary>
    Public ReadOnly Db As New Sqlite(Path.Combine(Sqlite.RepositoryRoot, "src", "App_Data", "emr.db"))
    Public ReadOnly Output As New Text.StringBuilder
    Private ReadOnly server As Process

    Public Sub New()
        ' UseShellExecute must be False for the output redirects and the PORT variable to take
        ' effect.
        Dim start As New ProcessStartInfo("bash", "start.sh") With {.WorkingDirectory = Sqlite.RepositoryRoot, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.EnvironmentVariables("PORT") = Port.ToString()
        server = Process.Start(start)
        ' Both handlers run on pool threads and may fire at once, hence the lock; the final event
        ' of each stream carries Nothing, which adds an empty line.
        AddHandler server.OutputDataReceived, Sub(s, e) SyncLockAppend(e.Data)
        AddHandler server.ErrorDataReceived, Sub(s, e) SyncLockAppend(e.Data)
        ' Reading both streams asynchronously keeps the pipes drained, so the server does not
        ' stall on a full buffer while the loop below polls.
        server.BeginOutputReadLine()
        server.BeginErrorReadLine()
        Dim deadline As Date = Date.Now.AddMinutes(3)
        Using probe As New HttpClient
            Do
                ' An early exit of start.sh fails at once with everything it printed, instead of
                ' waiting out the three minutes.
                If server.HasExited Then Throw New InvalidOperationException("start.sh ended: " & Output.ToString())
                Try
                    ' A refused connection comes out of .Result as an AggregateException and is
                    ' swallowed; it and any non-success status lead to another try half a second
                    ' later.
                    If probe.GetAsync(Url("/Login.aspx")).Result.IsSuccessStatusCode Then Exit Do
                Catch ex As AggregateException
                End Try
                If Date.Now > deadline Then Throw New TimeoutException("the site did not answer: " & Output.ToString())
                Threading.Thread.Sleep(500)
            Loop
        End Using
    End Sub

    Private Sub SyncLockAppend(line As String)
        SyncLock Output
            Output.AppendLine(line)
        End SyncLock
    End Sub

    Public Shared Function Url(path As String) As String
        Return "http://127.0.0.1:" & Port & path
    End Function

    ''' <summary>A browser signed in through the sign-in stand-in.</summary>
    Public Function SignIn(Optional userCode As String = "U01") As Browser
        Dim browser As New Browser
        ' The session cookie from this answer stays in the browser's container; Post throws if the
        ' sign-in answers with an error status.
        browser.Post("/Login.aspx?ReturnUrl=%2fLogin.aspx", New Dictionary(Of String, String) From {{"UserCode", userCode}})
        Return browser
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' TERM goes only to the process started here, the bash running start.sh; the fixture then
        ' waits at most 30 seconds for it to end.
        Process.Start("kill", "-TERM " & server.Id).WaitForExit()
        server.WaitForExit(30000)
    End Sub
End Class

''' <summary>
''' Test classes marked with collection "site" share one Site, built before the first of them and
''' disposed after the last.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class

''' <summary>Keeps the session cookie and posts forms as a browser does.</summary>
Public Class Browser
    ''' <summary>
    ''' Each Browser has its own cookie container, so two browsers hold separate sessions.
    ''' </summary>
    Public ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})

    Public Function [Get](path As String) As String
        Return Client.GetStringAsync(Site.Url(path)).Result
    End Function

    Public Function Post(path As String, fields As IDictionary(Of String, String)) As String
        ' {"UserCode","U 1"} becomes "UserCode=U+1", each key and value encoded separately.
        Dim body As String = String.Join("&", fields.Select(Function(f) WebUtility.UrlEncode(f.Key) & "=" & WebUtility.UrlEncode(f.Value)))
        Dim answer As HttpResponseMessage = Client.PostAsync(Site.Url(path), New StringContent(body, Text.Encoding.UTF8, "application/x-www-form-urlencoded")).Result
        ' A 4xx or 5xx answer throws HttpRequestException here rather than returning the error
        ' page.
        Return answer.EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>The allergy page for a patient's visit; the rest of the query string is added as given.</summary>
    Public Function Open(patientNo As String, Optional query As String = "&DoCode=D1&VisitNo=V1&OPIP=IP") As AllergyPage
        ' patientNo goes in unencoded and query must start with "&"; Open("P1") requests
        ' /EMR/Allergies.aspx?PT_No=P1&DoCode=D1&VisitNo=V1&OPIP=IP.
        Return New AllergyPage(Me, "/EMR/Allergies.aspx?PT_No=" & patientNo & query)
    End Function
End Class
