' Starts the real program as its users do, with the meter stand-in (stubs/meter) on a pseudo
' terminal in a temporary working folder, and reads what it logs there.
Public Class EndToEndTests
    Implements IDisposable

    ''' <summary>
    ''' Resolves the stubs folder four levels above the test output folder, so this path depends on
    ''' how deep the build output sits.
    ''' </summary>
    Private Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../stubs"))
    ''' <summary>
    ''' A uniquely named folder per test instance, so repeated or parallel runs never share readings
    ''' or log files.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "midaVo-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Every process started through Start, so Dispose can stop it even when a test fails.
    ''' </summary>
    Private ReadOnly Started As New List(Of Process)
    Private ReadOnly MeterGot As New ConcurrentQueue(Of String)

    Private ReadOnly Readings As String() = {
        "+1.2345E+0 VDC",
        "+1.2345E+0 VAC,+60.000E+0 HZ",
        "+9.9999E+9 OHMS",
        "+12.345E-3 VDC",
        "+1.5000E+3 OHMS",
        "+2.2000E+6 OHMS"}

    Public Sub New()
        Directory.CreateDirectory(Folder)
        File.WriteAllLines(Path.Combine(Folder, "readings.txt"), Readings)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills any process still running and waits for it before the folder is deleted beneath
        ' it.
        For Each p In Started
            If Not p.HasExited Then p.Kill()
            p.WaitForExit()
        Next
        Directory.Delete(Folder, True)
    End Sub

    Private Function Start(info As ProcessStartInfo) As Process
        info.WorkingDirectory = Folder
        ' UseShellExecute must be False for environment variables and stream redirection to take
        ' effect.
        info.UseShellExecute = False
        Dim p = Process.Start(info)
        Started.Add(p)
        Return p
    End Function

    Private Function StartMidaVo(arguments As String) As Process
        ' Runs midaVo.exe under mono, passing the quoted path to the built executable and then the
        ' test's raw argument string.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppContext.BaseDirectory, "midaVo.exe") & """ " & arguments)
        ' LD_PRELOAD makes the dynamic linker load the stub library into mono before any other
        ' library.
        info.EnvironmentVariables("LD_PRELOAD") = Path.Combine(Stubs, "ptyserial.so")
        Return Start(info)
    End Function

    ' The stand-in prints each line that it receives on standard error.
    Private Sub StartMeter(port As String, Optional ending As String = "")
        ' Passes the port name, the readings file and an optional line-ending mode; an empty
        ' ending only leaves a trailing space.
        Dim meter = Start(New ProcessStartInfo("bash", """" & Path.Combine(Stubs, "meter") & """ " & port & " readings.txt " & ending) With {
            .RedirectStandardError = True})
        ' A null Data marks the end of the stream, so it is skipped rather than queued.
        AddHandler meter.ErrorDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then MeterGot.Enqueue(e.Data)
        ' ErrorDataReceived only fires once asynchronous reading has begun.
        meter.BeginErrorReadLine()
    End Sub

    Private Function LogFiles() As String()
        ' Matches every file midaVo writes with this prefix, both the .csv and the .log.
        Return Directory.GetFiles(Folder, "midaVo_*")
    End Function

    Private Function CsvRows() As String()
        ' Until midaVo creates a .csv, an empty array is returned so that polling can go on.
        Dim csv = LogFiles().FirstOrDefault(Function(f) f.EndsWith(".csv"))
        Return If(csv Is Nothing, {}, File.ReadAllLines(csv))
    End Function

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim watch = Stopwatch.StartNew()
        ' Polls every 200 ms for up to 60 seconds; the assertion checks once more, so a success
        ' that comes late still passes.
        Do Until condition() OrElse watch.Elapsed.TotalSeconds > 60
            Threading.Thread.Sleep(200)
        Loop
        Assert.True(condition(), "timed out")
    End Sub

    Private Sub AssertLogged(Optional eol As String = vbCrLf)
        ' Header plus six rows, one per reading.
        WaitFor(Function() CsvRows().Length = 1 + Readings.Length)
        ' The first two columns are dropped from every row, so only the columns from Raw Value1 on
        ' are compared.
        Dim rows = CsvRows().Select(Function(r) String.Join(",", r.Split(","c).Skip(2))).ToArray()
        Assert.Equal({
            "Raw Value1,Raw Unit1,Value1,Unit1,Raw Value2,Raw Unit2,Value2,Unit2",
            "+1.2345E+0,VDC,1.2345,V DC,,,,",
            "+1.2345E+0,VAC,1.2345,V AC,+60.000E+0,HZ,60.000,Hz ",
            "+9.9999E+9,OHMS,0L.,MΩ ,,,,",
            "+12.345E-3,VDC,12.345,mV DC,,,,",
            "+1.5000E+3,OHMS,1.5000,kΩ ,,,,",
            "+2.2000E+6,OHMS,2.2000,MΩ ,,,,"}, rows)
        ' Read as ASCII; the log must begin with the identity reply and hold all six readings,
        ' each one followed by the expected ending, the last included.
        Dim log = File.ReadAllText(LogFiles().Single(Function(f) f.EndsWith(".log")), Text.Encoding.ASCII)
        Assert.StartsWith("FLUKE", log)
        Assert.Contains(String.Join(eol, Readings) & eol, log)
        ' Exactly the identify query and then the format command, in that order, and nothing more.
        Assert.Equal({"*IDN?", "FORMAT 2"}, MeterGot.ToArray())
    End Sub

    <Fact>
    Public Sub ConnectsShowsAndLogsReadings()
        StartMeter("COM5")
        StartMidaVo("COM5")
        AssertLogged()
    End Sub

    <Fact>
    Public Sub ReadsLinesEndedByABareCarriageReturn()
        ' The cr mode ends lines with a bare carriage return, so AssertLogged looks for vbCr in
        ' the log.
        StartMeter("COM6", "cr")
        StartMidaVo("COM6")
        AssertLogged(vbCr)
    End Sub

    <Fact>
    Public Sub NoLoggingWritesNoFiles()
        StartMeter("COM5")
        ' A lower-case port name with -n; no files may appear even after the exchange has reached
        ' FORMAT 2.
        StartMidaVo("com5 -n")
        WaitFor(Function() MeterGot.Contains("FORMAT 2"))
        ' Leaves two seconds for readings to arrive after the handshake; any log file made in that
        ' time fails the test.
        Threading.Thread.Sleep(2000)
        Assert.Empty(LogFiles())
    End Sub

    <Fact>
    Public Sub KeepsTryingUntilThePortComesUp()
        ' Started before any meter exists on COM7, so the program must keep running rather than
        ' exit.
        Dim program = StartMidaVo("COM7")
        Threading.Thread.Sleep(3000)
        Assert.False(program.HasExited)
        Assert.Empty(LogFiles())
        StartMeter("COM7")
        AssertLogged()
    End Sub
End Class
