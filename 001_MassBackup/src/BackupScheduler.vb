' Provides the settings window for a Windows backup service that works with Firebird databases: it
' checks that Firebird is running, finds nbackup.exe, and lets the user install, start, stop or
' uninstall the service. Load fills the nbackup path and the run time from an ini file, and fills
' the task list from that file's remaining lines. Shown then reads the Firebird aliases.conf file
' next to that path to list the databases that can be added. Each task is kept as a string in
' BCKTasks, at the same index as its item in lvTasks, and every edit goes back through
' setCurrentTask. SaveIni writes the path, the time and BCKTasks to the ini file that the service
' reads; after each service action, GetServiceStatus decides which buttons are enabled.
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports Microsoft.Win32

Public Class BackupScheduler

#Region "- Declarations -"

    Dim serviceStatus As ServiceControllerStatus
    Dim ServiceName As String = "MASSBackupS"
    Dim BackupServicePath As String
    ''' <summary>
    ''' One string per task, in the form alias;database name;B or R;folder. Element i always belongs
    ''' to lvTasks item i, because the handlers index this array with the list's selected index.
    ''' </summary>
    Dim BCKTasks() As String

    Dim SyncMainFolder As String = "C:\MASS\Municipalities"

#End Region
#Region "- Form -"

    Private Sub BackupScheduler_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim FirebirdPresent As Boolean = False

        'Set Path for MASSBackupService.exe
        BackupServicePath = System.Reflection.Assembly.GetExecutingAssembly().GetModules()(0).FullyQualifiedName
        BackupServicePath = System.IO.Path.GetDirectoryName(BackupServicePath) & "\MASSBackupService.exe"

        'Hide the inbuilt setting stuff
        Me.Width = 318

        'Rather use the Service Controller as the managed installer has a bug in .net redistributable (hints that it has something to do with the services name message.) 
        'Migrating this to another PC will give an error via the managed installer ...
        Try
            ' Only the first service found under either Firebird name is checked, since Exit For
            ' ends the search. If enumerating the services throws, the Catch below reports that
            ' Firebird is not installed.
            For Each sc As ServiceController In ServiceController.GetServices()
                If sc.ServiceName = "FirebirdGuardianDefaultInstance" Or sc.ServiceName = "FirebirdServerDefaultInstance" Then
                    With sc
                        .Refresh()
                        If .Status <> ServiceControllerStatus.Running Then
                            MessageBox.Show("Firebird Database Service is not in the ""Running"" state" & vbCrLf & _
                                            "You may have to reboot or re-install Firebird!", "Firebird has flown", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Else
                            FirebirdPresent = True
                        End If
                    End With
                    Exit For
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("Firebird Guardian Service is not installed on this Computer" & vbCrLf & _
                            "This program is for use on the Database Server only" & vbCrLf & _
                            "You should Uninstall the MASSBackupService!", "Firebird not Installed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        'Ready for further instructions from our user ...
        If FirebirdPresent = True Then
            ' The registry path is only a starting value. LoadIni replaces it with the first line
            ' of the ini file, so it lasts only when the ini file has to be created here.
            btnSetup.Enabled = True
            txtFBPath.Text = Me.GetFBFolder
            ' An empty path opens the wide setup panel at 700 pixels, so the user can browse for
            ' nbackup.exe.
            If txtFBPath.Text.Length = 0 Then Me.Width = 700

            ' LoadIni must run before GetServiceStatus and before Shown, because Shown builds the
            ' aliases.conf path from the text that LoadIni leaves in txtFBPath.
            LoadIni()
            GetServiceStatus()
        Else 'We will not find any databases ...
            lblNotify.Text = "Firebird Database Manager not found"
        End If

    End Sub

#End Region
#Region "- Buttons -"

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'Install ...
        lblNotify.Text = "Installing ..."
        Me.UseWaitCursor = True
        Me.Enabled = False
        Application.DoEvents()

        Try
            ' Runs the service executable's installers. Errors are ignored here; the
            ' GetServiceStatus call below shows the outcome and switches the buttons.
            ManagedInstallerClass.InstallHelper(New String() {BackupServicePath})
        Catch ex As Exception
            'do nothing
        End Try

        Me.UseWaitCursor = False
        Me.Enabled = True
        GetServiceStatus()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        'Start ...
        lblNotify.Text = "Starting ..."
        Me.UseWaitCursor = True
        Me.Enabled = False
        Application.DoEvents()

        Try
            Dim ServiceControl As New ServiceProcess.ServiceController(ServiceName)

            'before you start, save settings for the servce to pick up
            SaveIni()

            ' A failed start is ignored; GetServiceStatus reports the real state afterwards.
            ServiceControl.Start()
        Catch ex As Exception
            'do nothing
        End Try


        Me.UseWaitCursor = False
        Me.Enabled = True
        GetServiceStatus()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        'Stop ...
        lblNotify.Text = "Stopping ..."
        Me.UseWaitCursor = True
        Me.Enabled = False
        Application.DoEvents()

        Try
            Dim ServiceControl As New ServiceProcess.ServiceController(ServiceName)
            ' Stop only sends the request. GetServiceStatus then waits up to 10 seconds for the
            ' Stopped state.
            ServiceControl.Stop()
        Catch ex As Exception
            'do nothing
        End Try


        Me.UseWaitCursor = False
        Me.Enabled = True
        GetServiceStatus()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        'UnInstall ...
        lblNotify.Text = "UnInstalling ..."
        Me.UseWaitCursor = True
        Me.Enabled = False
        Application.DoEvents()

        Try
            ' The /u argument makes InstallHelper uninstall the same executable that Button1
            ' installed.
            ManagedInstallerClass.InstallHelper(New String() {"/u", BackupServicePath})
        Catch ex As Exception
            'do nothing
        End Try


        Me.UseWaitCursor = False
        Me.Enabled = True
        GetServiceStatus()
    End Sub

    ''' <summary>
    ''' Builds the status text line by line and returns the service state. Reading Status for a
    ''' service that does not exist throws, which jumps to the outer Catch: the text becomes "Not
    ''' Installed." and only the install button is enabled.
    ''' </summary>
    Function GetServiceStatus() As ServiceControllerStatus
        Dim ServiceControl As New ServiceProcess.ServiceController(ServiceName)
        Dim result As String = "MASS Backup Service is "
        Dim StatusPending As Boolean = False
        Try
            lblNotify.ForeColor = Color.Red
            GetServiceStatus = ServiceControl.Status
            result &= "Installed and ..." & vbCrLf
            ' On the first pass the status read above is used. A pending state waits up to 10
            ' seconds and then reads the status again. A timeout or any other error, and any state
            ' not listed here, ends the loop, and a timeout leaves the pending state shown.
            Do
                Try
                    If StatusPending Then
                        GetServiceStatus = ServiceControl.Status
                    End If
                    Select Case GetServiceStatus
                        Case ServiceControllerStatus.StartPending
                            result &= "Starting ..." & vbCrLf
                            StatusPending = True
                            ServiceControl.WaitForStatus(ServiceControllerStatus.Running, New TimeSpan(0, 0, 10))
                        Case ServiceControllerStatus.Running
                            result &= "Running" & vbCrLf
                            lblNotify.ForeColor = Color.Green
                            StatusPending = False
                        Case ServiceControllerStatus.StopPending
                            result &= "Stopping ..." & vbCrLf
                            StatusPending = True
                            ServiceControl.WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 10))
                        Case ServiceControllerStatus.Stopped
                            result &= "Stopped" & vbCrLf
                            StatusPending = False
                        Case ServiceControllerStatus.PausePending
                            result &= "Pausing ..." & vbCrLf
                            StatusPending = True
                            ServiceControl.WaitForStatus(ServiceControllerStatus.Paused, New TimeSpan(0, 0, 10))
                        Case ServiceControllerStatus.Paused
                            result &= "Paused" & vbCrLf
                            StatusPending = False
                    End Select
                Catch ex As ServiceProcess.TimeoutException
                    result &= "'" & ex.Message & "'" & vbCrLf
                    StatusPending = False
                Catch ex As Exception
                    result &= "'" & ex.Message & "'" & vbCrLf
                    StatusPending = False
                End Try
            Loop Until StatusPending = False
            ' Install stays off once the service exists. Start and uninstall are allowed only when
            ' it is stopped, and stop only when it is running; a pending or paused state leaves
            ' all three off.
            Button1.Enabled = False
            Button2.Enabled = (GetServiceStatus = ServiceControllerStatus.Stopped)
            Button3.Enabled = (GetServiceStatus = ServiceControllerStatus.Running)
            Button4.Enabled = (GetServiceStatus = ServiceControllerStatus.Stopped)
        Catch ex As Exception
            result &= "Not Installed." & vbCrLf
            Button1.Enabled = True
            Button2.Enabled = False
            Button3.Enabled = False
            Button4.Enabled = False
        Finally
            ServiceControl.Dispose()
        End Try

        ' Removes the trailing vbCrLf. For example, "…Installed and ...\r\nRunning\r\n" loses its
        ' last two characters, so the label has no empty last line.
        lblNotify.Text = result.Substring(0, result.Length - 2)
    End Function

    Private Sub BtnDone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDone.Click
        SaveIni()
        Me.Close()
    End Sub

#End Region

    Private Sub lblNotify_TextChanged(sender As System.Object, e As System.EventArgs) Handles lblNotify.TextChanged
        ' Pumps the message queue on every label change, so the new text can paint before the
        ' blocking service calls that follow.
        Application.DoEvents()
    End Sub


#Region "- load Ini file -"

    ''' <summary>
    ''' The ini format is the nbackup path, then hour:minute:third value, then one task per line.
    ''' Blank lines and lines starting with # are skipped. The function always returns False.
    ''' </summary>
    Private Function LoadIni() As Boolean
        Dim ctr As Integer
        Dim mainProfilePath As String = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\RenbeTix"
        Dim IniStreamReader As IO.StreamReader = Nothing

        Try

            If Not My.Computer.FileSystem.DirectoryExists(mainProfilePath) Then _
                My.Computer.FileSystem.CreateDirectory(mainProfilePath)

            ' A missing file is first created from the current controls, with 0 as the third time
            ' value, so the read below always finds both header lines.
            If Not My.Computer.FileSystem.FileExists(mainProfilePath & "\MASSBackup.ini") Then
                Dim IniStreamWriter As IO.StreamWriter = IO.File.CreateText(mainProfilePath & "\MASSBackup.ini")
                IniStreamWriter.WriteLine(Me.txtFBPath.Text)
                IniStreamWriter.WriteLine(nudHour.Value.ToString & ":" & nudMinute.Value.ToString & ":0") 'Time
                IniStreamWriter.Close()
            End If

            IniStreamReader = IO.File.OpenText(mainProfilePath & "\MASSBackup.ini")
            txtFBPath.Text = IniStreamReader.ReadLine
            Dim Time() As String = (IniStreamReader.ReadLine.Split(New Char() {":"}))
            ' A non-numeric or missing time part throws. The Catch shows a message, and the
            ' Finally still refreshes the task list from whatever was read.
            nudHour.Value = CType(Time(0), Integer)
            nudMinute.Value = CType(Time(1), Integer)
            nudMinutes.Value = CType(Time(2), Integer)

            While Not IniStreamReader.EndOfStream
                Dim Line As String = IniStreamReader.ReadLine
                If Line.Trim.Length > 0 AndAlso Not Line.StartsWith("#") Then
                    ' The array grows by one for each accepted line, so its upper bound stays at
                    ' the number of tasks minus one.
                    ReDim Preserve BCKTasks(ctr)
                    BCKTasks(ctr) = Line
                    ctr += 1
                End If
            End While
        Catch ex As Exception
            MessageBox.Show("Unable to create/read ini file" & vbCrLf & ex.Message)
        Finally
            If Not IniStreamReader Is Nothing Then IniStreamReader.Close()
            RefreshTaskList()
        End Try

        Return False
    End Function

    Private Sub SaveIni()
        Dim IniStreamWriter As IO.StreamWriter = Nothing
        Dim mainProfilePath As String = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\RenbeTix"
        Dim iniFile As String = mainProfilePath & "\MASSBackup.ini"

        Try

            If Not My.Computer.FileSystem.DirectoryExists(mainProfilePath) Then _
                My.Computer.FileSystem.CreateDirectory(mainProfilePath)

            ' Checked again after the create attempt above; if the folder still does not exist,
            ' the user sees the same message as for a write error.
            If My.Computer.FileSystem.DirectoryExists(mainProfilePath) Then

                ' False overwrites the file, so the task list saved is exactly BCKTasks. It is
                ' written in UTF-8, as LoadIni and the service read it.
                IniStreamWriter = New IO.StreamWriter(iniFile, False)

                'The Path to Firebird's nBackup
                IniStreamWriter.WriteLine(Me.txtFBPath.Text)

                'Then the Run time
                IniStreamWriter.WriteLine(nudHour.Value.ToString & ":" & nudMinute.Value.ToString & ":" & nudMinutes.Value.ToString)

                'Then the Task List ...
                If Not BCKTasks Is Nothing Then
                    ' When BCKTasks is Nothing no task lines are written, so the file keeps only
                    ' its two header lines.
                    For ctr As Integer = 0 To BCKTasks.GetUpperBound(0)
                        IniStreamWriter.WriteLine(BCKTasks(ctr))
                    Next
                End If
            Else
                MessageBox.Show("Unable to save Backup Scheduler values", "MASSBackup")
            End If
        Catch ex As Exception
            MessageBox.Show("Unable to save Backup Scheduler values", "MASSBackup")
        Finally
            If Not IniStreamWriter Is Nothing Then IniStreamWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds lvTasks from BCKTasks in the same order, so list index and array index match. When
    ''' BCKTasks is Nothing the list is left untouched.
    ''' </summary>
    Private Sub RefreshTaskList()
        Dim tmp() As String

        If Not BCKTasks Is Nothing Then
            lvTasks.Items.Clear()
            Dim lvi As ListViewItem
            For ctr As Integer = 0 To BCKTasks.GetUpperBound(0)
                ' Expects four fields. Field 0 becomes the item key, field 1 without its extension
                ' is shown after the alias, and field 3 is the folder.
                tmp = BCKTasks(ctr).Split(New Char() {";"})
                lvi = New ListViewItem
                lvi.Name = tmp(0)
                lvi.Text = tmp(0).Trim & " = " & System.IO.Path.GetFileNameWithoutExtension(tmp(1))
                Me.lvTasks.Items.Add(lvi)

                ' Red marks a task whose folder is empty or does not exist.
                ' lvTasks_SelectedIndexChanged later counts these red items as tasks that will not
                ' be processed.
                If tmp(3).Length = 0 OrElse Not My.Computer.FileSystem.DirectoryExists(tmp(3)) Then
                    Me.lvTasks.Items(ctr).ForeColor = Color.Red
                Else
                    Me.lvTasks.Items(ctr).ForeColor = Color.Green
                End If
            Next
            ' Selecting the first item raises lvTasks_SelectedIndexChanged, which fills the detail
            ' controls and the tally labels.
            If lvTasks.Items.Count > 0 Then lvTasks.Items(0).Selected = True
        End If
    End Sub

#End Region
#Region "- Firebird installation Path -"

    Private Sub btnFBPath_Click(sender As System.Object, e As System.EventArgs) Handles btnFBPath.Click
        Dim filePicker As OpenFileDialog = New OpenFileDialog
        filePicker.Title = "Select the nbackup.exe file in your Firebird Bin folder"
        filePicker.InitialDirectory = Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles)
        filePicker.RestoreDirectory = True
        filePicker.FileName = "nbackup.exe"
        ' The filter and the default name limit the choice to a file named nbackup.exe, and
        ' CheckFileExists rejects a name that does not exist.
        filePicker.Filter = "Firebird nbackup file|nbackup.exe"
        filePicker.CheckFileExists = True
        filePicker.Multiselect = False
        If filePicker.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then txtFBPath.Text = filePicker.FileName
    End Sub

#End Region
#Region "- Backup Paths iDBBackup[Valuer] -"

    Private Sub btnBrowse_Click(sender As System.Object, e As System.EventArgs) Handles btniDBPath.Click
        Dim folderPicker As New FolderBrowserDialog
        ' The word only changes the dialog's description; the B or R flag itself is set by
        ' rbtnBackup_CheckedChanged.
        Dim act As String = IIf(rbtnBackup.Checked, "backup", "restore")

        With folderPicker
            ' Needs a selected task. This button is enabled only while lvTasks has a selection.
            .Description = "Select the " & act & " folder for " & lvTasks.SelectedItems(0).Text
            .RootFolder = System.Environment.SpecialFolder.MyComputer
            .SelectedPath = txtiBCKPath.Text
            .ShowNewFolderButton = False

            If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                ' Changing the text raises txtiBCKPath_TextChanged, which stores the folder in the
                ' selected task and recolours its item.
                txtiBCKPath.Text = .SelectedPath
            End If
        End With
    End Sub

#End Region
#Region "- Setup -"

    Private Sub btnSetup_Click(sender As System.Object, e As System.EventArgs) Handles btnSetup.Click
        ' The width works as a toggle: 700 shows the setup panel and 318 hides it. Collapsing
        ' counts as saving.
        If Me.Width > 500 Then
            Me.Width = 318
            ' When the service is running it is stopped and then started again. Button2_Click
            ' calls SaveIni before the start, so the service picks up the edited settings.
            If Button3.Enabled Then
                Button3_Click(Me, New EventArgs)
                Application.DoEvents()
                Button2_Click(Me, New EventArgs)
            End If
            btnSetup.Text = "Setup >>"
        Else
            Me.Width = 700
            btnSetup.Text = "Save <<"
        End If
    End Sub

#End Region
#Region "- Get Firebird Install Folder -"

    Public Function GetFBFolder() As String
        Dim baseReg As RegistryKey
        Dim guardianService As RegistryKey
        Dim ImagePath As String = ""

        Try
            baseReg = Registry.LocalMachine
            ' Tries the Guardian service key first and falls back to the Server key. If neither
            ' exists, ImagePath stays empty and an empty string is returned.
            guardianService = baseReg.OpenSubKey("SYSTEM\CurrentControlSet\Services\FirebirdGuardianDefaultInstance")
            If guardianService Is Nothing Then guardianService = baseReg.OpenSubKey("SYSTEM\CurrentControlSet\Services\FirebirdServerDefaultInstance")
            If Not guardianService Is Nothing Then
                ImagePath = guardianService.GetValue("ImagePath").ToString
                ' Takes the text between the leading quote and the last quote. For example,
                ' "C:\FB\bin\fbserver.exe" -s gives C:\FB\bin\fbserver.exe. A value without quotes
                ' throws here, and the Catch turns it into an empty result.
                ImagePath = ImagePath.Substring(1, ImagePath.LastIndexOf("""") - 1)
            End If
        Catch ex As Exception
            ImagePath = ""
        End Try

        ' The result is nbackup.exe in the same folder as the service executable, returned only if
        ' that file exists.
        If ImagePath.Length > 0 AndAlso My.Computer.FileSystem.FileExists(System.IO.Path.GetDirectoryName(ImagePath) & "\nbackup.exe") Then
            Return System.IO.Path.GetDirectoryName(ImagePath) & "\nbackup.exe"
        Else
            Return ""
        End If
    End Function

#End Region
#Region "- Current DB listbox available for backup -"

    Private Sub lvAvailable_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lvAvailable.SelectedIndexChanged
        Dim CanAdd As Boolean = True

        If lvAvailable.SelectedIndices.Count > 0 Then
            'Simply dont allow double listing of databases
            For ctr As Integer = 0 To lvTasks.Items.Count - 1
                ' Both lists build Text as "alias = file name", so equal text means the database
                ' is already a task. Matching any task disables Add.
                If lvTasks.Items(ctr).Text = lvAvailable.Items(lvAvailable.SelectedIndices(0)).Text Then
                    CanAdd = False
                End If
            Next
        End If
        btnDBAdd.Enabled = CanAdd
    End Sub

    Private Sub lvTasks_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lvTasks.SelectedIndexChanged
        Dim SelectedTask() As String
        ' The fields are cleared first, so they stay blank when nothing is selected.
        txtiBCKPath.Text = ""
        rbtnBackup.Checked = True

        If lvTasks.SelectedIndices.Count > 0 Then
            SelectedTask = BCKTasks(lvTasks.SelectedIndices(0)).Split(New Char() {";"})
            ' Pads a short task to four fields. For example, "alias;name;B" then has an empty
            ' folder at index 3 instead of throwing.
            If SelectedTask.GetUpperBound(0) < 3 Then ReDim Preserve SelectedTask(3)
            If SelectedTask(2) = "B" Then
                rbtnBackup.Checked = True
            Else
                rbtnRestore.Checked = True
            End If

            txtiBCKPath.Text = SelectedTask(3)
            btnDBDel.Enabled = True
            rbtnBackup.Enabled = True
            rbtnRestore.Enabled = True
            txtiBCKPath.Enabled = True
            btniDBPath.Enabled = True
        Else
            btnDBDel.Enabled = False
            rbtnBackup.Enabled = False
            rbtnRestore.Enabled = False
            txtiBCKPath.Enabled = False
            btniDBPath.Enabled = False
        End If

        'Tally up ok/not ok Items for Backup ...
        Dim OK As Integer
        ' OK and Err count the items by colour: red counts as an error and any other colour as OK.
        Dim Err As Integer

        For Each lvi As ListViewItem In lvTasks.Items
            If lvi.ForeColor = Color.Red Then
                Err += 1
            Else
                OK += 1
            End If
        Next

        Label7.Text = OK.ToString & " database/s will be processed daily"
        Label2.Text = Err.ToString & " database/s will not be processed"
        ' A label is hidden when its count is zero.
        Label7.Visible = (OK > 0)
        Label2.Visible = (Err > 0)

    End Sub

    Private Sub btnDBAdd_Click(sender As System.Object, e As System.EventArgs) Handles btnDBAdd.Click
        With lvAvailable
            Dim lvi As New ListViewItem
            lvi.Name = .SelectedItems(0).Name
            lvi.Text = .SelectedItems(0).Text
            lvi.Tag = .SelectedItems(0).Tag
            lvTasks.Items.Add(lvi)
            ' Grows the array to the new item count, so the new task lands at the same index as
            ' the item just added.
            ReDim Preserve BCKTasks(lvTasks.Items.Count - 1)
            ' A new task always starts as a backup with an empty folder. This gives four fields,
            ' and the item stays red until a folder is chosen.
            BCKTasks(BCKTasks.GetUpperBound(0)) = lvi.Name & ";" & lvi.Tag.ToString & ";B;"
            lvTasks.Items(lvTasks.Items.Count - 1).ForeColor = Color.Red
            ' Selecting the new item loads it into the detail controls; Add stays off because the
            ' database is now listed.
            lvTasks.Items(lvTasks.Items.Count - 1).Selected = True
            btnDBAdd.Enabled = False
        End With
    End Sub

    Private Sub btnDBDel_Click(sender As System.Object, e As System.EventArgs) Handles btnDBDel.Click
        Dim TempBCKTasks() As String
        Dim ItemToRemove As Integer = lvTasks.SelectedIndices(0)
        Dim idx As Integer = -1

        lvTasks.Items(ItemToRemove).Remove()

        ' The copy is one element shorter. For example, removing index 1 from tasks 0 to 3 leaves
        ' the copies of tasks 0, 2 and 3 at indices 0 to 2. Removing the only task leaves an empty
        ' array, and RefreshTaskList then clears the list.
        ReDim Preserve TempBCKTasks(BCKTasks.GetUpperBound(0) - 1)

        For ctr As Integer = 0 To BCKTasks.GetUpperBound(0)
            If ctr <> ItemToRemove Then
                idx += 1
                TempBCKTasks(idx) = BCKTasks(ctr)
            End If
        Next

        BCKTasks = TempBCKTasks
        ' The tally labels are hidden; they come back when RefreshTaskList selects the first
        ' remaining item.
        Label7.Visible = False
        Label2.Visible = False
        RefreshTaskList()
    End Sub

    Private Sub BackupScheduler_Shown(sender As Object, e As System.EventArgs) Handles MyBase.Shown
        Dim AllDBs As System.IO.StreamReader = Nothing
        Try
            ' Swaps the trailing \bin\nbackup.exe for \aliases.conf. For example,
            ' C:\FB\bin\nbackup.exe becomes C:\FB\aliases.conf. Shown runs after Load, so the path
            ' already holds the ini value.
            AllDBs = New System.IO.StreamReader(Me.txtFBPath.Text.Replace("\bin\nbackup.exe", "\aliases.conf"))
            Dim UnSplit As String
            Dim ID() As String
            Dim lvi As ListViewItem

            While Not AllDBs.EndOfStream
                UnSplit = AllDBs.ReadLine
                ' A line without "=", such as a blank line, holds no alias and is passed over.
                If Not UnSplit.StartsWith("#") AndAlso UnSplit.Contains("=") Then
                    ' The text before the first "=" is the alias, and the text after it is the
                    ' database path.
                    ID = UnSplit.Split(New Char() {"="})

                    lvi = New ListViewItem

                    lvi.Name = ID(0).Trim
                    lvi.Text = ID(0).Trim & " = " & System.IO.Path.GetFileNameWithoutExtension(ID(1))
                    ' The Tag holds the database file name without its extension; btnDBAdd_Click
                    ' copies it into field 1 of the task.
                    lvi.Tag = System.IO.Path.GetFileNameWithoutExtension(ID(1))
                    lvAvailable.Items.Add(lvi)
                End If
            End While
        Catch ex As Exception
            MessageBox.Show(Me.txtFBPath.Text.Replace("\bin\nbackup.exe", "\aliases.conf") & " could not be read", "Firebird folder error", MessageBoxButtons.OK)
        Finally
            If Not AllDBs Is Nothing Then AllDBs.Close()
        End Try
    End Sub

    Private Sub txtiBCKPath_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtiBCKPath.TextChanged
        ' Named arguments leave the other fields empty, and setCurrentTask keeps the stored value
        ' for any empty argument.
        setCurrentTask(DBpath:=txtiBCKPath.Text)
    End Sub

    Private Sub rbtnBackup_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbtnBackup.CheckedChanged, rbtnRestore.CheckedChanged
        ' Both radio buttons share this handler; whichever one is checked decides whether B or R
        ' is written.
        setCurrentTask(DBbr:=IIf(rbtnBackup.Checked, "B", "R"))
    End Sub

    ''' <summary>
    ''' Overwrites only the fields passed as non-empty strings, so clearing a value here keeps the
    ''' old one. It then joins the fields back with ";" and recolours the item with the same
    ''' red/green rule as RefreshTaskList.
    ''' </summary>
    Private Sub setCurrentTask(Optional DBalias As String = "", Optional DBname As String = "", Optional DBbr As String = "", Optional DBpath As String = "")
        If Not lvTasks.SelectedIndices.Count = 0 Then

            Dim SelectedTask() As String
            Dim idx As Integer = lvTasks.SelectedIndices(0)

            SelectedTask = BCKTasks(idx).Split(New Char() {";"})
            ' Pads a short task to four fields before any assignment, so that index 3 exists.
            If SelectedTask.GetUpperBound(0) < 3 Then ReDim Preserve SelectedTask(3)
            If DBalias.Length > 0 Then SelectedTask(0) = DBalias
            If DBname.Length > 0 Then SelectedTask(1) = DBname
            If DBbr.Length > 0 Then SelectedTask(2) = DBbr
            If DBpath.Length > 0 Then SelectedTask(3) = DBpath
            BCKTasks(idx) = String.Join(";", SelectedTask)

            If SelectedTask(3).Length = 0 OrElse Not My.Computer.FileSystem.DirectoryExists(SelectedTask(3)) Then
                lvTasks.Items(idx).ForeColor = Color.Red
            Else
                lvTasks.Items(idx).ForeColor = Color.Green
            End If
        End If
    End Sub

#End Region
#Region "- View log file -"
    Private Sub btnViewLog_Click(sender As System.Object, e As System.EventArgs) Handles btnViewLog.Click
        Dim mainProfilePath As String = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\RenbeTix"
        Dim backupLogFile As String = mainProfilePath & "\MASSBackup.log"
        If Not My.Computer.FileSystem.DirectoryExists(mainProfilePath) Then _
            My.Computer.FileSystem.CreateDirectory(mainProfilePath)
        If Not My.Computer.FileSystem.FileExists(backupLogFile) Then
            MessageBox.Show("The Backup Service did not leave us a log file to read", "No Log File Found", MessageBoxButtons.OK)
        Else
            ' The path is wrapped in quotes so that a folder name containing spaces reaches
            ' Notepad as one argument.
            System.Diagnostics.Process.Start("Notepad.exe", """" & backupLogFile & """")
        End If

    End Sub

    Private Sub nudMinutes_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nudMinutes.ValueChanged
        ' Static keeps the previous value between calls, so the handler knows which way the value
        ' moved.
        Static LastValue As Integer = 0

        ' Skips the value 1. Stepping down from 2 lands on 0, and stepping up from 0 lands on 2.
        ' Setting Value raises this handler again with 0 or 2, which ends the loop.
        If nudMinutes.Value = 1 Then
            If LastValue > 1 Then
                nudMinutes.Value = 0
            Else
                nudMinutes.Value = 2
            End If
        End If

        LastValue = nudMinutes.Value
    End Sub

#End Region

End Class
