Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Windows.Forms
Imports cp30c

' Runs cp30c's own start-up once for this process as Main does (run as root, an administrator), from a folder with no config.ini yet.
Friend Module Panel

    Private started As Boolean

    Friend Sub Start()
        If started Then Return
        started = True
        Module1.AdminUser = Module1.IsAdminUser()
        File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config.ini"))
        Module1.Initialize()
    End Sub

    ' Waits up to five seconds for a condition, handling the panel's window messages meanwhile.
    Friend Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim until As Date = Now.AddSeconds(5)
        While Not condition() AndAlso Now < until
            Application.DoEvents()
            Thread.Sleep(50)
        End While
        Return condition()
    End Function

    Friend Function Fetch(port As String) As String
        Dim page As String = Nothing
        WaitFor(Function()
                    Try
                        page = New WebClient().DownloadString("http://127.0.0.1:" & port & "/")
                    Catch ex As WebException
                    End Try
                    Return page IsNot Nothing
                End Function)
        Return page
    End Function

    ' Runs cp30c.exe with Mono, as a user would, and waits for it to end.
    Friend Sub RunPanel(args As String)
        Dim info As New ProcessStartInfo("mono", "cp30c.exe " & args) With {
            .UseShellExecute = False, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        Process.Start(info).WaitForExit()
    End Sub

End Module
