' Main window for controlling a local HTTP server or service: it starts and stops it, opens it in
' the browser, saves its port, copies a passcode and launches an updater. EnableForm works out
' every button's state from whether the server is running and whether the user is an admin. Timer1
' calls EnableForm on each tick, so the buttons follow changes made outside the form. Slow actions
' are wrapped in DisableForm and EnableForm, and the port is kept in the local INI file under
' section "httpd".
Imports System.ComponentModel
Imports System.IO

Public Class FormMain
    Private Sub FormMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RestoreWindow(Me, "")
        LoadCaptions(Me, Me.Name)
        ' The text box is placed 5 pixels right of its label after LoadCaptions has set the
        ' label's text, so it follows the label's width.
        TextPort.Left = LabelPort.Left + LabelPort.Width + 5
        TextPort.Top = LabelPort.Top
        TextPort.Text = ReadINI(LocalINI, "httpd", "port", DEFPORT, False)
        EnableForm()
    End Sub

    Private Sub DisableForm()
        Me.Cursor = Cursors.WaitCursor
        Me.Enabled = False
    End Sub

    Private Sub EnableForm()
        ' The timer stops while the buttons are recalculated and restarts at the end, so each
        ' interval counts from the latest refresh.
        Timer1.Stop()
        Me.Cursor = Cursors.Default
        ' While the server runs, only admins can stop it or fetch a passcode, and the port cannot
        ' be saved; while it is stopped, only admins can start it or save the port.
        If (IsServerRunning()) Then
            ButtonPass.Enabled = AdminUser
            ButtonStart.Enabled = False
            ButtonStop.Enabled = AdminUser
            ButtonAccess.Enabled = True
            ButtonSave.Enabled = False
        Else
            ButtonPass.Enabled = False
            ButtonStart.Enabled = AdminUser
            ButtonStop.Enabled = False
            ButtonAccess.Enabled = False
            ButtonSave.Enabled = AdminUser
        End If

        ' An already elevated user gets no elevation button; updating also needs the updater file
        ' to exist in HomeFolder.
        If (IsAdminUser()) Then
            ButtonAdmin.Enabled = False
            ButtonUpdate.Enabled = File.Exists(HomeFolder & "\" & UPDATER)
        Else
            ButtonAdmin.Enabled = True
            ButtonUpdate.Enabled = False
        End If
        Me.Enabled = True
        Timer1.Start()
    End Sub
    Private Sub FormMain_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        SaveWindow(Me, "")
    End Sub

    Private Sub ButtonStart_Click(sender As Object, e As EventArgs) Handles ButtonStart.Click
        DisableForm()
        StartServerOrService()
        EnableForm()
    End Sub

    Private Sub ButtonStop_Click(sender As Object, e As EventArgs) Handles ButtonStop.Click
        If (MessageBox.Show(GetMsg(Me.Name, "VerifyStop", ""), QuestionTitle, MessageBoxButtons.YesNo) = DialogResult.Yes) Then
            DisableForm()
            StopServerOrService()
            EnableForm()
        End If
    End Sub

    Private Sub ButtonAccess_Click(sender As Object, e As EventArgs) Handles ButtonAccess.Click
        Dim host As String = "localhost"
        ' The port comes from the INI file, not TextPort, so unsaved edits in the box are ignored
        ' here.
        Dim port As String = ReadINI(LocalINI, "httpd", "port", DEFPORT, True)
        Dim url As String = "http://" + host + ":" + port
        ' UseShellExecute lets the shell open the URL in the default browser.
        Dim startInfo As New ProcessStartInfo With {
            .UseShellExecute = True,
            .FileName = url
        }
        Process.Start(startInfo)
    End Sub

    Private Sub ButtonSave_Click(sender As Object, e As EventArgs) Handles ButtonSave.Click
        ' The port is written as typed; the message tells the user a restart is needed before it
        ' takes effect.
        WriteINI(LocalINI, "httpd", "port", TextPort.Text)
        MsgBox(GetMsg(Me.Name, "Restart", ""), MsgBoxStyle.OkOnly, MessageTitle)
    End Sub

    Private Sub GroupBox2_Enter(sender As Object, e As EventArgs) Handles GroupBox2.Enter

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        EnableForm()
    End Sub

    Private Sub ButtonAdmin_Click(sender As Object, e As EventArgs) Handles ButtonAdmin.Click
        RunAsAdmin()
    End Sub

    Private Sub FormMain_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Focus returns False for a disabled control, so focus goes to the first enabled of
        ' Access, Admin and Start.
        If (Not ButtonAccess.Focus()) Then
            If (Not ButtonAdmin.Focus()) Then
                ButtonStart.Focus()
            End If

        End If
    End Sub

    Private Sub ButtonUpdate_Click(sender As Object, e As EventArgs) Handles ButtonUpdate.Click
        If (MsgBox(GetMsg(Me.Name, "msgupdate", ""), MsgBoxStyle.YesNo, QuestionTitle) = MsgBoxResult.Yes) Then
            Me.Cursor = Cursors.WaitCursor
            DisableForm()
            ' The updater runs with silent-install switches, and the application exits at once
            ' without waiting for it.
            Process.Start(HomeFolder & "\" & UPDATER, "/SILENT /NORESTART /CLOSEAPPLICATIONS /SP-")
            Application.Exit()
        End If
    End Sub

    Private Sub ButtonPass_Click(sender As Object, e As EventArgs) Handles ButtonPass.Click
        ' Non-admins get no response at all.
        If (IsAdminUser()) Then
            Dim results As String = ""
            Dim errors As String = ""
            ' The client's standard output lands in results and its error output in errors.
            RunClient(New String() {"-passcode"}, True, results, errors)
            ' Clipboard.SetText rejects an empty string, so without a passcode the client's error
            ' output is shown instead.
            If results > "" Then
                Clipboard.SetText(results)
                MsgBox(GetMsg(Me.Name, "msgpass", ""), MsgBoxStyle.OkOnly + MsgBoxStyle.Information, MessageTitle)
            ElseIf errors > "" Then
                MsgBox(errors, MsgBoxStyle.Information, ErrorTitle)
            End If
        End If
    End Sub
End Class
