' Stand-in for O2S.Components.PDFRender4NET, a PDF renderer that no registry here serves. It holds
' only the members that cpprint calls, and hands the PDF to CUPS, which renders it for the printer.
Imports System.Drawing.Printing
Imports System.IO

Public Class PDFFile

    Private ReadOnly fileName As String

    Private Sub New(fileName As String)
        Me.fileName = fileName
    End Sub

    ' Throws for a file that does not start as a PDF does.
    Public Shared Function Open(fileName As String) As PDFFile
        Dim head(4) As Byte
        Using f As FileStream = File.OpenRead(fileName)
            f.Read(head, 0, head.Length)
        End Using
        If Text.Encoding.ASCII.GetString(head) <> "%PDF-" Then Throw New InvalidDataException(fileName & " is not a PDF file")
        Return New PDFFile(fileName)
    End Function

    Public Sub Print(settings As Printing.PDFPrintSettings)
        Dim lp As Process = Process.Start(New ProcessStartInfo("lp", String.Format("-d ""{0}"" -t ""{1}"" -n {2} ""{3}""",
            settings.PrinterSettings.PrinterName, settings.DocumentName, settings.PrinterSettings.Copies, fileName)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim errors As String = lp.StandardError.ReadToEnd()
        lp.WaitForExit()
        If lp.ExitCode <> 0 Then Throw New IOException(errors.Trim())
    End Sub

End Class

Namespace Printing

    Public Enum PageScaling
        None
        Uniform
        Cutoff
    End Enum

    Public Class PDFPrintSettings

        Public Sub New(printerSettings As PrinterSettings)
            Me.PrinterSettings = printerSettings
        End Sub

        Public ReadOnly Property PrinterSettings As PrinterSettings
        Public Property DocumentName As String
        Public Property PageScaling As PageScaling
        Public Property PaperSource As PaperSource
        Public Property PaperSize As PaperSize
        Public Property BitmapPrintResolution As Integer

    End Class

End Namespace
