' Runs the built program as its users do: under Mono on the X display, its port being one end of a
' socat cable, with the modem-line stand-in preloaded; what reaches the cable's other end is read.
Public Class RelayJobsTests
    Implements IDisposable

    ''' <summary>
    ''' Base directory of the test assembly; the program and the preload library are both found
    ''' relative to it.
    ''' </summary>
    Private ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Each test instance gets its own random folder, so port links and missing paths never collide
    ''' between tests; Dispose deletes it.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly PortPath As String = Path.Combine(Folder, "port")
    Private ReadOnly Processes As New List(Of Process)
    Private ReadOnly Received As New List(Of Byte)

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' socat creates a pseudo-terminal linked at PortPath, and with -u copies only from it to
        ' its stdout, so whatever the program writes to the port shows up on cable's standard
        ' output.
        Dim cable = Start("socat", "-u pty,raw,echo=0,link=" & PortPath & " STDOUT")
        Dim reader As New Thread(
            Sub()
                ' Reads byte by byte until ReadByte returns -1 at end of stream; background status
                ' keeps this thread from holding the test process open.
                Dim value = cable.StandardOutput.BaseStream.ReadByte()
                Do While value >= 0
                    ' Received is shared with Arrived on the test thread, so both take this lock.
                    SyncLock Received
                        Received.Add(CByte(value))
                    End SyncLock
                    value = cable.StandardOutput.BaseStream.ReadByte()
                Loop
            End Sub) With {.IsBackground = True}
        reader.Start()
        ' The link exists only once socat has set up the pty. WaitFor gives up silently after 20
        ' seconds, so a missing link surfaces later as a failed test.
        WaitFor(Function() File.Exists(PortPath))
    End Sub

    <Theory>
    <InlineData("TurnOn", New Byte() {&H99})>
    <InlineData("TurnOff", New Byte() {&H11})>
    <InlineData("Toggle", New Byte() {})>
    Public Sub CommandLineSendsItsCodeAndQuits(action As String, expected As Byte())
        Dim program = StartProgram(PortPath & " " & action)
        Assert.True(program.WaitForExit(30000), "the program did not quit")
        ' The pause lets the reader thread copy any late bytes, which matters most for Toggle,
        ' where an empty array must mean nothing arrived.
        Thread.Sleep(1000)
        Assert.Equal(expected, Arrived())
    End Sub

    <Fact>
    Public Sub WindowButtonsSendOnAndOffCodes()
        StartProgram(PortPath)
        ' search can print several window ids, one per line, and the first is taken.
        Dim window = Xdotool("search --sync --name ""Remote Relay Control""").Split(ControlChars.Lf)(0)
        Xdotool("windowfocus --sync " & window)
        Xdotool("key space")
        ' Waiting for each byte before the next key press keeps the arrival order tied to the
        ' buttons.
        WaitFor(Function() Arrived().Length >= 1)
        ' Tab moves focus to the next control, so this space presses a different button than the
        ' first.
        Xdotool("key Tab space")
        WaitFor(Function() Arrived().Length >= 2)
        Assert.Equal(New Byte() {&H99, &H11}, Arrived())
    End Sub

    <Fact>
    Public Sub PortThatCannotBeOpenedBringsUpTheErrorBoxThenQuitsWithoutWriting()
        Dim program = StartProgram(Path.Combine(Folder, "missing") & " TurnOn")
        Dim box = Xdotool("search --sync --name ""Error while opening COM Port""")
        ' Xdotool returns an empty string when search times out, so a non-empty id shows the box
        ' appeared.
        Assert.NotEqual("", box)
        Xdotool("windowfocus --sync " & box & " key Return")
        Assert.True(program.WaitForExit(30000), "the program did not quit")
        Assert.Equal("", program.StandardOutput.ReadToEnd())
    End Sub

    <Fact>
    Public Sub WindowStaysAfterTheErrorBoxOfAButton()
        StartProgram(Path.Combine(Folder, "missing"))
        Dim window = Xdotool("search --sync --name ""Remote Relay Control""").Split(ControlChars.Lf)(0)
        Xdotool("windowfocus --sync " & window & " key space")
        Xdotool("windowfocus --sync " & Xdotool("search --sync --name ""Error while opening COM Port""") & " key Return")
        ' Gives the program time to close its window if it were going to, before checking that the
        ' window is still listed.
        Thread.Sleep(2000)
        Assert.Contains(window, Xdotool("search --name ""Remote Relay Control"""))
    End Sub

    Private Function StartProgram(arguments As String) As Process
        Dim exe = Path.Combine(Here, "RelarControloverUSART.exe")
        Return Start("mono", """" & exe & """ " & arguments,
                     Path.GetFullPath(Path.Combine(Here, "../../../../stubs/modemlines.so")))
    End Function

    Private Function Xdotool(arguments As String) As String
        Dim tool = Start("xdotool", arguments)
        ' Returns an empty string on timeout instead of blocking. The process remains in Processes
        ' for Dispose to kill.
        If Not tool.WaitForExit(20000) Then Return ""
        Return tool.StandardOutput.ReadToEnd().Trim()
    End Function

    Private Function Start(file As String, arguments As String, Optional preload As String = Nothing) As Process
        Dim info As New ProcessStartInfo(file, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        ' LD_PRELOAD makes the dynamic loader load this library into mono's process.
        If preload IsNot Nothing Then info.EnvironmentVariables("LD_PRELOAD") = preload
        Dim started = Process.Start(info)
        ' Recorded so that Dispose can kill it if it is still running.
        Processes.Add(started)
        Return started
    End Function

    Private Function Arrived() As Byte()
        SyncLock Received
            Return Received.ToArray()
        End SyncLock
    End Function

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        ' Polls every 50 ms for up to 20 seconds, then returns without failing and leaves
        ' reporting to the assertion that follows.
        Dim deadline = DateTime.Now.AddSeconds(20)
        Do Until condition() OrElse DateTime.Now > deadline
            Thread.Sleep(50)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each started In Processes
            ' Killing socat ends its output stream, which ends the reader loop.
            If Not started.HasExited Then started.Kill()
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class
