<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The running Firebird service that the window looks for: the stand-in of a FirebirdCopy, registered
' and started by its own start script with the sc.exe that the build leaves beside MassBackup.exe.
Public Class FirebirdService
    Implements IDisposable

    ''' <summary>
    ''' Two databases, so the window has two aliases to list.
    ''' </summary>
    Public ReadOnly Firebird As New FirebirdCopy("cust", "payroll")
    Private ReadOnly service As New ServiceController("FirebirdServerDefaultInstance")

    Public Sub New()
        ' The start script takes sc from the SC variable, here the copy in the test assembly's
        ' folder.
        Environment.SetEnvironmentVariable("SC", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sc.exe"))
        ' WaitForExit lets the script register and start Firebird before Status is read.
        Process.Start(New ProcessStartInfo("bash", Firebird.Folder & "/start-service.sh") With {.UseShellExecute = False}).WaitForExit()
        Assert.Equal(ServiceControllerStatus.Running, service.Status)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        service.Stop()
        ' Stop sends SIGTERM. Firebird then has up to 30 seconds to end before its files are
        ' disposed.
        service.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
        Firebird.Dispose()
    End Sub

End Class

''' <summary>
''' IClassFixture starts one Firebird for the whole class. Each test still writes its own ini,
''' naming that Firebird's nbackup and a 21:0:0 time.
''' </summary>
Public Class WindowTests
    Inherits SettingsTest
    Implements IClassFixture(Of FirebirdService)

    Private ReadOnly firebird As FirebirdCopy
    Private ReadOnly massBackup As New ServiceController("MASSBackupS")
    Private window As Form
    ' The modal boxes that came up, by caption. A message box is closed as its OK would close it;
    ' a dialog is handed to answer, when a test sets one.
    Private ReadOnly boxes As New List(Of String)
    Private answer As Action(Of Form)
    ''' <summary>
    ''' This Windows Forms timer ticks on the UI thread even while a modal box runs its own message
    ''' loop. Boxes opened by a click are therefore answered, and the click returns.
    ''' </summary>
    Private WithEvents answerer As New Timer With {.Interval = 100}

    Public Sub New(service As FirebirdService)
        firebird = service.Firebird
        WriteIni(firebird.NBackup, "21:0:0")
        answerer.Start()
    End Sub

    Public Overrides Sub Dispose()
        ' The answerer is disposed first, so it cannot touch a window being disposed.
        answerer.Dispose()
        If window IsNot Nothing Then window.Dispose()
        Try
            ' Status throws InvalidOperationException when the service key is absent. Stop, the
            ' wait and the key deletion then all go to the Catch.
            If massBackup.Status = ServiceControllerStatus.Running Then massBackup.Stop()
            massBackup.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SYSTEM\CurrentControlSet\Services\MASSBackupS")
        Catch ex As InvalidOperationException
            ' Not installed.
        End Try
        MyBase.Dispose()
    End Sub

    Private Sub AnswerBoxes(sender As Object, e As EventArgs) Handles answerer.Tick
        ' ToList copies the open modal forms first, since closing one changes
        ' Application.OpenForms during the loop.
        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
            boxes.Add(box.Text)
            If answer Is Nothing OrElse box.GetType().Name = "MessageBoxForm" Then box.Close() Else answer(box)
        Next
    End Sub

    Private Shared Sub Press(box As Form, button As String)
        ' Single fails unless exactly one button has that text.
        box.Controls.OfType(Of Button)().Single(Function(b) b.Text = button).PerformClick()
    End Sub

    Private Sub Open()
        window = New Global.MassBackup.BackupScheduler
        window.Show()
        ' DoEvents runs the pending Load and layout messages before the test reads any control.
        Application.DoEvents()
    End Sub

    Private Function Find(Of T As Control)(name As String) As T
        ' The search goes through all nested controls. Single fails if the name is missing or
        ' repeated.
        Return CType(window.Controls.Find(name, True).Single(), T)
    End Function

    Private Sub Click(button As String)
        Find(Of Button)(button).PerformClick()
        Application.DoEvents()
    End Sub

    Private ReadOnly Property Status As String
        Get
            Return Find(Of TextBox)("lblNotify").Text
        End Get
    End Property

    Private ReadOnly Property Tasks As ListView
        Get
            Return Find(Of ListView)("lvTasks")
        End Get
    End Property

    Private Shared Sub WaitUntil(condition As Func(Of Boolean))
        Dim giveUp As Date = Now.AddSeconds(30)
        ' Polls every 100 ms for up to 30 seconds. The closing assert fails the test if the
        ' condition never came true.
        Do Until condition() OrElse Now > giveUp
            Threading.Thread.Sleep(100)
        Loop
        Assert.True(condition())
    End Sub

    Private Shared Function Occurrences(text As String, part As String) As Integer
        ' Removing every match shortens the text by the part's length for each one. For example,
        ' "ab ab" loses 4 characters to "ab", and 4 \ 2 gives 2.
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function

    <Fact>
    Public Sub OpeningFindsFirebirdTakesNbackupBesideItAndCreatesTheIni()
        ' With no ini, the window writes one from the Firebird it finds, with bin\nbackup.exe
        ' after its folder.
        File.Delete(IniFile)
        Open()
        Dim ini() As String = File.ReadAllLines(IniFile)
        Assert.Equal(firebird.Folder & "/bin\nbackup.exe", ini(0))
        Assert.Equal("21:0:0", ini(1))
        Assert.True(Find(Of Button)("btnSetup").Enabled)
        Assert.Equal("MASS Backup Service is Not Installed.", Status)
    End Sub

    <Fact>
    Public Sub OpeningListsTheAliasesOfFirebird()
        Open()
        Assert.Equal({"cust = cust", "payroll = payroll"}, Find(Of ListView)("lvAvailable").Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
        Assert.Empty(boxes)
    End Sub

    <Fact>
    Public Sub InstallRegistersTheStoppedService()
        Open()
        Click("Button1")
        ' Button1 installs the service, which is then found but not yet running.
        Assert.Equal("MASS Backup Service is Installed and ..." & vbCrLf & "Stopped", Status)
        Assert.True(Find(Of Button)("Button2").Enabled)
        Assert.False(Find(Of Button)("Button1").Enabled)
    End Sub

    <Fact>
    Public Sub StartRunsTheServiceWithTheSavedSettings()
        Open()
        Click("Button1")
        Find(Of NumericUpDown)("nudHour").Value = 5
        Click("Button2")
        Assert.Equal("MASS Backup Service is Installed and ..." & vbCrLf & "Running", Status)
        ' The hour set before Start reaches the ini's second line, so the service reads it.
        Assert.Equal("5:0:0", File.ReadAllLines(IniFile)(1))
        ' The service process writes its started line on its own schedule, so the test waits for
        ' it.
        WaitUntil(Function() ReadLog().Contains(" started"))
    End Sub

    <Fact>
    Public Sub StopStopsTheService()
        Open()
        Click("Button1")
        Click("Button2")
        WaitUntil(Function() ReadLog().Contains(" started"))
        Click("Button3")
        Assert.EndsWith("Stopped", Status)
        Assert.True(Find(Of Button)("Button4").Enabled)
        Assert.Contains("MASSBackup Service stopped by control module", ReadLog())
    End Sub

    <Fact>
    Public Sub StopShowsAServiceStuckStoppingAfterOneWait()
        ' The key is written by hand with a shell command that ignores SIGTERM. Stop then cannot
        ' end it, and the status stays StopPending.
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\MASSBackupS")
            key.SetValue("ServiceName", "MASSBackupS")
            key.SetValue("ImagePath", "/bin/sh -c ""trap '' TERM; exec sleep 60""")
        End Using
        massBackup.Start()
        Open()
        ' The service ignores the stop. It is killed after the window's wait, or after 25 seconds.
        Dim pid As Object = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\MASSBackupS").GetValue("ProcessId")
        Dim kill As Action = Sub() Process.Start("kill", "-KILL " & pid.ToString).WaitForExit()
        ' If the click returns first, disposing the timer cancels it, and the kill below ends the
        ' process instead.
        Using killer As New Threading.Timer(Sub(state) kill(), Nothing, 25000, Threading.Timeout.Infinite)
            Click("Button3")
        End Using
        kill()
        ' The window shows the TimeoutException message from its wait in quotes, under "Stopping
        ' ...".
        Assert.Equal("MASS Backup Service is Installed and ..." & vbCrLf & "Stopping ..." & vbCrLf & "'Time out has expired and the operation has not been completed.'", Status)
    End Sub

    <Fact>
    Public Sub UninstallRemovesTheService()
        Open()
        Click("Button1")
        ' Button4 uninstalls the service, which enables Install again.
        Click("Button4")
        Assert.Equal("MASS Backup Service is Not Installed.", Status)
        Assert.True(Find(Of Button)("Button1").Enabled)
    End Sub

    <Fact>
    Public Sub ClosingTheSetupPanelRestartsARunningService()
        Open()
        Click("Button1")
        Click("Button2")
        WaitUntil(Function() ReadLog().Contains(" started"))
        ' The first click widens the window to 700. The second narrows it to 318 and restarts the
        ' running service. The log then holds a second started line but only one stop line.
        Click("btnSetup")
        Assert.Equal(700, window.Width)
        Click("btnSetup")
        Assert.Equal(318, window.Width)
        Assert.Equal("Setup >>", Find(Of Button)("btnSetup").Text)
        WaitUntil(Function() Occurrences(ReadLog(), " started") = 2)
        Assert.Equal(1, Occurrences(ReadLog(), "stopped by control module"))
        Assert.EndsWith("Running", Status)
    End Sub

    <Fact>
    Public Sub NbackupIsPickedInAFileDialog()
        Open()
        answer = Sub(box)
                     ' The file dialog's name box shows nbackup.exe. Typing the full path there
                     ' and pressing Open fills txtFBPath.
                     box.Controls.OfType(Of ComboBox)().Single(Function(c) c.Text = "nbackup.exe").Text = firebird.Folder & "/bin/nbackup.exe"
                     Press(box, "Open")
                 End Sub
        Click("btnFBPath")
        Assert.Equal(firebird.Folder & "/bin/nbackup.exe", Find(Of TextBox)("txtFBPath").Text)
    End Sub

    <Fact>
    Public Sub ADatabaseIsAddedOnceAsABackupTask()
        Open()
        Dim available As ListView = Find(Of ListView)("lvAvailable")
        ' Item 1 is payroll. Selecting it enables btnDBAdd.
        available.Items(1).Selected = True
        Assert.True(Find(Of Button)("btnDBAdd").Enabled)
        Click("btnDBAdd")
        Assert.Equal("payroll = payroll", Tasks.Items.Cast(Of ListViewItem)().Single().Text)
        ' The new task has no backup folder yet, as its saved row with an empty last field shows,
        ' so it is red.
        Assert.Equal(Drawing.Color.Red, Tasks.Items(0).ForeColor)
        available.Items(1).Selected = False
        ' Deselecting, then selecting again, fires the selection change anew. With payroll already
        ' a task, the button must stay disabled.
        available.Items(1).Selected = True
        Assert.False(Find(Of Button)("btnDBAdd").Enabled)
        Click("BtnDone")
        Assert.Equal("payroll;payroll;B;", File.ReadAllLines(IniFile).Last())
    End Sub

    <Fact>
    Public Sub ARemovedTaskLeavesTheListAndTheIni()
        WriteIni(firebird.NBackup, "21:0:0", "cust;cust;B;/tmp", "payroll;payroll;B;/tmp")
        Open()
        Tasks.Items(1).Selected = True
        Click("btnDBDel")
        Assert.Equal("cust = cust", Tasks.Items.Cast(Of ListViewItem)().Single().Text)
        Click("BtnDone")
        Assert.Equal({firebird.NBackup, "21:0:0", "cust;cust;B;/tmp"}, File.ReadAllLines(IniFile))
    End Sub

    <Fact>
    Public Sub EditingATaskMarksItsFolderAndTalliesTheTasks()
        WriteIni(firebird.NBackup, "21:0:0", "cust;cust;B;", "payroll;payroll;B;")
        Open()
        Tasks.Items(0).Selected = True
        Find(Of RadioButton)("rbtnRestore").Checked = True
        ' The first folder exists and the second does not. The task colours and the two tally
        ' labels follow from that.
        Find(Of TextBox)("txtiBCKPath").Text = firebird.Folder & "\bin"
        Assert.Equal(Drawing.Color.Green, Tasks.Items(0).ForeColor)
        Tasks.Items(0).Selected = False
        Tasks.Items(1).Selected = True
        Find(Of TextBox)("txtiBCKPath").Text = firebird.Folder & "/missing"
        Assert.Equal(Drawing.Color.Red, Tasks.Items(1).ForeColor)
        Assert.Equal("1 database/s will be processed daily", Find(Of Label)("Label7").Text)
        Assert.Equal("1 database/s will not be processed", Find(Of Label)("Label2").Text)

        ' The browsed folder replaces the typed one.
        answer = Sub(box)
                     Dim tree As TreeView = box.Controls.OfType(Of TreeView)().Single()
                     ' The tree's root holds a child tagged "/". Selecting it and pressing OK puts
                     ' "/" in the text box.
                     tree.SelectedNode = tree.Nodes(0).Nodes.Cast(Of TreeNode)().Single(Function(n) "/".Equals(n.Tag))
                     Press(box, "OK")
                 End Sub
        Click("btniDBPath")
        Assert.Equal("/", Find(Of TextBox)("txtiBCKPath").Text)
        Assert.Equal(Drawing.Color.Green, Tasks.Items(1).ForeColor)
        Click("BtnDone")
        ' The task rows follow the nbackup path and the time, hence Skip(2).
        Assert.Equal({"cust;cust;R;" & firebird.Folder & "\bin", "payroll;payroll;B;/"}, File.ReadAllLines(IniFile).Skip(2))
    End Sub

    <Fact>
    Public Sub TheMinutesAfterStartSkipOne()
        Open()
        Dim minutes As NumericUpDown = Find(Of NumericUpDown)("nudMinutes")
        minutes.Value = 0
        ' Up from 0 lands on 2, and down from 2 lands on 0, never resting on 1.
        minutes.UpButton()
        Assert.Equal(2D, minutes.Value)
        minutes.DownButton()
        Assert.Equal(0D, minutes.Value)
    End Sub

    <Fact>
    Public Sub DoneSavesWhatTheNextStartReadsBack()
        WriteIni(firebird.NBackup, "21:0:0", "cust;cust;R;/tmp")
        Open()
        Find(Of NumericUpDown)("nudHour").Value = 6
        Find(Of NumericUpDown)("nudMinute").Value = 45
        Find(Of NumericUpDown)("nudMinutes").Value = 10
        Click("BtnDone")
        ' Done saves and hides the window. A second Open reads the ini back into fresh controls.
        Assert.False(window.Visible)
        Open()
        Assert.Equal({6D, 45D, 10D}, {"nudHour", "nudMinute", "nudMinutes"}.Select(Function(n) Find(Of NumericUpDown)(n).Value))
        Assert.Equal("cust = cust", Tasks.Items(0).Text)
        Assert.True(Find(Of RadioButton)("rbtnRestore").Checked)
    End Sub

    <Fact>
    Public Sub ViewLogOpensTheLogInNotepadOrSaysThereIsNone()
        Dim notepad As String = firebird.Folder & "/notepad"
        Directory.CreateDirectory(notepad)
        ' This Notepad.exe script, put first on PATH, writes the path it was given to a file named
        ' opened.
        File.WriteAllText(notepad & "/Notepad.exe", "#!/bin/sh" & vbLf & "printf '%s' ""$1"" > """ & notepad & "/opened""" & vbLf)
        Run("chmod", "+x " & notepad & "/Notepad.exe")
        Environment.SetEnvironmentVariable("PATH", notepad & ":" & Environment.GetEnvironmentVariable("PATH"))
        Open()
        Click("btnViewLog")
        ' The answerer records the caption of the message box it closes.
        Assert.Contains("No Log File Found", boxes)
        Assert.False(File.Exists(notepad & "/opened"))

        File.WriteAllText(LogFile, "a log line")
        Click("btnViewLog")
        WaitUntil(Function() File.Exists(notepad & "/opened"))
        ' The script saved the path it was handed, so reading that path gives the log's content.
        Assert.Equal("a log line", File.ReadAllText(File.ReadAllText(notepad & "/opened")))
    End Sub

End Class
