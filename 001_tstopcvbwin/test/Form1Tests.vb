''' <summary>
''' Tests the built program and its Form1 as a line-based server on a loopback TCP port. The
''' constructor passes the port and a per-process temporary registration folder through environment
''' variables, so every test in a run shares them. Registration tests launch the executable under
''' mono and poll for the record file. Serving tests open Form1 in-process, pump its messages, then
''' send one-line commands and check the split answer.
''' </summary>
Public Class Form1Tests
    Const Port As Integer = 7393
    Shared ReadOnly Reg As String = Path.Combine(Path.GetTempPath(), "tstopcvbwin-reg-" & Process.GetCurrentProcess().Id)
    Shared ReadOnly Record As String = Path.Combine(Reg, "samplevendor.opctst_vbw32.1")

    Public Sub New()
        Environment.SetEnvironmentVariable("OPCSRV_PORT", Port.ToString())
        Environment.SetEnvironmentVariable("OPCSRV_REG", Reg)
    End Sub

    ' Runs the built program with a switch until its registration record is there (or gone), then
    ' ends it in its message box.
    Private Shared Sub RunUntil(ByVal switch As String, ByVal recorded As Boolean)
        ' The path is quoted so a base directory with spaces stays one argument.
        Using p As Process = Process.Start("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tstopcvbwin.exe") & """ " & switch)
            Try
                ' Polls at most 300 times at 100 ms, about 30 seconds, before the assertion
                ' decides.
                For i As Integer = 1 To 300
                    If File.Exists(Record) = recorded Then Exit For
                    Threading.Thread.Sleep(100)
                Next
                Assert.Equal(recorded, File.Exists(Record))
            Finally
                ' Kill runs even when the assertion fails, because the program waits in its
                ' message box.
                p.Kill()
            End Try
        End Using
    End Sub

    ' Opens Form1 as the program's start does, handles its messages for a while, runs the check and
    ' closes the form.
    Private Shared Sub Serving(ByVal ms As Integer, ByVal check As Action)
        Dim f As New Form1()
        f.Show()
        Try
            Dim until As DateTime = DateTime.UtcNow.AddMilliseconds(ms)
            ' With ms of 0 the loop body never runs, so the check comes right after Show.
            While DateTime.UtcNow < until
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            check()
        Finally
            f.Close()
        End Try
    End Sub

    ' One command to the server; the answer split into name, quality, time and value.
    Private Shared Function Ask(ByVal line As String) As String()
        Using client As New TcpClient()
            client.Connect(IPAddress.Loopback, Port)
            Dim writer As New StreamWriter(client.GetStream())
            writer.Write(line & vbLf)
            writer.Flush()
            ' Splitting into at most 4 parts keeps any spaces of the value inside the fourth
            ' element.
            Return New StreamReader(client.GetStream()).ReadLine().Split(New Char() {" "c}, 4)
        End Using
    End Function

    <Fact>
    Public Sub RegisterRecordsTheProgId()
        ' Deleting first makes the poll wait for a new record rather than one left by another
        ' test.
        File.Delete(Record)
        RunUntil("-reg", True)
        Assert.StartsWith("{7ADCBB57-943C-4D32-B4D6-365221DEF221}", File.ReadAllText(Record))
    End Sub

    <Fact>
    Public Sub UnregisterRemovesTheRecord()
        RunUntil("/reg", True)
        RunUntil("/unreg", False)
    End Sub

    <Fact>
    Public Sub ServeAddsTheTwoTags()
        Serving(0, Sub()
                       Assert.Equal("0", Ask("read tst.w_i32")(1))
                       Assert.Equal("tst.r_f32", Ask("read tst.r_f32")(0))
                   End Sub)
    End Sub

    <Fact>
    Public Sub TimerRefreshesTheReadTag()
        Serving(1500, Sub()
                          Dim answer As String() = Ask("read tst.r_f32")
                          Assert.Equal("192", answer(1))
                          ' Expects the reply time's seconds times 0.1, so at 37 seconds the value
                          ' is 3.7, parsed with invariant culture.
                          Assert.Equal(CSng(DateTimeOffset.Parse(answer(2)).Second * 0.1), Single.Parse(answer(3), Globalization.CultureInfo.InvariantCulture))
                      End Sub)
    End Sub

    <Fact>
    Public Sub ClientWritesEchoOnlyOnTheWritableTag()
        Serving(0, Sub()
                       Assert.Equal("ok", Ask("write tst.w_i32 42")(0))
                       Dim answer As String() = Ask("read tst.w_i32")
                       Assert.Equal("192", answer(1))
                       Assert.Equal("42", answer(3))
                       Assert.Equal("error", Ask("write tst.r_f32 1")(0))
                   End Sub)
    End Sub

    <Fact>
    Public Sub ClosingStopsTheServer()
        Serving(0, Sub() Ask("read tst.w_i32"))
        ' After Serving closes the form, a new connection on Port must fail with a
        ' SocketException.
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient().Connect(IPAddress.Loopback, Port))
    End Sub
End Class
