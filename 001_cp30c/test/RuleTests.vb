Imports System.IO
Imports cp30c

''' <summary>
''' xUnit makes a new instance for each test, so this constructor runs before every test, but
''' Panel.Start acts only on its first call, so config.ini is deleted and rebuilt just once per run.
''' </summary>
Public Class RuleTests

    Public Sub New()
        Panel.Start()
    End Sub

    <Fact>
    Public Sub FirstStartMakesConfigFromItsTemplate()
        ' Panel.Start deleted config.ini before Initialize, so these values must come from the
        ' file that Initialize writes from its template.
        Assert.Equal("local", Module1.ReadINI(Module1.LocalINI, "httpd", "allow", "", True))
        Assert.Equal("27084", Module1.ReadINI(Module1.LocalINI, "httpd", "port", "", True))
    End Sub

    <Fact>
    Public Sub InstallStartupWritesTheShortcutAndUninstallRemovesIt()
        ' RunPanel starts a separate cp30c process. The shortcut it saves holds one Name=value
        ' line per property, which is why the checks look for whole "TargetPath=" and "Arguments="
        ' lines.
        Dim link As String = "/RensaVio 3.0 Client.lnk"
        Panel.RunPanel("-installstartup")
        Dim shortcut As String = File.ReadAllText(link)
        Assert.Contains("TargetPath=" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cp30c.exe"), shortcut)
        Assert.Contains("Arguments=/start", shortcut)

        ' The slash prefix and upper-case spelling are expected to undo what "-installstartup"
        ' did.
        Panel.RunPanel("/UNINSTALLSTARTUP")
        Assert.False(File.Exists(link))
    End Sub

    ' The runner is started with "-parallel none -noshadow" (build.sh).
    <Fact>
    Public Sub ArgumentsMatchEitherPrefixAndTakeTheNextValue()
        ' "/NoShadow" must match "-noshadow" whatever the case or prefix, and a bare "parallel"
        ' must match too. "shadow" is only part of a name, so it must not match.
        Assert.True(Module1.ArgExists("/NoShadow"))
        Assert.True(Module1.ArgExists("parallel"))
        Assert.False(Module1.ArgExists("shadow"))
        Assert.Equal("none", Module1.ArgValue("-parallel"))
        ' "-noshadow" is the last argument, so there is no next value and an empty string is
        ' expected.
        Assert.Equal("", Module1.ArgValue("noshadow"))
    End Sub

    <Fact>
    Public Sub WrittenValuesReadBackWithTheirEscapes()
        Dim ini As String = Path.GetTempFileName()
        Module1.WriteINI(ini, "one", "path", "c:\new" & vbCrLf & "next")
        Module1.WriteINI(ini, "two", "Key", "b")
        Module1.WriteINI(ini, "one", "key", "a")
        Assert.Equal("c:\new" & vbCrLf & "next", Module1.ReadINI(ini, "one", "PATH", "", True))
        Assert.Equal("a", Module1.ReadINI(ini, "one", "key"))
        Assert.Equal("b", Module1.ReadINI(ini, "two", "key"))
        ' Keys match in any case ("PATH", "Key"), but section "One" is not found, so the default
        ' is returned.
        Assert.Equal("none", Module1.ReadINI(ini, "One", "key", "none"))
        Assert.Contains("path=c:\\new\r\nnext", File.ReadAllText(ini))
        File.Delete(ini)
    End Sub

    <Fact>
    Public Sub MessagesFallBackToEnglishThenToTheDefault()
        ' Language is shared module state, so it is saved here and restored in Finally for the
        ' tests that follow in the same process.
        Dim language As String = Module1.Language
        Module1.Language = "fr_FR"
        Try
            ' No French text is expected for this key, so the English message must come back.
            Assert.Equal("Stop the client server?", Module1.GetMsg("FormMain", "VerifyStop"))
            Assert.Equal("fallback", Module1.GetMsg("FormMain", "NoSuchMessage", "fallback"))
        Finally
            Module1.Language = language
        End Try
    End Sub

End Class
