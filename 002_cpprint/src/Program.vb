' A console print utility that takes its arguments from the CPDATA environment variable, from a
' single packed argument, or from the normal command line. It then either lists printers or TCP/IP
' ports from the registry, or prints one file in driver mode ("d") or raw mode ("r"). Driver mode
' sends PDFs to the PDF library and hands unknown file types to the shell's printto verb. It loads
' images, TIFF frames and text into module fields, which the PrintPage handler reads page by page
' while PrintDocument.Print runs. Main must fill the option fields before DriverPrint runs, and
' DriverPrint must load the document before calling Print. Every outcome is written to stdout as a
' tab-separated code such as permerr-printer, and an empty line means success.
Imports System.IO
Imports O2S.Components.PDFRender4NET
Imports System.Drawing.Drawing2D
Imports System.Text
Imports System.Drawing.Imaging
Imports Microsoft.Win32
Imports System.Environment
Imports rawprint
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Configuration
Imports System.Security.Permissions
''' <summary>
''' Contains all functions for print to DRIVER or RAW options.
''' </summary>
Module Program
    ''' <summary>
    ''' True when the trimmed text still holds a form feed. It chooses between page-per-form-feed
    ''' text and continuous text, both when sizing the font and when drawing pages.
    ''' </summary>
    Dim HasFF As Boolean = False
    'Tifs read by DriverPrint.
    Dim DocImage As Image
    ''' <summary>
    ''' Zero-based index of the next TIFF frame or the next form-feed text page to draw. PrintPage
    ''' advances it after each sheet.
    ''' </summary>
    Dim DocPage As Int32
    ''' <summary>
    ''' Frame dimension GUIDs of the loaded TIFF. Only the first entry is used to select frames.
    ''' </summary>
    Dim DocPages() As Guid
    ''' <summary>
    ''' Raw text of each form-feed-delimited page. It is split into lines again when the page is
    ''' drawn.
    ''' </summary>
    Dim TxtPages() As String
    ''' <summary>
    ''' All lines of a text file that has no form feeds. DocLine is the cursor that carries the
    ''' position from one sheet to the next.
    ''' </summary>
    Dim AllLines() As String
    Dim DocLine As Integer
    ''' <summary>
    ''' Line count of the tallest page and length of the longest line. Both start at zero and only
    ''' grow through Math.Max, and DriverPrint uses them to shrink the font until the text fits.
    ''' </summary>
    Dim MaxRows As Integer = 0
    Dim MaxCols As Integer = 0
    Dim PrintFont As Font
    Dim settings As PrinterSettings
    ''' <summary>
    ''' Point size of the text font, recalculated in DriverPrint. Cpi and Lpi are derived from it
    ''' there.
    ''' </summary>
    Dim Pts As Single = 12.0F
    Dim Cpi As Single = 10.0F
    Dim Lpi As Single = 6.0F

    Dim optMode As String = ""
    ''' <summary>
    ''' -1 means the option was not supplied; sInt also returns -1 for empty or non-numeric fields.
    ''' Each setting is applied only when the value matches a case the print code knows, so -1
    ''' leaves the printer default in place.
    ''' </summary>
    Dim optColor As Integer = -1
    Dim optCopies As Integer = -1
    Dim optCollate As Integer = -1
    Dim optDuplex As Integer = -1
    Dim optOrientation As Integer = -1
    Dim optPriority As Integer = -1
    Dim optScale As Integer = -1
    Dim optSource As String = ""
    Dim optPaperSize As String = ""
    Dim optBmpPrinting As Integer = 0  'If true send uncompressed at 300,600, etc dpi.

    Dim filename As String = ""
    Dim printername As String = ""
    Dim title As String = ""
    Dim utf8 As Encoding = Encoding.UTF8
    Dim debugmode As Boolean = False
    Dim Pid As Integer = Process.GetCurrentProcess().Id

    ''' <summary>
    ''' Arguments are: mode, file path, printer name, optional title, optional slash-separated
    ''' driver options.
    ''' </summary>
    Sub Main(args() As String)
        If Debugger.IsAttached() Then
            ChDir("C:\development\cp30\dev\cp30c")
        End If

        'if the args are sent via environmental storage
        Dim envvars As String = ""
        ' Plus signs are turned into %20 before unescaping, because UnescapeDataString does not
        ' treat '+' as a space. The decoded text is split on tabs, and a non-empty result replaces
        ' any command-line arguments.
        Dim data As String = Environment.GetEnvironmentVariable("CPDATA")
        If data IsNot Nothing Then
            data = data.Replace("+", "%20")
            envvars = Uri.UnescapeDataString(data)
        End If
        If envvars > "" Then
            args = envvars.Split(vbTab)
        End If

        'If no args then stop; a single arg may hold all of them (allows paths with spaces)
        If args.Length = 0 Then
            Console.WriteLine("Missing arguments")
            Return
        ElseIf args.Length = 1 Then
            ' A lone argument containing an escaped tab (%09) is decoded the same way as CPDATA.
            ' Otherwise '|' acts as the separator, so "d|C:\a b.pdf|Office" becomes three
            ' arguments and the space in the path survives.
            If args(0).Contains("%09") Then
                args(0) = args(0).Replace("+", "%20")
                envvars = Uri.UnescapeDataString(args(0))
                args = envvars.Split(vbTab)
            Else
                args = args(0).Replace("|", vbTab).Split(vbTab)
            End If
        End If

        'Debug logging
        If ReadINI("config.ini", "settings", "debug", "0") = "1" Then debugmode = True

        ' The list commands are checked before the Try below, so they need only one argument.
        If args(0) = "list" Or args(0) = "-list" Then
            ListPrinters()
            If (Debugger.IsAttached()) Then Console.ReadKey()
            Exit Sub
        End If

        If args(0) = "listports" Or args(0) = "-listports" Then
            ListPorts()
            If (Debugger.IsAttached()) Then Console.ReadKey()
            Exit Sub
        End If

        ' With fewer than three arguments the indexing throws, and that is reported as
        ' permerr-generic.
        Try
            optMode = args(0)
            filename = args(1)
            printername = args(2)
            If args.Length > 3 Then title = args(3)

            If args.Length > 4 Then
                'Parse driver option string (color, copies, collate, duplex, orientation, priority, scale, paper source, paper size, bitmap compression printing)
                Dim sOpts() = args(4).Split("/"c)
                optColor = sInt(sOpts(0))
                If sOpts.Length > 1 Then optCopies = sInt(sOpts(1))
                If sOpts.Length > 2 Then optCollate = sInt(sOpts(2))
                If sOpts.Length > 3 Then optDuplex = sInt(sOpts(3))
                If sOpts.Length > 4 Then optOrientation = sInt(sOpts(4))
                If sOpts.Length > 5 Then optPriority = sInt(sOpts(5))
                If sOpts.Length > 6 Then optScale = sInt(sOpts(6))
                If sOpts.Length > 7 Then optSource = sOpts(7)
                If sOpts.Length > 8 Then optPaperSize = sOpts(8)
                If sOpts.Length > 9 Then optBmpPrinting = sInt(sOpts(9))
            End If
        Catch ex As Exception
            Console.Out.WriteLine("permerr-generic" + vbTab + ex.Message)
            If Debugger.IsAttached() Then Console.ReadKey()
            Exit Sub
        End Try

        ' The file check runs before the mode is dispatched, so it applies to raw and driver
        ' printing alike.
        If Not File.Exists(filename) Then
            Console.Out.WriteLine("permerr-print-filenotfound" + vbTab + filename)
            If Debugger.IsAttached() Then Console.ReadKey()
            Exit Sub
        End If
        If title = "" Then title = filename
        ' The mode is compared case-insensitively here. A mode other than d or r produces no
        ' output at all.
        If args(0).ToLower = "d" Then
            Dim errmsg As String = ""
            Try
                errmsg = DriverPrint()
                Console.Out.WriteLine(errmsg)
            Catch ex As Exception
                Console.Out.WriteLine("permerr-driverfailure" + vbTab + ex.Message)
                If Debugger.IsAttached() Then Console.ReadKey()
            End Try
        ElseIf args(0).ToLower = "r" Then
            ' Raw mode passes printer, file and title straight to the raw-print library. An error
            ' message containing "printer name is invalid" is mapped to permerr-printer, and any
            ' other failure becomes err-rawprint.
            Dim p As New RawPrint.Printer
            Try
                p.PrintRawFile(printername, filename, title, False)
            Catch ex As Exception
                If ex.Message.Contains("printer name is invalid") Then
                    Console.Out.WriteLine("permerr-printer" + vbTab + printername)
                Else
                    Console.Out.WriteLine("err-rawprint" + vbTab + ex.Message + " (" + printername + ")")
                End If
                If Debugger.IsAttached() Then Console.ReadKey()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Print a PDF using O2S Components PDFRender4NET.
    ''' </summary>
    Function PrintPDF() As String
        ' Returns "" on success or a tab-separated error code. The printer is validated before the
        ' file is opened, so a bad printer name wins over a bad file.
        Dim PS As New PrinterSettings
        PS.PrinterName = printername
        If Not PS.IsValid Then
            Return "permerr-printer" + vbTab + printername
        End If

        'Apply print configuration
        Dim O2SPS As O2S.Components.PDFRender4NET.Printing.PDFPrintSettings
        O2SPS = New O2S.Components.PDFRender4NET.Printing.PDFPrintSettings(PS)
        Dim pageSet As PageSettings = PS.DefaultPageSettings
        ' Zero margins are set on the printer's default page settings before the PDF is printed.
        Dim marginsetting As Margins = New Margins()
        marginsetting.Left = 0
        marginsetting.Right = 0
        marginsetting.Top = 0
        marginsetting.Bottom = 0
        pageSet.Margins = marginsetting
        O2SPS.DocumentName = title

        Dim PDFFile As O2S.Components.PDFRender4NET.PDFFile
        Try
            ' A file that cannot be opened as a PDF is reported as fileinvalid before any option
            ' is applied.
            PDFFile = O2S.Components.PDFRender4NET.PDFFile.Open(filename)
        Catch ex As Exception
            Return "permerr-print-fileinvalid" + vbTab + filename
        End Try

        ' Only the value 2 turns color on, and only on a printer that reports color support. Every
        ' other value leaves the driver default.
        If optColor = 2 And PS.SupportsColor Then
            pageSet.Color = True
        End If

        'Set the number of copies.
        If optCopies > 0 Then
            PS.Copies = optCopies

        End If

        'Set collation (if more than 1 copy).
        If optCollate > 0 Then
            PS.Collate = True

        End If

        'Configure duplex printing if supported.
        If optDuplex >= 0 And PS.CanDuplex Then
            ' Duplex values above 2 match no case and leave the setting unchanged.
            Select Case optDuplex
                Case 0 'Simplex (no duplex)
                    PS.Duplex = Duplex.Simplex
                Case 1 'Printer both on side and flip paper
                    PS.Duplex = Duplex.Vertical
                Case 2 'Printer both on side but don't flip paper
                    PS.Duplex = Duplex.Horizontal
            End Select

        End If

        'Determine a page orientation (not applicable when printing images).
        If optOrientation = 1 Then
            pageSet.Landscape = False
        End If
        If optOrientation = 2 Then
            pageSet.Landscape = True

        End If

        'Pagescaling.
        Select Case optScale
            Case 0
                O2SPS.PageScaling = O2S.Components.PDFRender4NET.Printing.PageScaling.None
            Case 1
                O2SPS.PageScaling = O2S.Components.PDFRender4NET.Printing.PageScaling.Uniform
            Case 2
                O2SPS.PageScaling = O2S.Components.PDFRender4NET.Printing.PageScaling.Cutoff
            Case 3
                O2SPS.PageScaling = O2S.Components.PDFRender4NET.Printing.PageScaling.Cutoff
            Case Else
                O2SPS.PageScaling = O2S.Components.PDFRender4NET.Printing.PageScaling.None
        End Select

        'Apply paper source if specified.
        If optSource <> "" Then
            ' The paper bin must match a source name exactly, ignoring case. If nothing matches,
            ' the default source stays without any error.
            Dim searchFor As String = optSource.ToLower()
            For ps_index = 0 To PS.PaperSources.Count - 1
                If PS.PaperSources(ps_index).SourceName.ToLower() = searchFor Then
                    O2SPS.PaperSource = PS.PaperSources(ps_index)
                    Exit For
                End If
            Next
        End If

        'Apply paper size if specified.
        If optPaperSize <> "" Then
            Dim searchFor As String = optPaperSize.ToLower()
            ' The loop variable is untyped, so each item is cast to PaperSize. Matching is exact
            ' and ignores case, the same as for paper sources.
            For Each item In PS.PaperSizes
                If CType(item, PaperSize).PaperName.ToLower() = searchFor Then
                    O2SPS.PaperSize = CType(item, PaperSize)
                    Exit For
                End If
            Next
        End If

        ' Only 300 or 600 dpi are passed on. Any other number keeps the library's normal
        ' rendering.
        If optBmpPrinting = 300 Or optBmpPrinting = 600 Then
            O2SPS.BitmapPrintResolution = optBmpPrinting 'Uncompressed bitmap printing.
        End If

        Try
            PDFFile.Print(O2SPS)
        Catch ex As Exception
            Return "permerr-driverfailure" + vbTab + ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    '''   Driver printing for text, PDF, TIFF, and PNG, JPEG or GIF.
    ''' </summary>
    Friend Function DriverPrint() As String
        'Load file to print
        Dim printreturn As String = ""
        Dim errmsg As String = ""

        ' The extension is lowercased and stripped of its dot, so "Scan.TIF" becomes "tif". A file
        ' without an extension gives "" and goes to the shell printto case.
        Dim FileExt As String = Path.GetExtension(filename).ToLower
        If FileExt.StartsWith(".") Then FileExt = FileExt.Substring(1)

        Select Case FileExt
            Case "pdf"
                ' A PDF jumps straight to PrintComplete with PrintPDF's result, skipping the
                ' PrintDocument setup.
                printreturn = PrintPDF()
                GoTo PrintComplete
            Case "png", "jpg", "jpeg", "gif", "bmp"
                Try
                    ' A load failure is only recorded here. LoadComplete returns it before any
                    ' printer work starts.
                    DocImage = Image.FromFile(filename)
                Catch ex As Exception
                    errmsg = "permerr-print-fileinvalid" + vbTab + filename
                End Try
                GoTo LoadComplete
            Case "tif", "tiff"
                Try
                    DocImage = Image.FromFile(filename)
                    DocPages = DocImage.FrameDimensionsList
                    ' Resetting DocPage makes PrintPage start at the first frame.
                    DocPage = 0
                Catch ex As Exception
                    errmsg = "permerr-print-fileinvalid" + vbTab + filename
                End Try
                GoTo LoadComplete
            Case "txt"
                Dim alltext As String = IO.File.ReadAllText(filename)
                ' Removing CRs lets lines split on LF alone. Trimming leading form feeds and
                ' trailing form feeds or LFs avoids blank first or last pages. For example
                ' "A\r\n\fB\r\n\f" becomes "A\n\fB", which gives pages "A\n" and "B", MaxRows 2
                ' and MaxCols 1.
                alltext = alltext.Replace(vbCr, "")
                alltext = alltext.TrimStart(vbFormFeed)
                alltext = alltext.TrimEnd(vbFormFeed, vbLf)
                HasFF = alltext.Contains(vbFormFeed)

                Dim PagesOfText() As String = {}
                If HasFF Then
                    PagesOfText = alltext.Split(vbFormFeed)
                    ReDim TxtPages(PagesOfText.Length - 1)
                    For p = 0 To PagesOfText.Length - 1
                        Dim TextLines() As String = PagesOfText(p).Split(vbLf)
                        TxtPages(p) = PagesOfText(p)
                        MaxRows = Math.Max(MaxRows, TextLines.Length)
                        For r = 0 To TextLines.Length - 1
                            MaxCols = Math.Max(MaxCols, TextLines(r).Length)
                        Next
                    Next
                Else
                    ' Without form feeds the whole file is one stream of lines, and MaxRows equals
                    ' its line count.
                    AllLines = alltext.Split(vbLf)
                    MaxRows = AllLines.Length
                    For x = 0 To MaxRows - 1
                        MaxCols = Math.Max(MaxCols, AllLines(x).Length)
                    Next
                End If
                GoTo LoadComplete
            Case Else
                'use associated program to print the file to printer name
                Dim startInfo As New ProcessStartInfo
                startInfo.FileName = filename
                startInfo.Verb = "printto"
                startInfo.Arguments = """" + printername + """"
                startInfo.UseShellExecute = True
                startInfo.WindowStyle = ProcessWindowStyle.Minimized
                Try
                    Process.Start(startInfo)
                Catch ex As Exception
                    errmsg = "permerr-printto" + vbTab + filename + vbTab + ex.Message
                End Try
        End Select

