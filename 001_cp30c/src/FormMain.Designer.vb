<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ButtonUpdate = New System.Windows.Forms.Button()
        Me.LabelUpdate = New System.Windows.Forms.Label()
        Me.ButtonAdmin = New System.Windows.Forms.Button()
        Me.LabelAdmin = New System.Windows.Forms.Label()
        Me.ButtonStop = New System.Windows.Forms.Button()
        Me.LabelStop = New System.Windows.Forms.Label()
        Me.ButtonStart = New System.Windows.Forms.Button()
        Me.LabelStart = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.ButtonSave = New System.Windows.Forms.Button()
        Me.TextPort = New System.Windows.Forms.TextBox()
        Me.LabelPort = New System.Windows.Forms.Label()
        Me.ButtonAccess = New System.Windows.Forms.Button()
        Me.LabelAccess = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.LabelPass = New System.Windows.Forms.Label()
        Me.ButtonPass = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.ButtonPass)
        Me.GroupBox1.Controls.Add(Me.LabelPass)
        Me.GroupBox1.Controls.Add(Me.ButtonUpdate)
        Me.GroupBox1.Controls.Add(Me.LabelUpdate)
        Me.GroupBox1.Controls.Add(Me.ButtonAdmin)
        Me.GroupBox1.Controls.Add(Me.LabelAdmin)
        Me.GroupBox1.Controls.Add(Me.ButtonStop)
        Me.GroupBox1.Controls.Add(Me.LabelStop)
        Me.GroupBox1.Controls.Add(Me.ButtonStart)
        Me.GroupBox1.Controls.Add(Me.LabelStart)
        Me.GroupBox1.Location = New System.Drawing.Point(20, 152)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(477, 238)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "GroupBox1"
        '
        'ButtonUpdate
        '
        Me.ButtonUpdate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonUpdate.Location = New System.Drawing.Point(345, 168)
        Me.ButtonUpdate.Name = "ButtonUpdate"
        Me.ButtonUpdate.Size = New System.Drawing.Size(121, 29)
        Me.ButtonUpdate.TabIndex = 7
        Me.ButtonUpdate.Text = "ButtonUpdate"
        Me.ButtonUpdate.UseVisualStyleBackColor = True
        '
        'LabelUpdate
        '
        Me.LabelUpdate.AutoSize = True
        Me.LabelUpdate.Location = New System.Drawing.Point(19, 176)
        Me.LabelUpdate.Name = "LabelUpdate"
        Me.LabelUpdate.Size = New System.Drawing.Size(68, 13)
        Me.LabelUpdate.TabIndex = 6
        Me.LabelUpdate.Text = "LabelUpdate"
        '
        'ButtonAdmin
        '
        Me.ButtonAdmin.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonAdmin.Location = New System.Drawing.Point(345, 24)
        Me.ButtonAdmin.Name = "ButtonAdmin"
        Me.ButtonAdmin.Size = New System.Drawing.Size(121, 29)
        Me.ButtonAdmin.TabIndex = 3
        Me.ButtonAdmin.Text = "ButtonAdmin"
        Me.ButtonAdmin.UseVisualStyleBackColor = True
        '
        'LabelAdmin
        '
        Me.LabelAdmin.AutoSize = True
        Me.LabelAdmin.Location = New System.Drawing.Point(19, 32)
        Me.LabelAdmin.Name = "LabelAdmin"
        Me.LabelAdmin.Size = New System.Drawing.Size(62, 13)
        Me.LabelAdmin.TabIndex = 4
        Me.LabelAdmin.Text = "LabelAdmin"
        '
        'ButtonStop
        '
        Me.ButtonStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonStop.Location = New System.Drawing.Point(345, 132)
        Me.ButtonStop.Name = "ButtonStop"
        Me.ButtonStop.Size = New System.Drawing.Size(121, 29)
        Me.ButtonStop.TabIndex = 6
        Me.ButtonStop.Text = "ButtonStop"
        Me.ButtonStop.UseVisualStyleBackColor = True
        '
        'LabelStop
        '
        Me.LabelStop.AutoSize = True
        Me.LabelStop.Location = New System.Drawing.Point(19, 140)
        Me.LabelStop.Name = "LabelStop"
        Me.LabelStop.Size = New System.Drawing.Size(55, 13)
        Me.LabelStop.TabIndex = 2
        Me.LabelStop.Text = "LabelStop"
        '
        'ButtonStart
        '
        Me.ButtonStart.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonStart.Location = New System.Drawing.Point(345, 96)
        Me.ButtonStart.Name = "ButtonStart"
        Me.ButtonStart.Size = New System.Drawing.Size(121, 29)
        Me.ButtonStart.TabIndex = 5
        Me.ButtonStart.Text = "ButtonStart"
        Me.ButtonStart.UseVisualStyleBackColor = True
        '
        'LabelStart
        '
        Me.LabelStart.AutoSize = True
        Me.LabelStart.Location = New System.Drawing.Point(19, 104)
        Me.LabelStart.Name = "LabelStart"
        Me.LabelStart.Size = New System.Drawing.Size(55, 13)
        Me.LabelStart.TabIndex = 0
        Me.LabelStart.Text = "LabelStart"
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me.ButtonSave)
        Me.GroupBox2.Controls.Add(Me.TextPort)
        Me.GroupBox2.Controls.Add(Me.LabelPort)
        Me.GroupBox2.Controls.Add(Me.ButtonAccess)
        Me.GroupBox2.Controls.Add(Me.LabelAccess)
        Me.GroupBox2.Location = New System.Drawing.Point(20, 16)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(477, 117)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "GroupBox2"
        '
        'ButtonSave
        '
        Me.ButtonSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonSave.Location = New System.Drawing.Point(345, 58)
        Me.ButtonSave.Name = "ButtonSave"
        Me.ButtonSave.Size = New System.Drawing.Size(121, 29)
        Me.ButtonSave.TabIndex = 2
        Me.ButtonSave.TabStop = False
        Me.ButtonSave.Text = "ButtonSave"
        Me.ButtonSave.UseVisualStyleBackColor = True
        '
        'TextPort
        '
        Me.TextPort.Location = New System.Drawing.Point(108, 62)
        Me.TextPort.Name = "TextPort"
        Me.TextPort.Size = New System.Drawing.Size(76, 20)
        Me.TextPort.TabIndex = 0
        Me.TextPort.TabStop = False
        '
        'LabelPort
        '
        Me.LabelPort.AutoSize = True
        Me.LabelPort.Location = New System.Drawing.Point(19, 66)
        Me.LabelPort.Name = "LabelPort"
        Me.LabelPort.Size = New System.Drawing.Size(52, 13)
        Me.LabelPort.TabIndex = 4
        Me.LabelPort.Text = "LabelPort"
        '
        'ButtonAccess
        '
        Me.ButtonAccess.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonAccess.Location = New System.Drawing.Point(345, 19)
        Me.ButtonAccess.Name = "ButtonAccess"
        Me.ButtonAccess.Size = New System.Drawing.Size(121, 29)
        Me.ButtonAccess.TabIndex = 1
        Me.ButtonAccess.Text = "ButtonAccess"
        Me.ButtonAccess.UseVisualStyleBackColor = True
        '
        'LabelAccess
        '
        Me.LabelAccess.AutoSize = True
        Me.LabelAccess.Location = New System.Drawing.Point(19, 27)
        Me.LabelAccess.Name = "LabelAccess"
        Me.LabelAccess.Size = New System.Drawing.Size(68, 13)
        Me.LabelAccess.TabIndex = 0
        Me.LabelAccess.Text = "LabelAccess"
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'LabelPass
        '
        Me.LabelPass.AutoSize = True
        Me.LabelPass.Location = New System.Drawing.Point(19, 68)
        Me.LabelPass.Name = "LabelPass"
        Me.LabelPass.Size = New System.Drawing.Size(56, 13)
        Me.LabelPass.TabIndex = 7
        Me.LabelPass.Text = "LabelPass"
        '
        'ButtonPass
        '
        Me.ButtonPass.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonPass.Location = New System.Drawing.Point(346, 60)
        Me.ButtonPass.Name = "ButtonPass"
        Me.ButtonPass.Size = New System.Drawing.Size(121, 29)
        Me.ButtonPass.TabIndex = 4
        Me.ButtonPass.Text = "ButtonPass"
        Me.ButtonPass.UseVisualStyleBackColor = True
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(516, 415)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormMain"
        Me.Text = "FormMain"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents LabelStart As Label
    Friend WithEvents ButtonStop As Button
    Friend WithEvents LabelStop As Label
    Friend WithEvents ButtonStart As Button
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents ButtonAccess As Button
    Friend WithEvents LabelAccess As Label
    Friend WithEvents ButtonSave As Button
    Friend WithEvents TextPort As TextBox
    Friend WithEvents LabelPort As Label
    Friend WithEvents Timer1 As Timer
    Friend WithEvents ButtonAdmin As Button
    Friend WithEvents LabelAdmin As Label
    Friend WithEvents ButtonUpdate As Button
    Friend WithEvents LabelUpdate As Label
    Friend WithEvents ButtonPass As Button
    Friend WithEvents LabelPass As Label
End Class
