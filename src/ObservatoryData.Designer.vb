<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ObservatoryData
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ObservatoryBox = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ObserverBox = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LocationBox = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.LatitudeBox = New System.Windows.Forms.TextBox()
        Me.LongitudeBox = New System.Windows.Forms.TextBox()
        Me.TimeZoneBox = New System.Windows.Forms.TextBox()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveAsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.label723 = New System.Windows.Forms.Label()
        Me.EmailTextBox = New System.Windows.Forms.TextBox()
        Me.SIDGroup = New System.Windows.Forms.GroupBox()
        Me.SIDTransmittersListBox = New System.Windows.Forms.ListBox()
        Me.SIDBGBox = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.SIDSpanBox = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.SIDExpandButton = New System.Windows.Forms.Button()
        Me.ToolTips = New System.Windows.Forms.ToolTip(Me.components)
        Me.MenuStrip1.SuspendLayout()
        Me.SIDGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Observatory"
        '
        'ObservatoryBox
        '
        Me.ObservatoryBox.Location = New System.Drawing.Point(82, 27)
        Me.ObservatoryBox.Name = "ObservatoryBox"
        Me.ObservatoryBox.Size = New System.Drawing.Size(80, 20)
        Me.ObservatoryBox.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(26, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(50, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Observer"
        '
        'ObserverBox
        '
        Me.ObserverBox.Location = New System.Drawing.Point(82, 53)
        Me.ObserverBox.Name = "ObserverBox"
        Me.ObserverBox.Size = New System.Drawing.Size(80, 20)
        Me.ObserverBox.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(28, 82)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(48, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Location"
        '
        'LocationBox
        '
        Me.LocationBox.Location = New System.Drawing.Point(82, 79)
        Me.LocationBox.Name = "LocationBox"
        Me.LocationBox.Size = New System.Drawing.Size(120, 20)
        Me.LocationBox.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(236, 30)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(45, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Latitude"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(227, 56)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(54, 13)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Longitude"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(222, 82)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(59, 13)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "Time offset"
        '
        'LatitudeBox
        '
        Me.LatitudeBox.Location = New System.Drawing.Point(287, 27)
        Me.LatitudeBox.Name = "LatitudeBox"
        Me.LatitudeBox.Size = New System.Drawing.Size(80, 20)
        Me.LatitudeBox.TabIndex = 9
        '
        'LongitudeBox
        '
        Me.LongitudeBox.Location = New System.Drawing.Point(287, 53)
        Me.LongitudeBox.Name = "LongitudeBox"
        Me.LongitudeBox.Size = New System.Drawing.Size(80, 20)
        Me.LongitudeBox.TabIndex = 10
        '
        'TimeZoneBox
        '
        Me.TimeZoneBox.Location = New System.Drawing.Point(287, 79)
        Me.TimeZoneBox.Name = "TimeZoneBox"
        Me.TimeZoneBox.Size = New System.Drawing.Size(40, 20)
        Me.TimeZoneBox.TabIndex = 11
        Me.TimeZoneBox.Text = "-4"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.ExitToolStripMenuItem1})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(378, 24)
        Me.MenuStrip1.TabIndex = 15
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LoadToolStripMenuItem, Me.SaveToolStripMenuItem, Me.SaveAsToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'LoadToolStripMenuItem
        '
        Me.LoadToolStripMenuItem.Name = "LoadToolStripMenuItem"
        Me.LoadToolStripMenuItem.Size = New System.Drawing.Size(112, 22)
        Me.LoadToolStripMenuItem.Text = "Load"
        '
        'SaveToolStripMenuItem
        '
        Me.SaveToolStripMenuItem.Name = "SaveToolStripMenuItem"
        Me.SaveToolStripMenuItem.Size = New System.Drawing.Size(112, 22)
        Me.SaveToolStripMenuItem.Text = "Save"
        '
        'SaveAsToolStripMenuItem
        '
        Me.SaveAsToolStripMenuItem.Name = "SaveAsToolStripMenuItem"
        Me.SaveAsToolStripMenuItem.Size = New System.Drawing.Size(112, 22)
        Me.SaveAsToolStripMenuItem.Text = "Save as"
        '
        'ExitToolStripMenuItem1
        '
        Me.ExitToolStripMenuItem1.Name = "ExitToolStripMenuItem1"
        Me.ExitToolStripMenuItem1.Size = New System.Drawing.Size(38, 20)
        Me.ExitToolStripMenuItem1.Text = "Exit"
        '
        'label723
        '
        Me.label723.AutoSize = True
        Me.label723.Location = New System.Drawing.Point(44, 109)
        Me.label723.Name = "label723"
        Me.label723.Size = New System.Drawing.Size(32, 13)
        Me.label723.TabIndex = 16
        Me.label723.Text = "Email"
        '
        'EmailTextBox
        '
        Me.EmailTextBox.Location = New System.Drawing.Point(82, 106)
        Me.EmailTextBox.Name = "EmailTextBox"
        Me.EmailTextBox.Size = New System.Drawing.Size(119, 20)
        Me.EmailTextBox.TabIndex = 17
        '
        'SIDGroup
        '
        Me.SIDGroup.Controls.Add(Me.SIDTransmittersListBox)
        Me.SIDGroup.Controls.Add(Me.SIDBGBox)
        Me.SIDGroup.Controls.Add(Me.Label9)
        Me.SIDGroup.Controls.Add(Me.SIDSpanBox)
        Me.SIDGroup.Controls.Add(Me.Label7)
        Me.SIDGroup.Controls.Add(Me.Label8)
        Me.SIDGroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SIDGroup.Location = New System.Drawing.Point(14, 144)
        Me.SIDGroup.Name = "SIDGroup"
        Me.SIDGroup.Size = New System.Drawing.Size(352, 239)
        Me.SIDGroup.TabIndex = 18
        Me.SIDGroup.TabStop = False
        Me.SIDGroup.Text = "Sudden ionospheric disturbance"
        '
        'SIDTransmittersListBox
        '
        Me.SIDTransmittersListBox.FormattingEnabled = True
        Me.SIDTransmittersListBox.ItemHeight = 16
        Me.SIDTransmittersListBox.Location = New System.Drawing.Point(15, 49)
        Me.SIDTransmittersListBox.Name = "SIDTransmittersListBox"
        Me.SIDTransmittersListBox.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.SIDTransmittersListBox.Size = New System.Drawing.Size(149, 180)
        Me.SIDTransmittersListBox.TabIndex = 20
        Me.ToolTips.SetToolTip(Me.SIDTransmittersListBox, "VLF transmitters list (multiselect)")
        '
        'SIDBGBox
        '
        Me.SIDBGBox.Location = New System.Drawing.Point(183, 102)
        Me.SIDBGBox.Name = "SIDBGBox"
        Me.SIDBGBox.Size = New System.Drawing.Size(149, 22)
        Me.SIDBGBox.TabIndex = 13
        Me.ToolTips.SetToolTip(Me.SIDBGBox, "Start and end frequency range separated by a comma")
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(180, 83)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(153, 16)
        Me.Label9.TabIndex = 12
        Me.Label9.Text = "Background range (kHz)"
        '
        'SIDSpanBox
        '
        Me.SIDSpanBox.Location = New System.Drawing.Point(215, 50)
        Me.SIDSpanBox.Name = "SIDSpanBox"
        Me.SIDSpanBox.Size = New System.Drawing.Size(118, 22)
        Me.SIDSpanBox.TabIndex = 11
        Me.SIDSpanBox.Text = "200"
        Me.ToolTips.SetToolTip(Me.SIDSpanBox, "The lines' span of frequency")
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(12, 31)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(75, 15)
        Me.Label7.TabIndex = 7
        Me.Label7.Text = "Transmitters"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(212, 32)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(120, 15)
        Me.Label8.TabIndex = 5
        Me.Label8.Text = "Frequency span (Hz)"
        '
        'SIDExpandButton
        '
        Me.SIDExpandButton.Location = New System.Drawing.Point(316, 105)
        Me.SIDExpandButton.Name = "SIDExpandButton"
        Me.SIDExpandButton.Size = New System.Drawing.Size(50, 21)
        Me.SIDExpandButton.TabIndex = 19
        Me.SIDExpandButton.Text = "SID>>"
        Me.ToolTips.SetToolTip(Me.SIDExpandButton, "Click for SID configuration")
        Me.SIDExpandButton.UseVisualStyleBackColor = True
        '
        'ObservatoryData
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(378, 133)
        Me.Controls.Add(Me.SIDExpandButton)
        Me.Controls.Add(Me.SIDGroup)
        Me.Controls.Add(Me.EmailTextBox)
        Me.Controls.Add(Me.label723)
        Me.Controls.Add(Me.TimeZoneBox)
        Me.Controls.Add(Me.LongitudeBox)
        Me.Controls.Add(Me.LatitudeBox)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.LocationBox)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.ObserverBox)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ObservatoryBox)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "ObservatoryData"
        Me.Text = "ObservatoryData"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.SIDGroup.ResumeLayout(False)
        Me.SIDGroup.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents ObservatoryBox As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents ObserverBox As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents LocationBox As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents LatitudeBox As TextBox
    Friend WithEvents LongitudeBox As TextBox
    Friend WithEvents TimeZoneBox As TextBox
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents FileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LoadToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SaveToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SaveAsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents label723 As Label
    Friend WithEvents EmailTextBox As TextBox
    Friend WithEvents SIDGroup As GroupBox
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents SIDSpanBox As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents SIDBGBox As TextBox
    Friend WithEvents SIDExpandButton As Button
    Friend WithEvents SIDTransmittersListBox As ListBox
    Friend WithEvents ToolTips As ToolTip
End Class
