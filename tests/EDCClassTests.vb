''' <summary>
''' Runs EDCClass and the program's start against a web server on 127.0.0.1 that each test starts.
''' EDCClass saves into Application.StartupPath; the tests read from there and delete what they wrote.
''' </summary>
Public Class EDCClassTests
    Implements IDisposable

    ''' <summary>
    ''' Answers every request the tests' downloads make, and Dispose closes it.
    ''' </summary>
    Private ReadOnly Server As New HttpListener
    Private ReadOnly Url As String
    Private Folder As String = Application.StartupPath
    ''' <summary>
    ''' Holds each path handed out by Local. Dispose deletes them all, including any that no test
    ''' run ever created.
    ''' </summary>
    Private ReadOnly Written As New List(Of String)

    Sub New()
        ' Port 0 makes the OS pick a free loopback port. The probe is stopped so HttpListener can
        ' bind that port itself.
        Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        ' HttpListener prefixes must end with "/". Tests append page paths such as "plain"
        ' directly after it.
        Url = "http://127.0.0.1:" & CType(Probe.LocalEndpoint, IPEndPoint).Port & "/"
        Probe.Stop()
        Server.Prefixes.Add(Url)
        Server.Start()
        ' Each BeginGetContext accepts only one request. Serve re-arms it to keep the server
        ' answering.
        Server.BeginGetContext(AddressOf Serve, Nothing)
    End Sub

    ' Answers "page " and the path; a path with "short" gets "short", one with "missing" a 404.
    Private Sub Serve(ByVal Request As IAsyncResult)
        Dim Context As HttpListenerContext
        Try
            ' EndGetContext throws once Dispose has closed the listener. Returning then ends the
            ' chain of BeginGetContext calls.
            Context = Server.EndGetContext(Request)
        Catch
            Return
        End Try
        ' Re-arming before writing the reply lets the next request be accepted while this one is
        ' answered.
        Server.BeginGetContext(AddressOf Serve, Nothing)
        Dim UrlPath = Context.Request.Url.AbsolutePath
        ' For example, the path "/plain" gets the 11-byte body "page /plain", while "short" gets a
        ' 5-byte body.
        Dim Body = Text.Encoding.UTF8.GetBytes(If(UrlPath.Contains("short"), "short", "page " & UrlPath))
        ' The status must be set before the body is written, because the headers are sent with the
        ' first write.
        If UrlPath.Contains("missing") Then Context.Response.StatusCode = 404
        Context.Response.OutputStream.Write(Body, 0, Body.Length)
        Context.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Close()
        For Each FilePath In Written
            File.Delete(FilePath)
        Next
    End Sub

    ' The path of a file that a test may write; Dispose deletes it.
    Private Function Local(ByVal Name As String) As String
        Local = Path.Combine(Folder, Name)
        ' The function-name variable carries the return value. It is recorded before any file
        ' exists so that cleanup never misses it.
        Written.Add(Local)
    End Function

    Private Function Saved(ByVal Name As String) As String
        Return File.ReadAllText(Local(Name))
    End Function

    ' Execute may return while the download goes on: like the program's start, wait for the attempt to end.
    Private Shared Sub Run(ByVal EDC As EDCClass)
        EDC.Execute()
        ' Stops spinning once neither flag is set, or after 30 seconds. A timed-out attempt then
        ' shows up as failed assertions.
        Threading.SpinWait.SpinUntil(Function() Not (EDC.Running OrElse EDC.NotTried), 30000)
    End Sub

    Private Shared Sub AssertNear(ByVal Expected As Date, ByVal Actual As Date)
        ' Allows 10 seconds either way for the test's own run time.
        Assert.InRange(Actual, Expected.AddSeconds(-10), Expected.AddSeconds(10))
    End Sub

    <Fact>
    Public Sub PlainDownloadSavesPageAndTimeStamp()
        Dim EDC As New EDCClass(Url & "plain", 15, False, False, "plain.csv", "plain.txt", 4, Date.Now)
        Run(EDC)
        Assert.Equal("page /plain", Saved("plain.csv"))
        AssertNear(Date.Now, Date.Parse(Saved("plain.txt")))
        AssertNear(Date.Now, EDC.LastSuccess)
        Assert.Equal("plain.csv", EDC.SuccessFName)
        Assert.Equal("", EDC.ErrorMsg)
        ' With UpdMin 15 and OnceDaily False, the next try is about 15 minutes after the attempt.
        AssertNear(Date.Now.AddMinutes(15), EDC.NextTry)
        Assert.True(EDC.Change AndAlso Not EDC.Running AndAlso Not EDC.NotTried)
    End Sub

    <Fact>
    Public Sub OnceDailyNextTryIsOneMinutePastMidnight()
        Dim EDC As New EDCClass(Url & "daily", 15, True, False, "daily.csv", "", 4, Date.Now)
        Run(EDC)
        Assert.Equal("page /daily", Saved("daily.csv"))
        ' This is an exact match: the next try is always one minute past tomorrow's midnight,
        ' whatever the time of the run.
        Assert.Equal(Date.Today.AddDays(1).AddMinutes(1), EDC.NextTry)
    End Sub

    <Fact>
    Public Sub DateNamedDownloadFetchesTodayThenTomorrow()
        Dim Today = Date.Today.ToString("yyyyMMdd")
        Dim Tomorrow = Date.Today.AddDays(1).ToString("yyyyMMdd")
        ' Registers the three date-named files for deletion. Local's return value is dropped by
        ' the Action delegate.
        Array.ForEach({Today & ".csv", Tomorrow & ".csv", Today & "-da.csv"}, AddressOf Local)
        ' With AddFname True, FileName ".csv" is joined to a yyyyMMdd date. A "/" is inserted
        ' after the base, as WebRefUsed shows.
        Dim EDC As New EDCClass(Url & "d", 15, False, True, ".csv", "", 4, Date.Now)
        Run(EDC)
        Assert.Equal(Url & "d/" & Today & ".csv", EDC.WebRefUsed)
        Assert.Equal("page /d/" & Today & ".csv", Saved(Today & ".csv"))
        ' After today's file is fetched, the next try is one minute away rather than UpdMin.
        AssertNear(Date.Now.AddMinutes(1), EDC.NextTry)

        ' Today's file is in the folder now, so a new download fetches tomorrow's, and keeps UpdMin.
        EDC = New EDCClass(Url & "d/", 15, False, True, ".csv", "", 4, Date.Now)
        ' This base already ends in "/", and the request path still has a single slash.
        Run(EDC)
        Assert.Equal("page /d/" & Tomorrow & ".csv", Saved(Tomorrow & ".csv"))
        AssertNear(Date.Now.AddMinutes(15), EDC.NextTry)

        ' An empty FileName makes the expected name the date followed by "-da.csv".
        EDC = New EDCClass(Url & "d", 15, False, True, "", "", 4, Date.Now)
        Run(EDC)
        Assert.Equal("page /d/" & Today & "-da.csv", Saved(Today & "-da.csv"))
    End Sub

    <Fact>
    Public Sub FailedDownloadSavesNothing()
        For Each Page In {"short", "missing"}
            Dim Saves = {Local(Page & ".csv"), Local(Page & ".txt")}
            ' MinSize 5 against the 5-byte "short" body: the test expects that size to count as
            ' too small.
            Dim EDC As New EDCClass(Url & Page, 15, False, False, Page & ".csv", Page & ".txt", 5, Date.Now)
            Run(EDC)
            Assert.False(File.Exists(Saves(0)) OrElse File.Exists(Saves(1)))
            If Page = "short" Then
                Assert.Equal("Download size (5) below minimum size.", EDC.ErrorMsg)
            Else
                ' A failed download keeps its own error, not a size message.
                Assert.Contains("(404)", EDC.ErrorMsg)
            End If
            AssertNear(Date.Now.AddMinutes(15), EDC.NextTry)
            ' A failed attempt leaves LastSuccess at the default Date value.
            Assert.Equal(New Date, EDC.LastSuccess)
        Next
    End Sub

    <Fact>
    Public Sub ExecuteStartsNothingWhileRunning()
        Dim Busy = Local("busy.csv")
        Dim EDC As New EDCClass(Url & "busy", 15, False, False, "busy.csv", "", 4, Date.Now)
        ' Running is forced on, so Execute is expected to start no attempt at all.
        EDC.Running = True
        EDC.Execute()
        Threading.Thread.Sleep(1000)
        Assert.True(EDC.NotTried)
        Assert.False(File.Exists(Busy))
    End Sub

    <Fact>
    Public Sub StartSavesPageAndPrintsStatus()
        Dim Exe = GetType(EDCClass).Assembly.Location
        ' The started program saves into its own folder.
        Folder = Path.GetDirectoryName(Exe)
        Local("start.txt")
        Dim Args = Url & "start 15 False False start.csv start.txt 4"
        ' Type.GetType("Mono.Runtime") is non-null only under Mono, where the executable has to be
        ' started through mono.
        Dim Info = If(Type.GetType("Mono.Runtime") Is Nothing, New ProcessStartInfo(Exe, Args), New ProcessStartInfo("mono", """" & Exe & """ " & Args))
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Using Proc = Process.Start(Info)
            ' Expects Main's status format: the attempt time, WebRefUsed, the result, then "next
            ' try", separated by two spaces.
            Dim Reading = Proc.StandardOutput.ReadLineAsync()
            Reading.Wait(60000)
            ' Main loops forever, so the process is killed once the first line has been read.
            Proc.Kill()
            Assert.Contains(Url & "start  start.csv  next try", Reading.Result)
        End Using
        Assert.Equal("page /start", Saved("start.csv"))
    End Sub
End Class
