Imports System.IO
Imports cp30c

Public Class UpdateTests

    Public Sub New()
        Panel.Start()
    End Sub

    ' The installer is looked for under updates in the program folder, whatever the current folder.
    <Fact>
    Public Sub UpdateIsOfferedOnlyWhenTheInstallerIsInTheProgramFolder()
        Dim updates As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "updates")
        Dim form As New FormMain()
        form.Show()
        Try
            ' The updates folder does not exist yet, so the update button starts disabled.
            Assert.False(form.ButtonUpdate.Enabled)

            Directory.CreateDirectory(updates)
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cp30c.setup.exe"), Path.Combine(updates, "cp30c.setup.exe"))
            ' The form must notice the copied installer while it is open. WaitFor polls for up to
            ' five seconds.
            Assert.True(Panel.WaitFor(Function() form.ButtonUpdate.Enabled))
        Finally
            form.Close()
            ' The folder is deleted recursively so that later tests start with no installer.
            Directory.Delete(updates, True)
        End Try
    End Sub

End Class
