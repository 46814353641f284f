<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BackupScheduler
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BackupScheduler))
        Me.Label2 = New System.Windows.Forms.Label()
        Me.BtnDone = New System.Windows.Forms.Button()
        Me.nudMinute = New System.Windows.Forms.NumericUpDown()
        Me.nudHour = New System.Windows.Forms.NumericUpDown()
        Me.lblNotify = New System.Windows.Forms.TextBox()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.btnSetup = New System.Windows.Forms.Button()
        Me.btnViewLog = New System.Windows.Forms.Button()
        Me.lvTasks = New System.Windows.Forms.ListView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.rbtnBackup = New System.Windows.Forms.RadioButton()
        Me.rbtnRestore = New System.Windows.Forms.RadioButton()
        Me.txtiBCKPath = New System.Windows.Forms.TextBox()
        Me.btniDBPath = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnFBPath = New System.Windows.Forms.Button()
        Me.txtFBPath = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnDBDel = New System.Windows.Forms.Button()
        Me.btnDBAdd = New System.Windows.Forms.Button()
        Me.lvAvailable = New System.Windows.Forms.ListView()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.nudMinutes = New System.Windows.Forms.NumericUpDown()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        CType(Me.nudMinute, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudHour, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.nudMinutes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.Red
        Me.Label2.Location = New System.Drawing.Point(12, 316)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(167, 13)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "0 Databases to Backup / Restore"
        Me.Label2.Visible = False
        '
        'BtnDone
        '
        Me.BtnDone.Location = New System.Drawing.Point(204, 342)
        Me.BtnDone.Name = "BtnDone"
        Me.BtnDone.Size = New System.Drawing.Size(90, 23)
        Me.BtnDone.TabIndex = 10
        Me.BtnDone.Text = "Done"
        '
        'nudMinute
        '
        Me.nudMinute.Location = New System.Drawing.Point(258, 248)
        Me.nudMinute.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.nudMinute.Name = "nudMinute"
        Me.nudMinute.Size = New System.Drawing.Size(38, 20)
        Me.nudMinute.TabIndex = 6
        '
        'nudHour
        '
        Me.nudHour.Location = New System.Drawing.Point(221, 248)
        Me.nudHour.Maximum = New Decimal(New Integer() {23, 0, 0, 0})
        Me.nudHour.Name = "nudHour"
        Me.nudHour.Size = New System.Drawing.Size(38, 20)
        Me.nudHour.TabIndex = 5
        Me.nudHour.Value = New Decimal(New Integer() {21, 0, 0, 0})
        '
        'lblNotify
        '
        Me.lblNotify.BackColor = System.Drawing.Color.WhiteSmoke
        Me.lblNotify.ForeColor = System.Drawing.Color.Red
        Me.lblNotify.Location = New System.Drawing.Point(13, 128)
        Me.lblNotify.Multiline = True
        Me.lblNotify.Name = "lblNotify"
        Me.lblNotify.ReadOnly = True
        Me.lblNotify.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.lblNotify.Size = New System.Drawing.Size(284, 114)
        Me.lblNotify.TabIndex = 4
        Me.lblNotify.Text = "Idle"
        '
        'Button3
        '
        Me.Button3.Enabled = False
        Me.Button3.Location = New System.Drawing.Point(76, 70)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(176, 23)
        Me.Button3.TabIndex = 2
        Me.Button3.Text = "Stop ""MASS Backup"" service"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Enabled = False
        Me.Button2.Location = New System.Drawing.Point(76, 41)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(176, 23)
        Me.Button2.TabIndex = 1
        Me.Button2.Text = "Start ""MASS Backup"" service"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Enabled = False
        Me.Button4.Location = New System.Drawing.Point(12, 99)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(284, 23)
        Me.Button4.TabIndex = 3
        Me.Button4.Text = "Uninstall ""MASS Backup"" service"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Enabled = False
        Me.Button1.Location = New System.Drawing.Point(12, 12)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(284, 23)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Install ""MASS Backup"" service"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'btnSetup
        '
        Me.btnSetup.Enabled = False
        Me.btnSetup.Location = New System.Drawing.Point(221, 304)
        Me.btnSetup.Name = "btnSetup"
        Me.btnSetup.Size = New System.Drawing.Size(76, 23)
        Me.btnSetup.TabIndex = 7
        Me.btnSetup.Text = "Setup >>"
        '
        'btnViewLog
        '
        Me.btnViewLog.Location = New System.Drawing.Point(12, 342)
        Me.btnViewLog.Name = "btnViewLog"
        Me.btnViewLog.Size = New System.Drawing.Size(90, 23)
        Me.btnViewLog.TabIndex = 8
        Me.btnViewLog.Text = "View Log"
        '
        'lvTasks
        '
        Me.lvTasks.FullRowSelect = True
        Me.lvTasks.GridLines = True
        Me.lvTasks.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvTasks.HideSelection = False
        Me.lvTasks.Location = New System.Drawing.Point(9, 32)
        Me.lvTasks.MultiSelect = False
        Me.lvTasks.Name = "lvTasks"
        Me.lvTasks.ShowGroups = False
        Me.lvTasks.Size = New System.Drawing.Size(319, 110)
        Me.lvTasks.TabIndex = 0
        Me.lvTasks.UseCompatibleStateImageBehavior = False
        Me.lvTasks.View = System.Windows.Forms.View.List
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(170, 13)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "Databases scheduled for backup:-"
        '
        'rbtnBackup
        '
        Me.rbtnBackup.AutoSize = True
        Me.rbtnBackup.Checked = True
        Me.rbtnBackup.Enabled = False
        Me.rbtnBackup.Location = New System.Drawing.Point(66, 148)
        Me.rbtnBackup.Name = "rbtnBackup"
        Me.rbtnBackup.Size = New System.Drawing.Size(86, 17)
        Me.rbtnBackup.TabIndex = 2
        Me.rbtnBackup.TabStop = True
        Me.rbtnBackup.Text = "Backup to ..."
        Me.rbtnBackup.UseVisualStyleBackColor = False
        '
        'rbtnRestore
        '
        Me.rbtnRestore.AutoSize = True
        Me.rbtnRestore.Enabled = False
        Me.rbtnRestore.Location = New System.Drawing.Point(192, 148)
        Me.rbtnRestore.Name = "rbtnRestore"
        Me.rbtnRestore.Size = New System.Drawing.Size(97, 17)
        Me.rbtnRestore.TabIndex = 3
        Me.rbtnRestore.Text = "Restore from ..."
        Me.rbtnRestore.UseVisualStyleBackColor = False
        '
        'txtiBCKPath
        '
        Me.txtiBCKPath.Enabled = False
        Me.txtiBCKPath.Location = New System.Drawing.Point(9, 184)
        Me.txtiBCKPath.Name = "txtiBCKPath"
        Me.txtiBCKPath.Size = New System.Drawing.Size(319, 20)
        Me.txtiBCKPath.TabIndex = 4
        '
        'btniDBPath
        '
        Me.btniDBPath.Enabled = False
        Me.btniDBPath.Location = New System.Drawing.Point(334, 183)
        Me.btniDBPath.Name = "btniDBPath"
        Me.btniDBPath.Size = New System.Drawing.Size(24, 20)
        Me.btniDBPath.TabIndex = 5
        Me.btniDBPath.Text = "..."
        Me.btniDBPath.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(322, -2)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(139, 13)
        Me.Label3.TabIndex = 28
        Me.Label3.Text = "Firebird nbackup.exe path :-"
        '
        'btnFBPath
        '
        Me.btnFBPath.Location = New System.Drawing.Point(650, 12)
        Me.btnFBPath.Name = "btnFBPath"
        Me.btnFBPath.Size = New System.Drawing.Size(24, 20)
        Me.btnFBPath.TabIndex = 12
        Me.btnFBPath.Text = "..."
        Me.btnFBPath.UseVisualStyleBackColor = True
        '
        'txtFBPath
        '
        Me.txtFBPath.Location = New System.Drawing.Point(325, 12)
        Me.txtFBPath.Name = "txtFBPath"
        Me.txtFBPath.Size = New System.Drawing.Size(319, 20)
        Me.txtFBPath.TabIndex = 11
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 168)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(174, 13)
        Me.Label4.TabIndex = 31
        Me.Label4.Text = "iFolder ""iDBBackup[Valuer]"" path :-"
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.Color.White
        Me.GroupBox1.Controls.Add(Me.btnDBDel)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.lvTasks)
        Me.GroupBox1.Controls.Add(Me.rbtnBackup)
        Me.GroupBox1.Controls.Add(Me.rbtnRestore)
        Me.GroupBox1.Controls.Add(Me.txtiBCKPath)
        Me.GroupBox1.Controls.Add(Me.btniDBPath)
        Me.GroupBox1.Location = New System.Drawing.Point(325, 155)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(364, 210)
        Me.GroupBox1.TabIndex = 15
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Database/s Backup Settings ..."
        '
        'btnDBDel
        '
        Me.btnDBDel.Enabled = False
        Me.btnDBDel.Location = New System.Drawing.Point(334, 65)
        Me.btnDBDel.Name = "btnDBDel"
        Me.btnDBDel.Size = New System.Drawing.Size(24, 20)
        Me.btnDBDel.TabIndex = 1
        Me.btnDBDel.Text = "-"
        Me.btnDBDel.UseVisualStyleBackColor = True
        '
        'btnDBAdd
        '
        Me.btnDBAdd.Enabled = False
        Me.btnDBAdd.Location = New System.Drawing.Point(650, 80)
        Me.btnDBAdd.Name = "btnDBAdd"
        Me.btnDBAdd.Size = New System.Drawing.Size(24, 20)
        Me.btnDBAdd.TabIndex = 14
        Me.btnDBAdd.Text = "+"
        Me.btnDBAdd.UseVisualStyleBackColor = True
        '
        'lvAvailable
        '
        Me.lvAvailable.ForeColor = System.Drawing.Color.DimGray
        Me.lvAvailable.FullRowSelect = True
        Me.lvAvailable.GridLines = True
        Me.lvAvailable.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvAvailable.HideSelection = False
        Me.lvAvailable.Location = New System.Drawing.Point(325, 50)
        Me.lvAvailable.MultiSelect = False
        Me.lvAvailable.Name = "lvAvailable"
        Me.lvAvailable.ShowGroups = False
        Me.lvAvailable.Size = New System.Drawing.Size(319, 99)
        Me.lvAvailable.TabIndex = 13
        Me.lvAvailable.UseCompatibleStateImageBehavior = False
        Me.lvAvailable.View = System.Windows.Forms.View.List
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.Color.DimGray
        Me.Label5.Location = New System.Drawing.Point(322, 34)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(166, 13)
        Me.Label5.TabIndex = 34
        Me.Label5.Text = "Databases available for backup :-"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 250)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(184, 13)
        Me.Label6.TabIndex = 35
        Me.Label6.Text = "Do a Backup/Restore weekdays at :-"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.ForeColor = System.Drawing.Color.Green
        Me.Label7.Location = New System.Drawing.Point(12, 304)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(167, 13)
        Me.Label7.TabIndex = 36
        Me.Label7.Text = "0 Databases to Backup / Restore"
        Me.Label7.Visible = False
        '
        'nudMinutes
        '
        Me.nudMinutes.Location = New System.Drawing.Point(45, 266)
        Me.nudMinutes.Maximum = New Decimal(New Integer() {15, 0, 0, 0})
        Me.nudMinutes.Name = "nudMinutes"
        Me.nudMinutes.Size = New System.Drawing.Size(39, 20)
        Me.nudMinutes.TabIndex = 37
        Me.nudMinutes.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 268)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(27, 13)
        Me.Label8.TabIndex = 38
        Me.Label8.Text = "Run"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(90, 268)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(90, 13)
        Me.Label9.TabIndex = 39
        Me.Label9.Text = "minutes after start"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(12, 286)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(224, 13)
        Me.Label10.TabIndex = 40
        Me.Label10.Text = "(+ up to 15 min. delay after a hybernate/sleep)"
        '
        'BackupScheduler
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(692, 377)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.nudMinutes)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.nudMinute)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.nudHour)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.btnDBAdd)
        Me.Controls.Add(Me.lvAvailable)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnFBPath)
        Me.Controls.Add(Me.txtFBPath)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnViewLog)
        Me.Controls.Add(Me.btnSetup)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.BtnDone)
        Me.Controls.Add(Me.lblNotify)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "BackupScheduler"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MASS Backup Scheduler"
        CType(Me.nudMinute, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudHour, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.nudMinutes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents BtnDone As System.Windows.Forms.Button
    Friend WithEvents lblNotify As System.Windows.Forms.TextBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents btnSetup As System.Windows.Forms.Button
    Friend WithEvents btnViewLog As System.Windows.Forms.Button
    Friend WithEvents lvTasks As System.Windows.Forms.ListView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents rbtnBackup As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnRestore As System.Windows.Forms.RadioButton
    Friend WithEvents txtiBCKPath As System.Windows.Forms.TextBox
    Friend WithEvents btniDBPath As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnFBPath As System.Windows.Forms.Button
    Friend WithEvents txtFBPath As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnDBDel As System.Windows.Forms.Button
    Friend WithEvents btnDBAdd As System.Windows.Forms.Button
    Friend WithEvents lvAvailable As System.Windows.Forms.ListView
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents nudMinute As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudHour As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents nudMinutes As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
End Class