LoadComplete:
        ' String comparison with "" is true for any non-empty message.
        If errmsg > "" Then
            printreturn = errmsg
            GoTo PrintComplete
        End If

        'Prepare to use PrintDocument for plain text and not-PDF files.
        Dim PD As New PrintDocument
        PD.DocumentName = title
        PD.OriginAtMargins = True

        ' StandardPrintController prints without showing a progress dialog.
        PD.PrintController = New StandardPrintController()

        'VB will throw a default print error if we have no perm to print to this printer!
        Dim PS As PrinterSettings = PD.PrinterSettings
        Dim PageSet As PageSettings = PD.DefaultPageSettings
        PS.PrinterName = printername
        If Not PS.IsValid Then
            printreturn = "permerr-printer" + vbTab + printername
            GoTo PrintComplete
        End If

        'Now apply the printer settings.
        If optColor = 2 And PS.SupportsColor Then
            PageSet.Color = True
        End If

        'Set the number of copies.
        If optCopies > 0 Then PS.Copies = optCopies

        'Set collation (if more than 1 copy).
        If optCollate > 0 Then PS.Collate = True

        'Configure duplex printing if supported.
        If optDuplex >= 0 And PS.CanDuplex Then
            Select Case optDuplex
                Case 0 'Simplex (no duplex)
                    PS.Duplex = Duplex.Simplex
                Case 1 'Printer both on side and flip paper
                    PS.Duplex = Duplex.Vertical
                Case 2 'Printer both on side but don't flip paper
                    PS.Duplex = Duplex.Horizontal
            End Select
        End If

        'Determine a page orientation (not applicable when printing images).
        If optOrientation = 1 Then PageSet.Landscape = False
        If optOrientation = 2 Then PageSet.Landscape = True

        'Apply paper source if specified.
        If optSource <> "" Then
            Dim searchFor As String = optSource.ToLower()
            For ps_index = 0 To PS.PaperSources.Count - 1
                If PS.PaperSources(ps_index).SourceName.ToLower() = searchFor Then
                    PageSet.PaperSource = PS.PaperSources(ps_index)
                    Exit For
                End If
            Next
        End If

        'Apply paper size if specified.
        If optPaperSize <> "" Then
            Dim searchFor As String = optPaperSize.ToLower()
            For Each item In PS.PaperSizes
                If CType(item, PaperSize).PaperName.ToLower() = searchFor Then
                    PageSet.PaperSize = CType(item, PaperSize)
                    Exit For
                End If
            Next
        End If

        ' PrintableArea is in hundredths of an inch, so dividing by 100 gives inches. The width
        ' test assumes each character is 0.625 of the point size wide. Eighty columns at 12pt need
        ' 80*12/72*0.625 ≈ 8.33in. On an 8in area, Pts drops by 0.1 until it is about 11.5. The
        ' loop gives up once Pts falls just under 6.
        If FileExt = "txt" Then
            'Text printing
            Dim PArea As RectangleF = PD.DefaultPageSettings.PrintableArea

            PD.DefaultPageSettings.Margins = New Margins(0, 0, 0, 0)
            Dim MaxWidth As Single = PArea.Width / 100
            Dim MaxHeight As Single = PArea.Height / 100
            Pts = 12.0F  '12pt character spacing (ten cpi).
            'Adjust character size if needed: test width
            Dim fact As Double = 0.625

            While MaxCols * (Pts / 72 * fact) > MaxWidth
                Pts -= 0.1
                If Pts < 6 Then Exit While
            End While

            'Adjustment by height as well
            PrintFont = New Font("Lucida Sans Typewriter", Pts)
            ' Height is fitted only for form-feed text, because each such page must fit on one
            ' sheet. Continuous text simply flows onto further sheets.
            If HasFF And Pts > 6 Then
                While PrintFont.Height * MaxRows > PArea.Height
                    Pts -= 0.1
                    If Pts < 6 Then Exit While
                    PrintFont = New Font("Lucida Sans Typewriter", Pts)
                End While
                'Re-Adjust Pitch
                PrintFont = New Font("Lucida Sans Typewriter", Pts)
            End If
            ' With the default 12pt, Lpi is 72/12 = 6 and Cpi is 6/0.625 = 9.6.
            Cpi = (72 / Pts) / fact
            Lpi = 72 / Pts
        Else
            ' Images and TIFFs get margins equal to the printer's hard margins, which MarginBounds
            ' then reflects in PrintPage.
            PD.DefaultPageSettings.Margins = New Margins(PageSet.HardMarginX, PageSet.HardMarginX, PageSet.HardMarginY, PageSet.HardMarginY)
        End If


        'Event handler required to print each page.
        AddHandler PD.PrintPage, AddressOf Printer_PrintPage

        Try
            ' Print raises PrintPage repeatedly until the handler sets HasMorePages to False.
            ' Errors from the spooler or handler come back as err-print.
            PD.Print()
        Catch ex As Exception
            errmsg = "err-print" + vbTab + ex.Message
        End Try

        printreturn = errmsg

