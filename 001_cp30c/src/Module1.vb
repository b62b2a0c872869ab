' Controls a local HTTP server executable, which runs either as a plain background process or as a
' registered Windows service, from command-line switches or a main form. It also supplies shared
' helpers for INI files, localized captions and saved window placement. Main calls Initialize
' first, which sets the module-level paths, language, message titles and ServiceController that
' every later start, stop and install routine reads. Main then acts on the first recognized
' switch, or passes unrecognized arguments to the server executable and shows what it prints. All
' process launches go through ShellRun, and text settings come from an INI reader that caches the
' last file it read.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.ServiceProcess
Imports System.Security.Principal

Module Module1

#Region " Declarations "


    '---- for use by updater routine
    Friend Const SERVICENAME As String = "cp30c_svc"
    Friend Const SERVICEEXE As String = "cp30c.svc.exe",
                 SERVICEDESC As String = "RensaVio 3.0 Client"

    Friend Const STARTUPLINK As String = "RensaVio 3.0 Client"

    ''' <summary>
    ''' ServerProcess finds running servers by this name with ".exe" removed, and RunClient launches
    ''' it from HomeFolder.
    ''' </summary>
    Friend Const CPHTTP As String = "cp30c.http.exe", DEFHOST As String = "127.0.0.1", DEFPORT As String = "27084"

    Friend Const UPDATER As String = "updates\cp30c.setup.exe"

    Friend Const QUOTE As String = """"

    ''' <summary>
    ''' GetFile and PutFile both use this encoding, so INI and message files are read and written as
    ''' UTF-8.
    ''' </summary>
    Friend utf8 As Encoding = Encoding.UTF8


    ''' <summary>
    ''' Set by Initialize; HomeFolder is the folder of the running assembly, and most other paths
    ''' are built from it.
    ''' </summary>
    Friend HomeFolder As String, TempFolder As String, LocalINI As String

    Friend UserDataPath As String

    ''' <summary>
    ''' Initialize wraps the two log paths in quotes when they contain spaces, because they are only
    ''' ever pasted into command lines as redirection targets.
    ''' </summary>
    Friend StartupLog As String, StartupErr As String, ComSpec As String


    ''' <summary>
    ''' Created in Initialize whether or not the service is installed; IsServerRunning tolerates
    ''' errors from it and falls back to looking for the process.
    ''' </summary>
    Friend SvcCtrl As ServiceController


    Friend AdminUser As Boolean

    Friend DebugMode As Boolean

    Friend StartupLinkFile As String

    ''' <summary>
    ''' StopServer creates DieFile as an empty file to ask the server to exit before it resorts to
    ''' killing the process.
    ''' </summary>
    Friend PidFile As String, DieFile As String

    Private DocFile As String
    Private DocImage As Image
    Private DocPage As Integer
    Private DocMaxPage As Integer
    Private DocPages() As Guid

#Region " Language declarations "


    ''' <summary>
    ''' Taken from the lang setting in config.ini (default en_US) and then overridden by a lang
    ''' switch; RunClient also passes it on to the server when it is not en_US.
    ''' </summary>
    Friend Language As String

    Friend MsgsFile As String

    Friend MessageTitle As String, QuestionTitle As String, ErrorTitle As String


    ''' <summary>
    ''' The directory part of the per-user application registry key name; SaveWindow and
    ''' RestoreWindow create one subkey per form beneath it.
    ''' </summary>
    Friend SettingsKeyRoot As String

#End Region

#End Region


    ''' <summary>
    ''' A single-threaded apartment is required by Windows Forms and by the COM shortcut object used
    ''' in CreateShortCut.
    ''' </summary>
    <STAThread()>
    Sub Main()


        '---- if user is an admin, we can do everything 
        AdminUser = IsAdminUser()

        ' Must run before any switch is handled, because the routines below depend on the paths,
        ' SvcCtrl and message titles it sets.
        Initialize()

        DebugMode = False

        ' The debug switch is checked on its own, so it can be combined with any of the action
        ' switches below.
        If ArgExists("debug") Then
            DebugMode = True
        End If

        ' The switches are tested in this order and only the first match runs, so a command line
        ' holding both stop and start only stops.
        If ArgExists("stop") Then
            StopServerOrService()
            Application.Exit()
        ElseIf ArgExists("start") Then
            StartServerOrService()
            Application.Exit()
        ElseIf ArgExists("restart") Then
            StopServerOrService()
            ' The loop has no limit; it ends only when IsServerRunning returns False, checking
            ' once a second.
            While IsServerRunning()
                Thread.Sleep(1000)
            End While
            StartServerOrService()
            Application.Exit()
        ElseIf ArgExists("startclient") Then
            StartServer()
            Application.Exit()
        ElseIf ArgExists("stopclient") Then
            StopServer()
            Application.Exit()
        ElseIf ArgExists("install") Then
            InstallService()
            StartServerOrService()
            Application.Exit()
        ElseIf ArgExists("uninstall") Then
            StopServerOrService()
            UninstallService()
            Application.Exit()
        ElseIf ArgExists("installstartup") Then
            ' The shortcut runs this same executable with /start, so at logon it starts the server
            ' or the service and then exits.
            CreateShortCut(StartupLinkFile, STARTUPLINK, "/start")
            Application.Exit()
        ElseIf ArgExists("uninstallstartup") Then
            ' Kill deletes the shortcut file; an error such as the file not being there is
            ' ignored.
            Try
                Kill(StartupLinkFile)
            Catch ex As Exception

            End Try
            Application.Exit()
        ElseIf ArgExists("help") Then
            ' The help switch opens the documentation page in the default browser.
            Process.Start("http://help.example/docs/cp30/remote_location_clients.htm")
            Application.Exit()

        ElseIf Environment.GetCommandLineArgs.Length > 1 Then

            Dim msg As String = "", errmsg As String = ""

            ' Sized one smaller than the argument list so that entry 0, the program path, is
            ' skipped; with three entries cmdArgs holds indices 0 and 1.
            Dim cmdArgs(Environment.GetCommandLineArgs.Length - 2) As String

            For i As Integer = 1 To Environment.GetCommandLineArgs.Length - 1
                cmdArgs(i - 1) = Environment.GetCommandLineArgs(i)
            Next

            ' RunClient waits for the server to exit here and returns what it wrote to standard
            ' output and standard error.
            RunClient(cmdArgs, True, msg, errmsg)

            ' Comparing with "" tests for a non-empty string; error output takes precedence, so at
            ' most one box is shown.
            If errmsg > "" Then
                MsgBox(errmsg, MsgBoxStyle.Information, ErrorTitle)
            ElseIf msg > "" Then
                MsgBox(msg, MsgBoxStyle.Information, MessageTitle)
            End If

            Application.Exit()

        Else

            ' With no arguments at all, the program shows the main form instead.
            Application.Run(FormMain)

        End If

    End Sub


    ''' <summary>
    ''' Strips one leading dash or slash from argname, then compares case-insensitively with every
    ''' argument using either prefix. ArgExists("Start") matches "/START" or "-start", but not
    ''' "start" or "--start".
    ''' </summary>
    Friend Function ArgExists(argname As String) As Boolean

        If InStr(Chr(45) & Chr(47), Left(argname, 1)) > 0 Then
            argname = Mid(argname, 2)
        End If

        argname = LCase(argname)

        For Each arg As String In Environment.GetCommandLineArgs()

            If LCase(arg) = (Chr(45) & argname) Then
                Return True
            ElseIf LCase(arg) = (Chr(47) & argname) Then
                Return True
            End If

        Next

        Return False

    End Function


    ''' <summary>
    ''' Returns the argument that follows the switch. The loop stops one short of the end, so a
    ''' switch given last yields "", the same result as a switch that is absent.
    ''' </summary>
    Friend Function ArgValue(argname As String) As String

        Dim arg As String

        If Environment.GetCommandLineArgs.Length < 2 Then
            Return ""
        End If

        If InStr(Chr(45) & Chr(47), Left(argname, 1)) > 0 Then
            argname = Mid(argname, 2)
        End If
        argname = LCase(argname)

        For i As Integer = 0 To Environment.GetCommandLineArgs.Length - 2

            arg = Environment.GetCommandLineArgs(i)

            If LCase(arg) = (Chr(45) & argname) Or LCase(arg) = (Chr(47) & argname) Then
                Return Environment.GetCommandLineArgs(i + 1)
            End If

        Next

        Return ""

    End Function


    ''' <summary>
    ''' Looks up the key "win-section-name" in MsgsFile, first in the current Language section and
    ''' then in en_US, before falling back to defval. GetMsg("FormMain", "ErrorTitle") reads the key
    ''' win-FormMain-ErrorTitle. An empty value in the file counts as missing.
    ''' </summary>
    Friend Function GetMsg(section As String, name As String, Optional defval As String = "") As String

        Dim ret As String

        ret = ReadINI(MsgsFile, Language, "win" & Chr(45) & section & Chr(45) & name)
        If ret = "" Then
            ret = ReadINI(MsgsFile, "en_US", "win" & Chr(45) & section & Chr(45) & name)
        End If
        If ret = "" Then
            ret = defval
        End If

        Return ret

    End Function

    ''' <summary>
    ''' The last file's contents are kept in the Static variables, so repeated reads of the same
    ''' file do not touch the disk. Edits made to that file, including those by WriteINI, are not
    ''' seen until forceload is passed or a different file is read in between.
    ''' </summary>
    Friend Function ReadINI(filename As String, section As String, name As String, _
     Optional defval As String = "", Optional forceload As Boolean = False) As String

        Static _LastINIfile As String
        Static _LastFile As String

        Dim filedata As String, sectiondata As String

        If forceload Then
            _LastINIfile = ""
            _LastFile = ""
        End If


        ' does the file exist?  if so get contents
        If File.Exists(filename) Then

            If _LastINIfile <> filename Then
                filedata = vbCrLf & GetFile(filename)
            Else
                filedata = _LastFile
            End If

            _LastINIfile = filename : _LastFile = filedata

        Else
            '---- file does not exist
            filedata = vbCrLf & filename
            _LastINIfile = ""
            _LastFile = ""
        End If


        ' The leading CRLF added to filedata lets a header on the very first line match, since a
        ' header must start a line.
        Dim i As Integer = InStr(filedata, vbCrLf & "[" & section & "]")
        If i > 0 Then
            ' section found
            sectiondata = Mid(filedata, i + 2)
            i = InStr(sectiondata, vbCrLf & "[")
            If i > 0 Then
                ' Keeping i + 1 characters cuts just after the CRLF that precedes the next header.
                sectiondata = Left(sectiondata, i + 1)
            End If
        Else
            Return defval
        End If

        If name > "" Then
            Dim filelines() As String = Split(sectiondata, vbCrLf)
            If filelines.Length > 0 Then
                ' Starts at 1 to skip the header line. The key must begin the line, with "="
                ' directly after it and no spaces around it. Case is ignored, and the first
                ' matching line wins.
                For l As Integer = 1 To filelines.Length - 1
                    ' The value is everything after the first "="; escapes are undone in an order
                    ' that mirrors the escaping in WriteINI.
                    If InStr(LCase(filelines(l)), LCase(name) & "=") = 1 Then
                        ' found
                        ' An escaped backslash is set aside first, so that "\\n" reads back as "\n".
                        Return Replace(Replace(Replace(Replace(Mid(filelines(l), InStr(filelines(l), "=") + 1), "\\", vbNullChar), "\n", vbLf), "\r", vbCr), vbNullChar, "\")
                    End If
                Next
            End If
            Return defval
        Else
            ' An empty name returns the section body without its header line, which may end with a
            ' trailing line break.
            sectiondata = Mid(sectiondata, InStr(sectiondata, vbCrLf) + 2)
            Return sectiondata
        End If

    End Function


    ''' <summary>
    ''' Normalizes the file first: carriage returns and NULs are dropped, and runs of line feeds are
    ''' collapsed, so blank lines never survive a write. The text is then split into before, section
    ''' and after, the key is changed or added, and the pieces are joined again. A missing file
    ''' reads as "", so the new file holds only this section.
    ''' </summary>
    Friend Sub WriteINI(filename As String, section As String, name As String, value As String)

        Dim filedata As String, before As String, sectiondata As String, after As String

        filedata = GetFile(filename)
        filedata = filedata.Replace(vbCr, "")
        filedata = filedata.Replace(vbNullChar, "")
        While filedata.Contains(vbLf & vbLf)
            filedata = filedata.Replace(vbLf & vbLf, vbLf)
        End While
        ' The leading CRLF lets the first header match, as in ReadINI.
        filedata = vbCrLf & filedata.Replace(vbLf, vbCrLf)
        after = ""
        Dim i As Integer = InStr(filedata, vbCrLf & "[" & section & "]")
        If i > 0 Then
            '---- section found
            before = Left(filedata, i + 1)
            sectiondata = Mid(filedata, i + 2)
            i = InStr(sectiondata, vbCrLf & "[")
            If i > 0 Then
                '---- more sections follow
                after = Mid(sectiondata, i + 2)
                sectiondata = Left(sectiondata, i + 1)
            End If
        Else
            '---- section not found
            before = filedata
            ' A missing section is created and placed after all existing content.
            sectiondata = "[" & section & "]" & vbCrLf
        End If


        If name > "" Then
            Dim parts() As String = Split(sectiondata, vbCrLf)
            Dim found As Boolean = False, l As Integer
            '---- make value safe to save 
            value = Replace(value, "\", "\\")
            value = Replace(value, Chr(13), "\r")
            value = Replace(value, Chr(10), "\n")
            If parts.Length > 0 Then

                For l = 1 To parts.Length - 1
                    ' An existing key is replaced in place, keeping its position; the name is
                    ' written with the casing passed in.
                    If InStr(LCase(parts(l)), LCase(name) & "=") = 1 Then
                        '---- variable is already in ini file
                        parts(l) = name & "=" & value
                        found = True
                        Exit For
                    End If
                Next

            End If


            If Not found Then
                '---- add new variable
                ReDim Preserve parts(parts.Length)
                parts(parts.Length - 1) = name & "=" & value
            End If


            sectiondata = Join(parts, vbCrLf)

        Else

            ' An empty name replaces the whole section body with value as given, without escaping,
            ' and drops the keys it held before.
            sectiondata = "[" & section & "]" & vbCrLf & value

        End If

        ' Trimming line breaks at each seam stops them piling up between sections, and the file
        ' always ends with exactly one CRLF.
        filedata = TrimCRLF(TrimCRLF(before, 3) & vbCrLf & TrimCRLF(sectiondata, 3) & vbCrLf & TrimCRLF(after, 3), 3) & vbCrLf
        PutFile(filename, filedata)

    End Sub

    ''' <summary>
    ''' Opens with ReadWrite sharing, so a file another process has open can still be read. An empty
    ''' file or any error yields "", so callers cannot tell a missing file from an empty one.
    ''' </summary>
    Friend Function GetFile(filename As String) As String

        Dim buf() As Byte

        Try
            Using f As FileStream = File.Open(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                If f.Length = 0 Then
                    Return ""
                End If
                ReDim buf(CType(f.Length, Integer) - 1)
                f.Read(buf, 0, CType(f.Length, Integer))
                f.Close()
                Return utf8.GetString(buf)
            End Using
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Overwrites the whole file; any error propagates to the caller.
    ''' </summary>
    Friend Sub PutFile(filename As String, content As String)
        File.WriteAllBytes(filename, utf8.GetBytes(content))
    End Sub


    ''' <summary>
    ''' Strips any run of CR and LF characters, but no other whitespace, from the chosen ends; any
    ''' other mode value returns s unchanged.
    ''' </summary>
    Friend Function TrimCRLF(s As String, mode As Integer) As String

        '--- mode = 1: trim from start of string
        '--- mode = 2: trim from end of string
        '--- mode = 3: trim from both sides of string

        Dim c As String

        If mode = 1 Or mode = 3 Then
            c = Left(s, 1)
            While c = vbCr Or c = vbLf
                s = Mid(s, 2)
                c = Left(s, 1)
            End While
        End If

        If mode = 2 Or mode = 3 Then
            c = Right(s, 1)
            While c = vbCr Or c = vbLf
                s = Left(s, s.Length - 1)
                c = Right(s, 1)
            End While
        End If

        Return s

    End Function

    ''' <summary>
    ''' Stores "left,top,width,height,state" as the window value in a per-form key; subid lets one
    ''' form keep several placements. Nothing is saved while the form is minimized.
    ''' </summary>
    Friend Sub SaveWindow(ByRef F As Form, Optional subid As String = "")

        ' Open the desired key
        If subid > "" Then
            subid = "-" & subid
        End If

        Dim RegKey As RegistryKey, WinState As String

        If F.WindowState <> FormWindowState.Minimized Then
            RegKey = Registry.CurrentUser.CreateSubKey(SettingsKeyRoot & "\" & F.Name & subid)
            WinState = F.Left & "," & F.Top & "," & F.Width & "," & F.Height & "," & F.WindowState
            RegKey.SetValue("window", WinState)


            For Each c As Control In F.Controls
                Select Case LCase(c.GetType().Name)

                End Select
            Next

            RegKey.Close()
        End If

    End Sub

    ''' <summary>
    ''' Reads the value written by SaveWindow, or a 640 by 480 default placement when the value is
    ''' absent.
    ''' </summary>
    Friend Sub RestoreWindow(ByRef F As Form, Optional subid As String = "")

        ' Open the desired key 
        If subid > "" Then
            subid = "-" & subid
        End If

        Dim regCK As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsKeyRoot & "\" & F.Name & subid)
        Dim RegVal As String = regCK.GetValue("window")
        ' If the values not present, return the default 
        If RegVal = "" Then RegVal = "100,100,640,480,1"

        ' Later steps clamp the size to this working area and pull the form back on screen.
        Dim WorkW As Integer = Screen.GetWorkingArea(F).Width
        Dim WorkH As Integer = Screen.GetWorkingArea(F).Height
        ' A stored value with fewer than five fields raises an error that the empty Catch
        ' swallows, and any fields already applied remain.
        Try
            F.SuspendLayout()
            Dim vals() As String = Split(RegVal, ",")
            F.Left = CInt(Val(vals(0)))
            F.Top = CInt(Val(vals(1)))
            F.Width = CInt(Val(vals(2)))
            F.Height = CInt(Val(vals(3)))
            ' A stored 1, FormWindowState.Minimized, is skipped, and any other minimized state is
            ' forced back to Normal.
            If Val(vals(4)) <> 1 Then
                F.WindowState = CType(Val(vals(4)), FormWindowState)
            End If
            If F.WindowState = FormWindowState.Minimized Then
                F.WindowState = FormWindowState.Normal
            End If
            F.Width = Math.Min(F.Width, WorkW)
            F.Height = Math.Min(F.Height, WorkH)
            If F.Left < 0 Then F.Left = 0
            If F.Top < 0 Then F.Top = 0
            ' A form more than half past the right or bottom edge is moved flush with it. With
            ' WorkW 1920, Left 1700 and Width 640, 1700 + 320 exceeds 1920, so Left becomes 1280.
            If F.Left + F.Width / 2 > WorkW Then
                F.Left = WorkW - F.Width
            End If
            If F.Top + F.Height / 2 > WorkH Then
                F.Top = WorkH - F.Height
            End If
            F.ResumeLayout()
        Catch ex As Exception

        End Try

        regCK.Close()

        ' Captions are reloaded every time a placement is restored.
        LoadCaptions(F, F.Name)

    End Sub

    ''' <summary>
    ''' Sets text and tooltips from GetMsg keys named after each control, and after the name with
    ''' "_tip" added. It recurses through child controls and then handles tool strip items and grid
    ''' columns, which are not child controls.
    ''' </summary>
    Friend Sub LoadCaptions(ByRef Container As Control, FormName As String)

        Dim newCaption As String, newTip As String

        If Container.Name > "" Then
            newCaption = GetMsg(FormName, Container.Name)
            If newCaption > "" Then
                Container.Text = newCaption
            End If
            newTip = GetMsg(FormName, Container.Name & "_tip")
            If newTip > "" Then
                Dim CntType As String = TypeName(Container).ToLower
                Select Case CntType
                    Case "toolstripbutton"
                        Dim ctlb As ToolStripButton = New ToolStripButton
                        ctlb.ToolTipText = newTip
                End Select

            End If
        End If

        ' now look for children this control contains, recursively call this sub
        Dim con As Control
        ' Every descendant is looked up under the top form's name, so keys are unique only per
        ' form.
        For Each con In Container.Controls
            LoadCaptions(con, FormName)
        Next


        '---- handle special control types 
        Select Case TypeName(Container).ToLower


            ' Only the strip's own items are visited; items inside drop-downs are not.
            Case "toolstrip", "menustrip", "statusstrip", "contextmenustrip"
                Dim ts As ToolStrip = CType(Container, ToolStrip)

                For Each tsi As ToolStripItem In ts.Items

                    If tsi.Name > "" Then

                        newCaption = GetMsg(FormName, tsi.Name)
                        newTip = GetMsg(FormName, tsi.Name & "_tip")

                        If newCaption > "" Then
                            tsi.Text = newCaption
                        End If
                        If newTip > "" Then
                            tsi.ToolTipText = newTip
                        End If

                    End If

                Next


            Case "datagridview"

                Dim dg As DataGridView = CType(Container, DataGridView)

                For Each dc As DataGridViewColumn In dg.Columns
                    If dc.Name > "" Then
                        ' The current header text is passed as the default, so a missing message
                        ' leaves the header unchanged.
                        dc.HeaderText = GetMsg(FormName, dc.Name, dc.HeaderText)
                    End If
                Next

            Case Else

                Return

        End Select

    End Sub

    'implementation of RensaVio 3.0 server access in VB.NET


    Friend Function ServerProcess() As UInteger
        ' Returns the PID of the first process with the server's name, or 0 when none is found or
        ' the lookup fails.
        Try
            Dim p() As Process = Process.GetProcessesByName(CPHTTP.Replace(".exe", ""))
            If p.Length > 0 Then
                Return CUInt(p(0).Id)
            End If
        Catch ex As Exception

        End Try
        Return 0      ' process not found

    End Function

    ''' <summary>
    ''' The service status is asked first, and a successful query decides the result even when a
    ''' plain server process also exists. Only when the query throws, as it does for a service that
    ''' is not installed, does the process lookup decide.
    ''' </summary>
    Friend Function IsServerRunning() As Boolean

        Try
            SvcCtrl.Refresh()
            If SvcCtrl.Status = ServiceControllerStatus.Running Then
                Return True
            Else
                Return False
            End If
        Catch
        End Try

        If ServerProcess() > 0 Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Does nothing while the server is already running. A registered service is started with net
    ''' start through the command interpreter, with a wait; otherwise the executable is launched
    ''' directly.
    ''' </summary>
    Friend Sub StartServerOrService()

        If Not IsServerRunning() Then
            If IsService() Then
                ShellRun("net", "start " & SERVICENAME, True, True, True)
            Else
                StartServer()
            End If
        End If

    End Sub

    Friend Sub StartServer()

        ' Runs without waiting, so RunClient sends the server's output to the startup log files.
        RunClient({"-start"})

    End Sub

    Friend Sub ShellRun(exe As String, args As String, Optional usecomspec As Boolean = False, Optional hidden As Boolean = True, Optional wait As Boolean = False, Optional getoutput As Boolean = False, Optional ByRef stdout As String = "", Optional ByRef stderr As String = "")

        ' this is the only place we directly shell to run anything
        ' it is like vb's shell, but it also admits running an exe in a given directory and in the background
        ' bypasses comspec if usecomspec is false
        ' executable and any arguments should be in exe and args; if usecomspec is true, process appears to be command line function
        ' if getoutput is true, redirects stdout and stderr and returns them in stdout and stderr

        stdout = ""

        stderr = ""

        ' A path with spaces is quoted. With usecomspec the whole command is wrapped again after
        ' /c, giving cmd /c ""C:\a b\x.exe" -start", whose outer quotes the interpreter strips.
        If exe.Contains(" ") Then
            exe = QUOTE & exe & QUOTE
        End If

        Dim newprocess As New ProcessStartInfo, startprocess As Process


        If usecomspec Then
            newprocess.FileName = ComSpec
            newprocess.Arguments = "/c " & QUOTE & exe & " " & args & QUOTE

        Else

            newprocess.FileName = exe
            newprocess.Arguments = args

        End If

        ' Shell execution must be off for the output streams to be redirected.
        newprocess.UseShellExecute = False

        newprocess.CreateNoWindow = True
        If hidden Then
            newprocess.WindowStyle = ProcessWindowStyle.Hidden
        End If

        ' Started processes resolve relative paths against HomeFolder.
        newprocess.WorkingDirectory = HomeFolder

        If getoutput Then
            ' Asking for output forces a wait for the process to exit.
            wait = True
            newprocess.RedirectStandardOutput = True
            newprocess.RedirectStandardError = True
        End If

        ' A launch failure is shown in a message box and the sub returns, leaving stdout and
        ' stderr empty.
        Try
            startprocess = Diagnostics.Process.Start(newprocess)
        Catch ex As Exception
            MessageBox.Show(ex.Message, ErrorTitle)
            Exit Sub
        End Try

        If getoutput Then
            ' Standard error is read alongside standard output, so that neither pipe fills up and
            ' holds the process.
            Dim errread As Task(Of String) = startprocess.StandardError.ReadToEndAsync
            ' Both streams are read to the end before WaitForExit runs.
            stdout = startprocess.StandardOutput.ReadToEnd
            stderr = errread.Result
        End If
        If wait Then
            startprocess.WaitForExit()
        End If

    End Sub

    Friend Sub StopServerOrService()
        ' Unlike the start routine, this does not check first whether anything is running.
        If IsService() Then
            ShellRun("net", "stop " & SERVICENAME, True, True, True)
        Else
            StopServer()
        End If
    End Sub

    ''' <summary>
    ''' Asks the server to stop by creating DieFile, waits two seconds, then kills the process if it
    ''' still exists; DieFile is not removed here.
    ''' </summary>
    Friend Sub StopServer()

        Dim pid As UInt32
        pid = ServerProcess()

        If pid > 0 Then

            File.Create(DieFile).Close()

            System.Threading.Thread.Sleep(2000)

            pid = ServerProcess()

            If pid > 0 Then
                System.Diagnostics.Process.GetProcessById(pid).Kill()
            End If

        End If

    End Sub


    Friend Sub UninstallService()
        If IsServerRunning() Then StopServerOrService()

        ' InstallUtil is taken from the running runtime's directory; /u removes the service's
        ' registration.
        Dim svcinst As String = RuntimeEnvironment.GetRuntimeDirectory & "\InstallUtil.exe"
        Dim svcfile As String = HomeFolder & "\" & SERVICEEXE
        Dim svcargs As String = "/u " & QUOTE & svcfile & QUOTE

        ShellRun(svcinst, svcargs, True, True, True)
        Try
            SvcCtrl.Close()
        Catch
        End Try

    End Sub

    Friend Sub InstallService()

        If IsServerRunning() Then StopServerOrService()

        Dim svcinst As String = RuntimeEnvironment.GetRuntimeDirectory & "InstallUtil.exe"
        Dim svcfile As String = HomeFolder & "\" & SERVICEEXE
        ' Without /u, InstallUtil registers the service executable from HomeFolder.
        Dim svcargs As String = QUOTE & svcfile & QUOTE

        ShellRun(svcinst, svcargs, True, True, True)

        ' Waits before building a new controller, because the registration has changed.
        System.Threading.Thread.Sleep(2000)

        Try
            SvcCtrl = New ServiceController(SERVICENAME)
        Catch
        End Try

        StartServerOrService()

    End Sub

    ''' <summary>
    ''' True when the startup shortcut created by installstartup exists.
    ''' </summary>
    Friend Function IsOnStartMenu() As Boolean

        Return System.IO.File.Exists(StartupLinkFile)

    End Function

    ''' <summary>
    ''' A service counts as registered when its key exists under the local machine's Services key;
    ''' its start state is not checked.
    ''' </summary>
    Friend Function IsService() As Boolean

        Dim result As Boolean = False
        Dim basekey As RegistryKey = Registry.LocalMachine
        Dim serskey As RegistryKey = basekey.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & SERVICENAME)
        If serskey IsNot Nothing Then
            result = True
        End If
        If serskey IsNot Nothing Then
            serskey.Close()
        End If
        basekey.Close()
        Return result

    End Function


    ''' <summary>
    ''' Returns the account the service runs under, from the ObjectName value, or "" when the key or
    ''' the value is missing.
    ''' </summary>
    Friend Function ServiceLogon() As String

        Dim retval As Object = Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\" & SERVICENAME, "ObjectName", "")
        If retval Is Nothing Then
            retval = ""
        End If

        Return retval.ToString


    End Function

    ''' <summary>
    ''' Builds the server's command line, runs it from HomeFolder and always returns True. The
    ''' caller's array is edited in place, since only the array reference is passed by value.
    ''' </summary>
    Friend Function RunClient(args() As String, Optional wait As Boolean = False, Optional ByRef stdout As String = "", Optional ByRef stderr As String = "") As Boolean

        stdout = ""
        stderr = ""

        Dim cmdline As String = ""

        ' put quotes around any parameter with spaces or semicolons
        If args.Length > 0 Then
            For i As Integer = 0 To args.Length - 1
                ' An argument containing a space or semicolon is quoted, and an empty one becomes
                ' "", so that it still takes a position.
                If InStr(args(i), " ") > 0 Or InStr(args(i), ";") > 0 Then
                    args(i) = QUOTE & args(i) & QUOTE
                End If
                If args(i) = "" Then
                    args(i) = QUOTE & QUOTE
                End If
                cmdline = cmdline & " " & args(i)
            Next
        End If

        If Language <> "en_US" Then
            ' With Language de_DE and args {"-start"}, the command line becomes " -start -lang
            ' de_DE".
            cmdline = cmdline & " " & "-lang" & " " & Language
        End If

        Dim exefile As String = HomeFolder & "\" & CPHTTP

        ' When waiting, output is captured directly through ShellRun and the main form shows a
        ' wait cursor.
        If wait Then
            ' No shell runs the server here: ShellRun reads its output and error output itself.
            FormMain.Cursor = Cursors.WaitCursor

        Else

            ' redirect output to default err and output files
            cmdline = cmdline & " " & ">" & StartupLog
            cmdline = cmdline & " " & "2>" & StartupErr

        End If

        If wait Then
            ShellRun(exefile, cmdline, False, True, True, True, stdout, stderr)
        Else
            ShellRun(exefile, cmdline, True, True)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Removes at most one quote at each end, and each end independently of the other.
    ''' </summary>
    Private Function StripQuotes(val As String)
        ' strip leading and trailing quotes if present
        If Left(val, 1) = QUOTE Then val = Mid(val, Len(QUOTE) + 1)
        If Right(val, 1) = QUOTE Then val = Mid(val, 1, Len(val) - Len(QUOTE))
        Return val
    End Function

    Friend Function IsAdminUser() As Boolean
        ' The following is the correct, but computationally expensive method, 
        ' so we do it once at the start of the application and retain the result

        Dim id As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim p As WindowsPrincipal = New WindowsPrincipal(id)
        If p.IsInRole(WindowsBuiltInRole.Administrator) Then
            'a direct member of the builtin Administrators group
            Return True
        ElseIf id.Owner.IsWellKnown(WellKnownSidType.AccountDomainAdminsSid) Then
            'a direct member of the Administrators group of the primary domain
            Return True
        ElseIf id.Owner.IsWellKnown(WellKnownSidType.AccountEnterpriseAdminsSid) Then
            'a direct member of the enterprise admins group
            Return True
        Else
            Return False
        End If


    End Function


    ''' <summary>
    ''' Relaunches this executable with the same arguments through the runas verb, which asks for
    ''' elevation. The current instance exits only if the launch succeeds; a refused prompt raises
    ''' an error that is ignored, and the instance keeps running.
    ''' </summary>
    Friend Sub RunAsAdmin()

        Dim startInfo As ProcessStartInfo = New ProcessStartInfo(Application.ExecutablePath)
        Dim argstr As String = ""

        startInfo.UseShellExecute = True


        If Environment.GetCommandLineArgs.Length > 0 Then
            For i As Integer = 1 To Environment.GetCommandLineArgs.Length - 1
                ' put quotes around any parameter with spaces
                argstr = Environment.GetCommandLineArgs(i)
                If argstr.Contains(" ") Then argstr = QUOTE & argstr & QUOTE
                startInfo.Arguments &= argstr & " "
            Next
        End If

        startInfo.Verb = "runas"
        Try
            System.Diagnostics.Process.Start(startInfo)
            Application.Exit()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Uses the COM WshShell object to make a shortcut to this executable, with its first icon and
    ''' the startup folder as the working directory; Save overwrites any existing file.
    ''' </summary>
    Friend Sub CreateShortCut(FileName As String, Title As String, Optional Args As String = "")
        Dim wsh As New IWshRuntimeLibrary.WshShell(), shortcut As IWshRuntimeLibrary.IWshShortcut

        shortcut = DirectCast(wsh.CreateShortcut(FileName), IWshRuntimeLibrary.IWshShortcut)

        shortcut.TargetPath = Application.ExecutablePath
        shortcut.WindowStyle = 1
        shortcut.Description = Title
        shortcut.WorkingDirectory = Application.StartupPath
        shortcut.IconLocation = Application.ExecutablePath & ", 0"
        shortcut.Arguments = Args
        shortcut.Save()

    End Sub

    ''' <summary>
    ''' Removes every character the platform forbids in file names, including path separators, so
    ''' "a/b:c.txt" becomes "abc.txt".
    ''' </summary>
    Public Function CleanFilename(f As String) As String

        Dim s As Char
        For Each s In IO.Path.GetInvalidFileNameChars()
            f = f.Replace(s, "")
        Next
        Return f

    End Function

    ''' <summary>
    ''' The order matters: HomeFolder comes before config.ini, and Language and MsgsFile come before
    ''' the GetMsg calls for the titles.
    ''' </summary>
    Friend Sub Initialize()

        ComSpec = Environment.GetEnvironmentVariable("ComSpec")
        If ComSpec = "" Then ComSpec = "cmd.exe"

        TempFolder = System.IO.Path.GetTempPath()

        ' processes started by ShellRun are given this folder as working directory
        HomeFolder = DirName(Reflection.Assembly.GetExecutingAssembly.Location)

        If Debugger.IsAttached Then

            ' this causes serious problems if HomeFolder is not set correctly so do this ONLY for debug
            ' ensures proper homefolder for programming environment
            HomeFolder = "c:\development\cp30\dev\cp30c"

        End If

        LocalINI = HomeFolder & "\" & "config.ini"

        If Not File.Exists(LocalINI) Then
            ' On first run config.ini is copied from its .sds template, and File.Copy throws if
            ' the template is absent.
            File.Copy(LocalINI & ".sds", LocalINI)
            ' make sure client can actually function

            WriteINI(LocalINI, "httpd", "allow", "local")
        End If


        ' This is the first ReadINI of config.ini, so the value WriteINI just stored is seen
        ' despite the read cache.
        Language = ReadINI(LocalINI, "settings", "lang", "en_US")

        UserDataPath = ReadINI(LocalINI, "settings", "data", HomeFolder & "\data")
        If Not Directory.Exists(UserDataPath) Then
            ' The data folder is created when missing, so later code can assume it exists.
            Directory.CreateDirectory(UserDataPath)
        End If

        SettingsKeyRoot = DirName(Application.UserAppDataRegistry.Name)

        '---- put user-specified args here


        If ArgExists("lang") Then Language = ArgValue("lang")

        MsgsFile = HomeFolder & "\messages.txt"
        PidFile = HomeFolder & "\cp30c.pid"
        DieFile = HomeFolder & "\cp30c.die"

        StartupLog = HomeFolder & "\startup.log"
        StartupErr = HomeFolder & "\startup.err"

        ' The quotes are needed because these paths go straight into command lines as redirection
        ' targets.
        If StartupLog.Contains(" ") Then
            StartupLog = QUOTE & StartupLog & QUOTE
        End If
        If StartupErr.Contains(" ") Then
            StartupErr = QUOTE & StartupErr & QUOTE
        End If

        SvcCtrl = New ServiceController(SERVICENAME)

        MessageTitle = GetMsg("FormMain", "MessageTitle")
        QuestionTitle = GetMsg("FormMain", "QuestionTitle")
        ErrorTitle = GetMsg("FormMain", "ErrorTitle")

        ' A shortcut in the per-user Startup folder runs at each logon.
        StartupLinkFile = Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\" & STARTUPLINK & ".lnk"

    End Sub



    ''' <summary>
    ''' Takes the last forward slash if there is any and only otherwise the last backslash;
    ''' "C:\a\b.exe" gives "C:\a" and "x.exe" gives "".
    ''' </summary>
    Friend Function DirName(path As String) As String

        ' returns dirname from listed path/file; returns "" if no path, ignores file, and takes either kind of slash
        Dim p As Integer

        p = InStrRev(path, "/")
        If p = 0 Then
            p = InStrRev(path, "\")
        End If
        If p > 0 Then Return Mid(path, 1, p - 1) Else Return ""

    End Function

End Module
