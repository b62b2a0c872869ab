' Stand-in for cp30c.http.exe, the client's local HTTP server, a separate program of the product
' that is not here. With -start it serves a short page on 127.0.0.1 at the port of [httpd] in the
' config.ini of its own folder, until cp30c.die appears there; with -passcode it prints a passcode
' that it makes; anything else it names on its error output and exits non-zero.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Module Server

    Function Main(args() As String) As Integer
        Dim home As String = Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName)
        Dim command As String = "", unknown As New List(Of String)
        Dim i As Integer = 0
        While i < args.Length
            Select Case args(i).ToLower()
                Case "-start", "-passcode"
                    command = args(i).ToLower()
                Case "-lang"
                    i += 1
                Case Else
                    unknown.Add(args(i))
            End Select
            i += 1
        End While

        If command = "" OrElse unknown.Count > 0 Then
            Console.Error.WriteLine("cp30c.http: not understood: " & String.Join(" ", unknown))
            Return 1
        ElseIf command = "-passcode" Then
            Console.WriteLine(New Random().Next(100000, 1000000))
            Return 0
        End If

        Dim port As Integer = CInt(PortOf(Path.Combine(home, "config.ini")))
        Dim dieFile As String = Path.Combine(home, "cp30c.die")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("serving on 127.0.0.1:" & port)
        While Not File.Exists(dieFile)
            If listener.Pending() Then
                Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                    Dim reader As New StreamReader(stream)
                    While Not String.IsNullOrEmpty(reader.ReadLine())
                    End While
                    Dim page As String = "<html><body>cp30c.http stand-in, process " & Process.GetCurrentProcess().Id & ", port " & port & "</body></html>"
                    Dim writer As New StreamWriter(stream)
                    writer.Write("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: text/html" & vbCrLf & "Content-Length: " & page.Length & vbCrLf & vbCrLf & page)
                    writer.Flush()
                End Using
            Else
                Threading.Thread.Sleep(100)
            End If
        End While
        listener.Stop()
        File.Delete(dieFile)
        Console.WriteLine("stopped")
        Return 0
    End Function

    ' The port line of the [httpd] section.
    Function PortOf(configFile As String) As String
        Dim section As String = ""
        For Each line As String In File.ReadAllLines(configFile)
            If line.StartsWith("[") Then section = line
            If section = "[httpd]" AndAlso line.StartsWith("port=") Then Return line.Substring(5)
        Next
        Return "27084"
    End Function

End Module
