Imports System.IO
Imports cp30c

Public Class UpdateTests

    Public Sub New()
        Panel.Start()
    End Sub

    ' Under Mono, File.Exists("updates\cp30c.setup.exe") looks for a file of that very name, so the
    ' installer goes under updates/ and a link of that name stands beside it, as README says.
    <Fact>
    Public Sub UpdateIsOfferedOnlyWhenTheInstallerIsInTheCurrentFolder()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim current As String = Environment.CurrentDirectory
        Directory.CreateDirectory(folder)
        Environment.CurrentDirectory = folder
        Dim form As New FormMain()
        form.Show()
        Try
            Assert.False(form.ButtonUpdate.Enabled)

            Directory.CreateDirectory("updates")
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cp30c.setup.exe"), "updates/cp30c.setup.exe")
            Process.Start(New ProcessStartInfo("ln", "-s updates/cp30c.setup.exe ""updates\cp30c.setup.exe""") With {.UseShellExecute = False}).WaitForExit()
            Assert.True(Panel.WaitFor(Function() form.ButtonUpdate.Enabled))
        Finally
            form.Close()
            Environment.CurrentDirectory = current
        End Try
    End Sub

End Class
