Imports System.IO

''' <summary>
''' Each test runs cpprint.exe in its own process and inspects the file that the "cpprint" queue
''' wrote for the job.
''' </summary>
Public Class PrintTests

    <Theory>
    <InlineData("lines.txt", 2)>
    <InlineData("sections.txt", 3)>
    <InlineData("pic.png", 1)>
    <InlineData("pic.jpg", 1)>
    <InlineData("pic.gif", 1)>
    <InlineData("pic.bmp", 1)>
    <InlineData("pages.tif", 3)>
    <InlineData("doc.pdf", 2)>
    Public Sub DriverPrintingGivesEachFileItsPages(file As String, pages As Integer)
        ' "d FILE PRINTER" asks for driver printing. The output is PostScript, so Pages counts its
        ' "%%Page:" lines.
        Dim job = Printer.Print("d " & Printer.Data(file) & " cpprint")
        Assert.Equal(pages, Printer.Pages(job.Output))
    End Sub

    ' Mono names a job that it prints itself "Untitled"; the renderer's jobs carry the title.
    <Fact>
    Public Sub TitleAndCopiesReachThePrinter()
        ' In "0/3", the second field is the copy count, and 3 must appear in the output as
        ' "NumCopies 3".
        Dim job = Printer.Print("d " & Printer.Data("doc.pdf") & " cpprint ""A title"" 0/3")
        Assert.Equal("A title", job.Title)
        Assert.Contains("NumCopies 3", File.ReadAllText(job.Output))
    End Sub

    ' Options: colour, copies, collate, duplex, orientation 2 (landscape), priority, scale, source, size.
    <Fact>
    Public Sub OrientationAndPaperSizeReachTheDriverPrint()
        ' The fields give orientation 2 and size A4, with the paper source left empty. Landscape
        ' A4 is 297x210 mm, which is 841x594 points.
        Dim job = Printer.Print("d " & Printer.Data("lines.txt") & " cpprint Landscape 0/1/0/0/2/0/0//A4")
        Assert.Contains("%%DocumentMedia: 297x210mm 841 594", File.ReadAllText(job.Output))
    End Sub

    <Fact>
    Public Sub RawPrintingSendsTheBytesUnchanged()
        Dim job = Printer.Print("r " & Printer.Data("raw.prn") & " cpprint Raw")
        ' Raw printing is checked byte for byte against the source file.
        Assert.Equal(File.ReadAllBytes(Printer.Data("raw.prn")), File.ReadAllBytes(job.Output))
        Assert.Equal("Raw", job.Title)
    End Sub

    <Theory>
    <InlineData("CPDATA", "r%09{0}%09cpprint%09Sent+in%20CPDATA", "Sent in CPDATA")>
    <InlineData("", """r%09{0}%09cpprint%09Sent+as%20one""", "Sent as one")>
    <InlineData("", """r|{0}|cpprint|Split on bars""", "Split on bars")>
    Public Sub CommandsComeInEveryForm(variable As String, command As String, title As String)
        ' With CPDATA, the command comes from the environment with empty arguments. In the other
        ' forms it is one argument. %09 stands for a tab, and "+" and %20 stand for spaces.
        command = String.Format(command, Printer.Data("raw.prn"))
        Dim job = If(variable = "", Printer.Print(command), Printer.Print("", {variable, command}))
        Assert.Equal(title, job.Title)
        Assert.Equal(File.ReadAllBytes(Printer.Data("raw.prn")), File.ReadAllBytes(job.Output))
    End Sub

    <Theory>
    <InlineData("", "Missing arguments")>
    <InlineData("d nothing.txt", "permerr-generic")>
    <InlineData("d nothing.txt cpprint", "permerr-print-filenotfound")>
    <InlineData("d data/fake.pdf cpprint", "permerr-print-fileinvalid")>
    <InlineData("r data/raw.prn nosuchprinter", "permerr-printer")>
    Public Sub ErrorsAreAnswered(args As String, answer As String)
        ' On failure, cpprint prints an answer that starts with the error code. Print requires
        ' empty output, so Run is called directly here.
        Assert.StartsWith(answer, Printer.Run("cpprint.exe", args))
    End Sub

    ' Mono's registry keeps key names in lower case.
    <Fact>
    Public Sub ListShowsWhatTheSpoolerRegistered()
        ' A fresh temporary registry folder keeps the entries from other runs out, and both
        ' spooler.exe and cpprint.exe get the same path.
        Dim registry As String() = {"MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())}
        Printer.Run("spooler.exe", "printer office ""Generic PS"" 10.0.0.5 Upper,Manual A4,Letter 1 0 1", registry)
        Printer.Run("spooler.exe", "printer Fax ""Fax driver"" FILE: Tray A4 0 0 0", registry)
        Printer.Run("spooler.exe", "port 10.0.0.5", registry)
        ' The list columns are the name, then the driver and port, bins, colour, collate, duplex
        ' and media. Media moves from its place in the spooler's argument order to the last
        ' column.
        Assert.Equal("office" & vbTab & "Generic PS 10.0.0.5" & vbTab & "Upper,Manual" & vbTab & "1" & vbTab & "0" & vbTab & "1" & vbTab & "A4,Letter" & vbLf,
                     Printer.Run("cpprint.exe", "list", registry))
        ' listports prints one registered port per line.
        Assert.Equal("10.0.0.5" & vbLf, Printer.Run("cpprint.exe", "listports", registry))
    End Sub

End Class
