' Stand-in for RawPrint, which no registry here serves (the published one calls a Windows DLL). It
' sends a file's bytes unchanged to a CUPS queue.
Imports System.IO

Public Class Printer

    Public Sub PrintRawFile(printer As String, path As String, documentName As String, paused As Boolean)
        If Lp("-p """ & printer & """", "lpstat") <> 0 Then Throw New IOException("The printer name is invalid: " & printer)
        If Lp(String.Format("-d ""{0}"" -t ""{1}"" -o raw {2}""{3}""", printer, documentName, If(paused, "-H hold ", ""), path), "lp") <> 0 Then
            Throw New IOException("The job to " & printer & " failed")
        End If
    End Sub

    Private Shared Function Lp(args As String, command As String) As Integer
        Dim p As Process = Process.Start(New ProcessStartInfo(command, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return p.ExitCode
    End Function

End Class
