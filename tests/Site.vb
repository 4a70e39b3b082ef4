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
    Public Const Url = "http://127.0.0.1:8080/"
    Private ReadOnly Started As Process

    Public Sub New()
        If Answers() Then Return
        Dim root = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."))
        Started = Process.Start(New ProcessStartInfo("bash", "start.sh") With {.WorkingDirectory = root, .UseShellExecute = False})
        Dim deadline = DateTime.Now.AddMinutes(3)
        Do Until Answers()
            If Started.HasExited OrElse DateTime.Now > deadline Then Throw New Exception("start.sh did not bring the site up")
            Threading.Thread.Sleep(1000)
        Loop
    End Sub

    Private Shared Function Answers() As Boolean
        Try
            Using c As New HttpClient With {.Timeout = TimeSpan.FromSeconds(90)}
                Return c.GetAsync(Url & "IP/IPAjaxRequest.aspx").Result.IsSuccessStatusCode
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Started Is Nothing Then Return
        Process.Start("kill", "-TERM " & Started.Id).WaitForExit()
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
    Protected ReadOnly Http As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri(Site.Url)}

    Protected Sub SignIn(userCode As String)
        Http.GetStringAsync("SignIn.axd?UserCode=" & Uri.EscapeDataString(userCode)).Wait()
    End Sub

    ' Body of IPAjaxRequest.aspx?ReqType=reqType&name1=value1&...
    Protected Function Ask(reqType As String, ParamArray namesAndValues() As String) As String
        Dim q = "IP/IPAjaxRequest.aspx?ReqType=" & Uri.EscapeDataString(reqType)
        For i = 0 To namesAndValues.Length - 2 Step 2
            q &= "&" & namesAndValues(i) & "=" & Uri.EscapeDataString(namesAndValues(i + 1))
        Next
        Return Http.GetStringAsync(q).Result
    End Function

    ' Runs each statement on ipdb; an array after a statement gives its values as @p0, @p1, ...
    ' Returns the first value of the last statement.
    Protected Shared Function Sql(ParamArray statements() As Object) As Object
        Dim result As Object = Nothing
        Using c As New MySqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
            c.Open()
            For i = 0 To statements.Length - 1
                If TypeOf statements(i) Is Array Then Continue For
                Using cmd As New MySqlCommand(CStr(statements(i)), c)
                    If i + 1 < statements.Length AndAlso TypeOf statements(i + 1) Is Array Then
                        Dim n = 0
                        For Each v In CType(statements(i + 1), Array)
                            cmd.Parameters.AddWithValue("@p" & n, v) : n += 1
                        Next
                    End If
                    result = cmd.ExecuteScalar()
                End Using
            Next
        End Using
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Http.Dispose()
    End Sub
End Class
