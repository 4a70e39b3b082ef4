Imports System.Configuration
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Http
Imports MySqlConnector
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Shared fixture: uses the site on 127.0.0.1:8080, or runs start.sh until the tests end.
Public Class Site
    Implements IDisposable
    ''' <summary>
    ''' Base address used both by the fixture's readiness probe and by every test client.
    ''' </summary>
    Public Const Url = "http://127.0.0.1:8080/"
    ''' <summary>
    ''' Two directories above the test binary's folder; both start.sh and the schema path are
    ''' resolved from here.
    ''' </summary>
    Public Shared ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."))
    ''' <summary>
    ''' Stays Nothing when the site already answered, so Dispose leaves a site it did not start
    ''' running.
    ''' </summary>
    Private Started As Process

    Public Sub New()
        If Not Answers() Then Start()
        ' xUnit builds a collection fixture once, so this reset runs once before the collection's
        ' tests, not between tests.
        SiteTest.ResetDatabase()
    End Sub

    Private Sub Start()
        Started = Process.Start(New ProcessStartInfo("bash", "start.sh") With {.WorkingDirectory = Root, .UseShellExecute = False})
        Dim deadline = DateTime.Now.AddMinutes(3)
        ' Polls once a second, but each probe can take up to 90 seconds, so the three-minute
        ' deadline can be overrun by about one probe.
        Do Until Answers()
            ' An exited script means the site will not come up, so it fails at once instead of
            ' waiting out the deadline.
            If Started.HasExited OrElse DateTime.Now > deadline Then Throw New Exception("start.sh did not bring the site up")
            Threading.Thread.Sleep(1000)
        Loop
    End Sub

    Private Shared Function Answers() As Boolean
        Try
            Using c As New HttpClient With {.Timeout = TimeSpan.FromSeconds(90)}
                ' Any exception, such as a refused connection or a timeout, is caught below and
                ' counts as not answering.
                Return c.GetAsync(Url & "IP/IPAjaxRequest.aspx").Result.IsSuccessStatusCode
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Started Is Nothing Then Return
        ' Sends SIGTERM to the bash process and waits only for kill itself to finish.
        Process.Start("kill", "-TERM " & Started.Id).WaitForExit()
        ' Waits at most 60 seconds for bash to exit and does not throw if it is still running.
        Started.WaitForExit(60000)
    End Sub
End Class

<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class

' Base of the tests: a fresh HTTP client (own cookies, so own session) per test.
<Collection("site")>
Public MustInherit Class SiteTest
    Implements IDisposable
    Private Shared ReadOnly Connection As String = ConfigurationManager.ConnectionStrings("CAS").ConnectionString
    ''' <summary>
    ''' Each test instance gets its own cookie container, so a session cookie from SignIn is kept
    ''' only within that test.
    ''' </summary>
    Protected ReadOnly Http As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri(Site.Url)}

    ' Signs in through the stand-in and, given a hospital code, picks that hospital as IP_SetMHCode does.
    Protected Sub SignIn(userCode As String, Optional hoCode As String = Nothing)
        ' The response body is discarded; only the cookies it sets matter.
        Http.GetStringAsync("SignIn.axd?UserCode=" & Uri.EscapeDataString(userCode)).Wait()
        If hoCode IsNot Nothing Then Ask("IP_SetMHCode", "MH_Code", hoCode)
    End Sub

    ' Body of IPAjaxRequest.aspx?ReqType=reqType&name1=value1&...
    Protected Function Ask(reqType As String, ParamArray namesAndValues() As String) As String
        Dim q = "IP/IPAjaxRequest.aspx?ReqType=" & Uri.EscapeDataString(reqType)
        ' Pairs are read two at a time, so a trailing name without a value is dropped:
        ' Ask("X","a","1","b") sends only a=1. Names are not escaped.
        For i = 0 To namesAndValues.Length - 2 Step 2
            q &= "&" & namesAndValues(i) & "=" & Uri.EscapeDataString(namesAndValues(i + 1))
        Next
        Return Http.GetStringAsync(q).Result
    End Function

    ' Runs the statements on ipdb, in order.
    Protected Shared Sub Sql(ParamArray statements() As String)
        Using c As New MySqlConnection(Connection)
            c.Open()
            ' All statements share one connection, and the first failing statement throws, so
            ' later ones do not run.
            For Each statement In statements
                Using cmd As New MySqlCommand(statement, c)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ' Empties every table, then loads the schema again, which puts back the hospital row.
    Public Shared Sub ResetDatabase()
        Dim tables As New List(Of String)
        Using c As New MySqlConnection(Connection)
            c.Open()
            Using r = New MySqlCommand("SHOW TABLES", c).ExecuteReader()
                While r.Read()
                    tables.Add("DELETE FROM " & r.GetString(0))
                End While
            End Using
        End Using
        ' The table list is collected first and deleted over a new connection after the reader's
        ' connection has closed.
        Sql(tables.ToArray())
        LoadSchema()
    End Sub

    Protected Shared Sub LoadSchema()
        ' The whole file is sent as a single command, so its statements run as one batch.
        Sql(IO.File.ReadAllText(IO.Path.Combine(Site.Root, "src", "App_Data", "schema.sql")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Http.Dispose()
    End Sub
End Class