PrintComplete:
        Return printreturn
    End Function

    ''' <summary>
    ''' Draws one sheet per call from the state DriverPrint loaded. It derives the case from the
    ''' file extension again.
    ''' </summary>
    Private Sub Printer_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        'Within this handler, e.Graphics is the default printer graphics.
        Dim PD As PrintDocument = CType(sender, PrintDocument)

        Dim FileExt As String = Path.GetExtension(filename).ToLower
        If FileExt.StartsWith(".") Then FileExt = FileExt.Substring(1)

        Select Case FileExt
            Case "png", "jpg", "jpeg", "gif", "bmp"
                ' The image is scaled to fit MarginBounds while keeping its aspect ratio. For
                ' example, bounds of 750x1000 and an image of 1500x1000 give p1 0.5 and p2 1.0, so
                ' it is drawn at 750x500. With OriginAtMargins set, (0,0) is the margin corner.
                Dim percent As Double = 1
                Dim p1 As Double = e.MarginBounds.Width / DocImage.Width
                Dim p2 As Double = e.MarginBounds.Height / DocImage.Height
                percent = Math.Min(p1, p2)
                Dim W As Integer = CInt(percent * DocImage.Width)
                Dim H As Integer = CInt(percent * DocImage.Height)
                e.Graphics.DrawImage(DocImage, 0, 0, W, H)
                e.HasMorePages = False 'No more pages.
            Case "tif", "tiff"
                ' Selects frame DocPage in the first frame dimension, then advances the index. A
                ' 3-frame TIFF is drawn on calls with DocPage 0, 1 and 2, and the third call stops
                ' because 3 >= 3.
                Dim frame As New FrameDimension(DocPages(0))
                DocImage.SelectActiveFrame(frame, DocPage)
                DocPage += 1

                Dim percent As Double = 1
                Dim p1 As Double = e.MarginBounds.Width / DocImage.Width
                Dim p2 As Double = e.MarginBounds.Height / DocImage.Height
                percent = Math.Min(p1, p2)
                Dim W As Integer = CInt(percent * DocImage.Width)
                Dim H As Integer = CInt(percent * DocImage.Height)
                e.Graphics.DrawImage(DocImage, 0, 0, W, H)

                'Since printing is asynchronous, HasMorePages controls when next
                'page raised to print.
                If DocPage >= DocImage.GetFrameCount(frame) Then
                    e.HasMorePages = False 'No more pages.
                Else
                    e.HasMorePages = True 'More pages.
                End If
            Case "txt"
                'By MarginBounds we can use left/top but bottom/right includes total pageheight and width
                Dim yPos As Single = Math.Max(e.MarginBounds.Top, PD.DefaultPageSettings.HardMarginY)
                Dim leftMargin As Single = Math.Max(e.MarginBounds.Left, PD.DefaultPageSettings.HardMarginX)
                If HasFF Then
                    'Handles form feeds as chr(12) characters.
                    'Spacing adjusted to use form feed (page breaks).
                    Dim TextLines() As String = TxtPages(DocPage).Split(vbLf)
                    Dim xi = 0
                    Do While yPos < e.MarginBounds.Bottom And xi < TextLines.Length
                        e.Graphics.DrawString(TextLines(xi), PrintFont, System.Drawing.Brushes.Black, leftMargin, yPos)
                        xi += 1
                        yPos += PrintFont.GetHeight(e.Graphics)
                    Loop
                    DocPage += 1
                    If DocPage < TxtPages.Length Then
                        e.HasMorePages = True
                    Else
                        e.HasMorePages = False
                    End If
                Else
                    'This handles text with no page breaks
                    Do While yPos < e.MarginBounds.Bottom And DocLine < AllLines.Length
                        e.Graphics.DrawString(AllLines(DocLine), PrintFont, System.Drawing.Brushes.Black, leftMargin, yPos)
                        DocLine += 1
                        yPos += PrintFont.GetHeight(e.Graphics)
                    Loop
                    If DocLine < AllLines.Length Then
                        e.HasMorePages = True
                    Else
                        e.HasMorePages = False
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Looks up a key, or a whole section, in INI-style text. If no file has that name, the
    ''' filename argument itself is parsed as the content. The text of the last file read is cached
    ''' in the Static variables, and forceload clears that cache so the file is read again.
    ''' </summary>
    Friend Function ReadINI(filename As String, section As String, name As String, Optional defval As String = "", Optional forceload As Boolean = False) As String
        'filename may be the file contents if the file does not exist.
        'works with up to two copies of the file including sections for different printers that have the same name.

        Static lastfile As String = ""
        Static lastcontents As String = ""

        If forceload Then
            lastfile = ""
            lastcontents = ""
        End If
        Dim FContents As String
        If File.Exists(filename) Then
            If lastfile <> filename Then
                ' A leading CRLF lets a section on the very first line match the CRLF +
                ' "[section]" search.
                FContents = vbCrLf + GetFile(filename)
            Else
                FContents = lastcontents
            End If
            lastfile = filename
            lastcontents = FContents
        Else
            FContents = vbCrLf + filename
            lastfile = ""
            lastcontents = ""
        End If

        Dim inipos As Integer = InStr(FContents, vbCrLf + "[" + section + "]")
        Dim inisection As String
        If inipos > 0 Then
            'String with just this section's values.
            inisection = Mid(FContents, inipos + 2)
            inipos = InStr(inisection, vbCrLf + "[")
            If inipos > 0 Then inisection = Left(inisection, inipos + 1)
        Else
            Return defval
        End If

        If name > "" Then
            Dim items As String() = Split(inisection, vbCrLf)
            If items.Length > 0 Then
                ' Starting at 1 skips the section header line. The key must start the line and is
                ' matched ignoring case. The value is everything after the first "=", with the \n,
                ' \r and \\ escapes turned into LF, CR and a backslash.
                For i = 1 To items.Length - 1
                    If InStr(LCase(items(i)), LCase(name) + "=") = 1 Then
                        Return Replace(Replace(Replace(Mid(items(i), InStr(items(i), "=") + 1), "\n", vbLf), "\r", vbCr), "\\", "\")
                    End If
                Next
            End If
            Return defval
        End If
        'If no name value return entire section delimited by crlf
        inisection = Mid(inisection, InStr(inisection, vbCrLf) + 2)
        Return inisection

    End Function

    ''' <summary>
    ''' FileShare.ReadWrite lets the file be read while another process has it open for writing.
    ''' Bytes are decoded as UTF-8. A missing file or a read error returns "", the same as an empty
    ''' file.
    ''' </summary>
    Friend Function GetFile(filename As String) As String
        'Return contents of a UTF-8 text file as string
        Try
            'read the ini file
            Using ini As FileStream = File.Open(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                If ini.Length = 0 Then Return ""
                Dim buffer(CInt(ini.Length) - 1) As Byte
                ini.Read(buffer, 0, ini.Length)
                ini.Close()
                Return utf8.GetString(buffer)
            End Using
        Catch ex As Exception
            Return "" 'no data or file could not be loaded
        End Try
    End Function

    ''' <summary>
    ''' One leading '-' or '/' is removed from the name, so "-x", "/x" and "x" all test for "-x" or
    ''' "/x" on the process command line, ignoring case. Values passed through CPDATA are not
    ''' searched.
    ''' </summary>
    Friend Function ArgExists(argname As String) As Boolean
        If InStr("-/", Left(argname, 1)) > 0 Then
            argname = Mid(argname, 2)
        End If
        argname = LCase(argname)
        For Each arg As String In Environment.GetCommandLineArgs()
            If LCase(arg) = "-" + argname Then Return True
            If LCase(arg) = "/" + argname Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the argument after a matching "-name" or "/name". The loop ends one before the last
    ''' argument, so a flag in the last position gives "", as does a missing flag.
    ''' </summary>
    Friend Function ArgValue(argname As String) As String

        If Environment.GetCommandLineArgs().Length < 2 Then Return ""
        If InStr("-/", Left(argname, 1)) > 0 Then
            argname = Mid(argname, 2)
        End If
        argname = LCase(argname)
        'argname is the last parameter or the argname was not found.
        For i = 0 To Environment.GetCommandLineArgs().Length - 2
            Dim arg As String = Environment.GetCommandLineArgs()(i)
            If LCase(arg) = "-" + argname Or LCase(arg) = "/" + argname Then Return Environment.GetCommandLineArgs()(i + 1)
        Next
        Return ""

    End Function

    ''' <summary>
    ''' Writes one LF-terminated, tab-separated line per printer: name, driver and port, bin names,
    ''' color, collate, duplex and media names. Any exception, including a missing Printers key, is
    ''' printed as "Error: " plus the message instead of the list.
    ''' </summary>
    Public Sub ListPrinters()
        Dim output As String = ""

        Dim ListKey As String = "SYSTEM\CurrentControlSet\Control\Print\Printers"
        Try
            Dim PrintList As RegistryKey = Registry.LocalMachine.OpenSubKey(ListKey)
            For Each name As String In PrintList.GetSubKeyNames()
                Dim pdrv As String = ""
                Dim ppor As String = ""
                Dim psrc As String = ""
                Dim pcolor As Integer = 0 'Color=1 Monochrome=0
                Dim pcollate As Integer = 0 'Collate supported
                Dim pdup As Integer = 0 'Duplex supported
                Dim pmedia As String = ""

                Dim PDetailsKey As String = ListKey + "\" + name + "\DsSpooler"
                Dim PDetails As RegistryKey = Registry.LocalMachine.OpenSubKey(PDetailsKey)
                If Not PDetails Is Nothing Then
                    pdrv = PDetails.GetValue("driverName")
                    ' Only the first port of a multi-port printer is reported. A printer with no
                    ' port value is left out.
                    Dim PPorts = TryCast(PDetails.GetValue("portName"), String())
                    If Not PPorts Is Nothing Then ppor = PPorts(0)
                    PDetails.Close()
                End If
                If ppor <> "" Then
                    ' Ports ending in ':' are skipped, as are ports starting with "TS" followed by
                    ' a digit, since '#' in Like matches one digit. Such printers are not listed
                    ' at all.
                    If (Not ppor.EndsWith(":")) AndAlso (Not ppor Like ("TS#*")) Then

                        Dim PDriverKey As String = ListKey + "\" + name + "\DsDriver"
                        Dim PDriver As RegistryKey = Registry.LocalMachine.OpenSubKey(PDriverKey)
                        If Not PDriver Is Nothing Then
                            ' Media and bin names are joined with commas, and the trailing comma
                            ' is trimmed.
                            Dim PrinterMedia = CType(PDriver.GetValue("printMediaSupported"), String())
                            If Not PrinterMedia Is Nothing Then
                                For PP = 0 To PrinterMedia.Length - 1

                                    pmedia += PrinterMedia(PP) + ","
                                Next
                                pmedia = pmedia.TrimEnd(",")
                            End If
                            Dim PaperBin = CType(PDriver.GetValue("printBinNames"), String())
                            If Not PaperBin Is Nothing Then
                                For PP = 0 To PaperBin.Length - 1

                                    psrc += PaperBin(PP) + ","
                                Next
                                psrc = psrc.TrimEnd(",")
                            End If


                            ' These values are byte arrays. A first byte of 1 marks the feature as
                            ' supported, and a missing value leaves 0.
                            Dim pc = CType(PDriver.GetValue("printColor"), Byte())
                            If Not pc Is Nothing Then If pc(0) = 1 Then pcolor = 1

                            Dim pt = CType(PDriver.GetValue("printCollate"), Byte())
                            If Not pt Is Nothing Then If pt(0) = 1 Then pcollate = 1

                            Dim pdm = CType(PDriver.GetValue("printDuplexSupported"), Byte())
                            If Not pdm Is Nothing Then If pdm(0) = 1 Then pdup = 1

                            PDriver.Close()
                        End If

                        output += name + vbTab + pdrv + " " + ppor + vbTab + psrc + vbTab + CStr(pcolor) + vbTab + CStr(pcollate) + vbTab + CStr(pdup) + vbTab + pmedia + vbLf
                    End If
                End If
            Next
            PrintList.Close()
            Console.Out.Write(output)

        Catch ex As System.Exception
            output = "Error: " + ex.Message
            Console.Out.WriteLine(output)

        End Try

    End Sub

    'from v20
    Private Sub ListPorts()
        'Retrieve list of network ports
        Dim data As String = ""

        ' Prints the names of the Standard TCP/IP Port monitor's ports, one per line, or the
        ' exception message if the key cannot be read.
        Dim ListKey As String = "SYSTEM\CurrentControlSet\Control\Print\Monitors\Standard TCP/IP Port\Ports"
        Try
            Dim PrintList As RegistryKey = Registry.LocalMachine.OpenSubKey(ListKey)
            For Each name As String In PrintList.GetSubKeyNames()
                data += name + vbLf
            Next
            PrintList.Close()
            Console.Out.Write(data)
        Catch ex As System.Exception
            Console.Out.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' An empty or non-numeric field gives -1, the "not set" marker used by the option fields. CInt
    ''' rounds a decimal value, so "2.5" gives 2.
    ''' </summary>
    Private Function sInt(s As String) As Integer
        If s = "" Then Return -1
        Try
            Return CInt(s)
        Catch ex As Exception
            Return -1
        End Try
    End Function

End Module
