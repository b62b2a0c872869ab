Imports System.IO
Imports System.Threading

' Runs cpprint.exe as a user would, against the CUPS queue "cpprint" that .ci/run sets up, and reads
' what reached the printer from the folder that the queue's device URI names.
Friend Module Printer

    Friend ReadOnly Home As String = AppDomain.CurrentDomain.BaseDirectory

    Friend Function Data(name As String) As String
        Return Path.Combine(Home, "data", name)
    End Function

    Friend Function Run(program As String, args As String, Optional environment As String() = Nothing) As String
        Dim info As New ProcessStartInfo("mono", program & " " & args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Home}
        For i As Integer = 0 To If(environment, {}).Length - 1 Step 2
            info.EnvironmentVariables(environment(i)) = environment(i + 1)
        Next
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ' Prints, checking that cpprint answered nothing, and returns the path of the job's file as the
    ' printer got it, with the job's title.
    Friend Function Print(args As String, Optional environment As String() = Nothing) As (Output As String, Title As String)
        Dim lpstat As New ProcessStartInfo("lpstat", "-v cpprint") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim folder As String = Process.Start(lpstat).StandardOutput.ReadToEnd().Split({"copy:"}, StringSplitOptions.None)(1).Trim()
        Dim before As String() = Directory.GetFiles(folder, "*.title")
        Assert.Equal("", Run("cpprint.exe", args, environment).Trim())
        Dim until As Date = Now.AddSeconds(30)
        Do
            Thread.Sleep(200)
            Dim titles As String() = Directory.GetFiles(folder, "*.title").Except(before).ToArray()
            If titles.Length > 0 Then
                Thread.Sleep(200)
                Return (Path.ChangeExtension(titles(0), ".out"), File.ReadAllText(titles(0)).Trim())
            End If
        Loop While Now < until
        Return (Nothing, Nothing)
    End Function

    Friend Function Pages(job As String) As Integer
        Return File.ReadAllLines(job).Count(Function(line) line.StartsWith("%%Page:"))
    End Function

End Module
