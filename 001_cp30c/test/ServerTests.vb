Imports System.IO
Imports cp30c

''' <summary>
''' The constructor runs for every test, but Panel.Start initialises only once.
''' </summary>
Public Class ServerTests

    Public Sub New()
        Panel.Start()
    End Sub

    <Fact>
    Public Sub StartServesAPageAndStopEndsTheServer()
        Module1.StartServer()
        ' The server may not be listening yet, so Fetch retries for up to five seconds. The page
        ' it serves names cp30c.http.
        Assert.Contains("cp30c.http", Panel.Fetch("27084"))
        Assert.True(Module1.IsServerRunning())
        ' The server's "serving on" line is expected to reach the startup log.
        Assert.Contains("serving on 127.0.0.1:27084", File.ReadAllText(Module1.StartupLog))

        Module1.StopServer()
        Assert.False(Module1.IsServerRunning())
        ' The server loops until cp30c.die exists and deletes it as it exits. If the file is gone,
        ' the loop ended and the file was removed.
        Assert.False(File.Exists(Module1.DieFile))
    End Sub

    <Fact>
    Public Sub RestartServesFromANewProcess()
        Module1.StartServerOrService()
        ' The page includes the server's process id, so before and after differ only if -restart
        ' started a new process.
        Dim before As String = Panel.Fetch("27084")
        Panel.RunPanel("-restart")
        Dim after As String = Panel.Fetch("27084")
        Module1.StopServerOrService()
        Assert.Contains("cp30c.http", after)
        Assert.NotEqual(before, after)
    End Sub

    <Fact>
    Public Sub SavedPortIsServedAtTheNextStart()
        ' At start, the server reads port= under [httpd] in config.ini, and its page reports that
        ' port. Finally restores 27084, which the other tests fetch from.
        Module1.WriteINI(Module1.LocalINI, "httpd", "port", "27185")
        Try
            Module1.StartServer()
            Assert.Contains("port 27185", Panel.Fetch("27185"))
        Finally
            Module1.StopServer()
            Module1.WriteINI(Module1.LocalINI, "httpd", "port", "27084")
        End Try
    End Sub

    <Fact>
    Public Sub RunClientGivesWhatTheServerPrinted()
        Dim results As String = "", errors As String = ""
        Module1.RunClient(New String() {"-passcode"}, True, results, errors)
        ' -passcode prints a number from 100000 to 999999, which is six digits followed by a line
        ' ending.
        Assert.Matches("^\d{6}\s*$", results)
        Assert.Equal("", errors)

        Module1.RunClient(New String() {"-nosuchflag"}, True, results, errors)
        Assert.Equal("", results)
        ' The server names the unknown argument on its error output and exits with 1, so nothing
        ' reaches results.
        Assert.Contains("-nosuchflag", errors)
    End Sub

    <Fact>
    Public Sub ShellRunWaitsForTheCommandAndReadsAllItsOutput()
        Dim done As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Module1.ShellRun("sh", "-c ""sleep 1; touch " & done & """", False, True, True)
        ' The command sleeps a second before creating the file, so the file exists here only if
        ' ShellRun waited.
        Assert.True(File.Exists(done))
        File.Delete(done)

        Dim results As String = "", errors As String = ""
        ' The command writes 100000 bytes to its error output before any standard output. Reading
        ' one stream to its end before the other could block, so the ten-second Wait turns a hang
        ' into a failure.
        Dim run As Task = Task.Run(Sub() Module1.ShellRun("sh", "-c ""head -c 100000 /dev/zero | tr '\0' e >&2; echo done""", False, True, True, True, results, errors))
        Assert.True(run.Wait(10000))
        Assert.Equal("done" & vbLf, results)
        Assert.Equal(100000, errors.Length)
    End Sub

    <Fact>
    Public Sub PanelShowsCaptionsAndFollowsTheServer()
        Dim form As New FormMain()
        form.Show()
        Try
            Assert.Equal("RensaVio 3.0 Client", form.Text)
            Assert.Equal("Start", form.ButtonStart.Text)
            Assert.Equal("Port", form.LabelPort.Text)
            Assert.Equal("27084", form.TextPort.Text)
            Assert.True(form.ButtonStart.Enabled)
            Assert.True(form.ButtonSave.Enabled)

            Module1.StartServer()
            ' WaitFor handles window messages while it polls, so the form can update its buttons
            ' while the test waits.
            Assert.True(Panel.WaitFor(Function() form.ButtonStop.Enabled))
            Assert.True(form.ButtonAccess.Enabled And form.ButtonPass.Enabled)
            Assert.False(form.ButtonStart.Enabled Or form.ButtonSave.Enabled)

            Module1.StopServer()
            Assert.True(Panel.WaitFor(Function() form.ButtonStart.Enabled))
            Assert.False(form.ButtonStop.Enabled)
        Finally
            form.Close()
        End Try
    End Sub

End Class
