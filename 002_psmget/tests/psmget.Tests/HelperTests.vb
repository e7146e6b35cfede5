' Tests a helper program's Main by running it in-process against a local Python quote server,
' which it reaches through the http_proxy environment variable. xUnit builds one QuoteService for
' the whole test class. QuoteService finds the stubs folder, starts the script on a free loopback
' port and waits until that port accepts connections. Each test writes symbols.sm, deletes earlier
' outputs and the request log, and invokes the entry point. It then checks the logged URLs and the
' quote.sm, dummy.sm and error.sm files.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' Starts the quote-service stand-in (stubs/quoteservice) once and points http_proxy at it.
Public Class QuoteService
    Implements IDisposable
    Private ReadOnly proc As Process
    Public ReadOnly Log As String

    Public Sub New()
        Dim root = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Climbs parent folders until one holds stubs; if none does, root becomes Nothing and
        ' reading FullName throws.
        Do Until Directory.Exists(Path.Combine(root.FullName, "stubs"))
            root = root.Parent
        Loop
        ' Binding port 0 makes the OS pick a free port, and stopping the listener releases it for
        ' the script.
        Dim free = New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        ' The log path includes the port, so it matches this server instance.
        Log = Path.Combine(Path.GetTempPath(), "quoteservice-" & port & ".log")
        Dim script = Path.Combine(root.FullName, "stubs", "quoteservice", "quoteservice.py")
        proc = Process.Start(New ProcessStartInfo("python3", $"""{script}"" {port} ""{Log}""") With {.UseShellExecute = False})
        ' Tries a connection up to 100 times, 100 ms apart (about ten seconds), and carries on
        ' even if none succeeds.
        For i = 1 To 100
            Try
                Using New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' Set only once the server answers; it is process-wide, so every test's helper run uses
        ' it.
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        proc.Kill()
        File.Delete(Log)
    End Sub
End Class

' Runs the helper's entry point in-process; its files sit beside psmget.exe in the output folder
' (xunit.runner.json turns shadow copies off).
Public Class HelperTests
    Implements IClassFixture(Of QuoteService)
    Private Shared ReadOnly helper As Reflection.Assembly = Reflection.Assembly.Load("psmget")
    Private Shared ReadOnly dir As String = Path.GetDirectoryName(helper.Location)
    Private ReadOnly service As QuoteService

    Public Sub New(service As QuoteService)
        Me.service = service
    End Sub

    ' Writes symbols.sm, runs Main, returns the URLs the stand-in was asked for.
    Private Function Run(symbol As String, market As String, Optional price As String = "25") As String
        ' service.Log is absolute, so Path.Combine returns it unchanged; clearing old files keeps
        ' stale output from passing assertions.
        For Each f In {"quote.sm", "dummy.sm", "error.sm", service.Log}
            File.Delete(Path.Combine(dir, f))
        Next
        ' Run("MSFT", "USA", "27") writes ten "1" lines, then MSFT, USA and 27, thirteen lines in
        ' all.
        File.WriteAllLines(Path.Combine(dir, "symbols.sm"), Enumerable.Repeat("1", 10).Concat({symbol, market, price}))
        helper.EntryPoint.Invoke(Nothing, Nothing)
        ' An empty string means the helper made no request.
        Return If(File.Exists(service.Log), File.ReadAllText(service.Log), "")
    End Function

    Private Function Sm(name As String) As String
        Dim f = Path.Combine(dir, name)
        ' Nothing here means the file was never written, which differs from an empty file.
        Return If(File.Exists(f), File.ReadAllText(f), Nothing)
    End Function

    <Fact>
    Public Sub FetchWritesQuoteThenDone()
        For Each q In {({"MSFT", "USA", "27", """Microsoft Corporation"",27.45,27.80,27.10,27.44,27.46,27.20,61234500,+0.25,31.58,23.65,17.32,1.59,""MSFT"""}),
                       ({"VOD.L", "UK", "142.55", """Vodafone Group PLC"",142.60,143.90,141.75,142.55,142.65,141.90,98765400,+0.70,158.00,119.20,11.08,12.87,""VOD.L"""})}
            Run(q(0), q(1), q(2))
            Dim lines = File.ReadAllLines(Path.Combine(dir, "quote.sm"))
            Assert.True(Date.TryParse(lines(0), Nothing))
            ' After the timestamp come the server's CSV row and then a blank line.
            Assert.Equal({q(3), ""}, lines.Skip(1))
            Assert.Equal("DONE" & Environment.NewLine, Sm("dummy.sm"))
        Next
    End Sub

    <Theory>
    <InlineData("IBM", "USA", "finance.yahoo.com", Nothing)>
    <InlineData("IBM", "UK", "uk.finance.yahoo.com", Nothing)>
    <InlineData("2330.TW", "TW", "sg.finance.yahoo.com", Nothing)>
    <InlineData("IBM", "ES", "es.finance.yahoo.com", Nothing)>
    <InlineData("IBM", "DE", "de.finance.yahoo.com", Nothing)>
    <InlineData("IBM", "AU", "au.finance.yahoo.com", Nothing)>
    <InlineData("IBM", "JP", Nothing, "Object reference not set to an instance of an object")>
    <InlineData("", "USA", Nothing, Nothing)>
    Public Sub MarketChoosesHost(symbol As String, market As String, host As String, [error] As String)
        Dim asked = Run(symbol, market)
        ' A known host must yield exactly one request line with this field string; no host means
        ' no request.
        Assert.Equal(If(host Is Nothing, "", $"http://{host}/d/quotes.csv?s={symbol}&f=nl1hgbapvc1kjres&e=.csv" & vbLf), asked)
        Assert.Equal(host IsNot Nothing, Sm("quote.sm") IsNot Nothing)
        ' error.sm holds the exception message plus a newline; the empty-symbol case writes
        ' neither a quote nor an error.
        Assert.Equal(If([error] Is Nothing, Nothing, [error] & Environment.NewLine), Sm("error.sm"))
    End Sub
End Class
