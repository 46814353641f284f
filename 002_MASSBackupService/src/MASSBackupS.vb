' Runs as a Windows service that backs up and restores databases through an external command-line
' backup tool, on a schedule read from an ini file in a fixed folder under the common application
' data folder. A single timer drives all the work: each tick either works out the next show time
' or, when that time is near, runs the show. The shared checkrun flag says which of the two the
' next tick does. A show reads the ini rows and runs every backup row and then every restore row;
' backups stream the tool's output into gzip files, and restores unpack those files, take the live
' database offline and hand the files back to the tool. Every step reports to a log file in the
' same folder, and a failed ini read or parse leaves the timer off until the service is started
' again.
Imports System.Timers
Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports System.Windows.Forms

Public Class MASSBackupS
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' The three folder and file paths are set once in OnStart. backupExe is refreshed from the
    ''' ini's first line on every ReadIni call, and RestoreDB and RestoreAfterFailure derive the
    ''' alias file and gfix tool paths from it by replacing text.
    ''' </summary>
    Dim controlFolder, iniFile, logFile, backupExe As String
    ''' <summary>
    ''' Holds the second ini line split on colons: hour, minute and an optional interval in minutes.
    ''' A third field above zero switches from daily to interval scheduling, e.g. "8:00:30" shows
    ''' every 30 minutes.
    ''' </summary>
    Dim backupTime() As String
    ''' <summary>
    ''' Passed on the command lines of the backup and gfix tools for the SYSDBA user.
    ''' </summary>
    Const DBPass As String = "<SYSDBA_PASSWORD>"
    ''' <summary>
    ''' True means the next tick computes the schedule. False means it runs a show or, after a
    ''' failed ini read, that the timer has been left off.
    ''' </summary>
    Dim checkrun As Boolean = True

    ''' <summary>
    ''' Its Elapsed handler is where all the work happens. It is enabled in OnStart and otherwise
    ''' re-enabled only by that handler, so leaving it disabled hibernates the service until it is
    ''' started again.
    ''' </summary>
    Friend WithEvents Timer1 As System.Timers.Timer

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows.Forms Component Designer.
        InitializeComponent()

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' The process hosts only this one service.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New MASSBackupS}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Interval = 30000.0R
        '
        'MASSBackupS
        '
        Me.ServiceName = "MASSBackupS"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ''' <summary>
    ''' Builds the paths, rotates an oversized log and starts the timer; the ini is not read until
    ''' the first tick.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        controlFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\RenbeTix"
        iniFile = controlFolder + "\MASSBackup.ini"
        logFile = controlFolder + "\MASSBackup.log"
        ' When the log has grown past 512000 bytes at start, it is renamed with the year, month
        ' and day joined without padding, so the next WriteLog starts a new file. A failed rename
        ' is logged into the old file.
        If My.Computer.FileSystem.FileExists(logFile) Then
            If My.Computer.FileSystem.GetFileInfo(logFile).Length > 512000 Then
                Try
                    My.Computer.FileSystem.RenameFile(logFile, "MASSBackup_" + Now.Year.ToString + Now.Month.ToString + Now.Day.ToString + ".log")
                Catch ex As Exception
                    WriteLog("Logrotate failed")
                End Try
            End If
        End If

        WriteLog("MASSBackup Service V" + Application.ProductVersion + " started" + vbCrLf)

        ' The first tick comes after the interval left on the timer, 30 seconds on a fresh start.
        Timer1.Enabled = True

    End Sub
    Protected Overrides Sub OnShutdown()
        Timer1.Enabled = False
        checkrun = False
        WriteLog("System ShutDown!" + vbCrLf)
        MyBase.OnShutdown()
    End Sub

    Protected Overrides Sub OnStop()
        Timer1.Enabled = False
        WriteLog("MASSBackup Service stopped by control module" + vbCrLf)
    End Sub

    ''' <summary>
    ''' shotime holds the show currently scheduled and keeps the Date default, which equals Nothing,
    ''' until the first schedule is computed. startedat is when the last show began, and comparing
    ''' the two tells whether a past shotime was ever acted on.
    ''' </summary>
    Dim shotime As Date
    Dim startedat As Date
    Private Sub Timer1_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed

        ' System.Timers.Timer raises Elapsed on a pool thread and would keep ticking during a long
        ' show, so it is switched off first. Every path that carries on sets a new interval before
        ' switching it back on.
        Timer1.Enabled = False

        If checkrun Then
            ' Timer has expired, time to do the service thingy-me-boob
            checkrun = False
            If ReadIni() Is Nothing Then
                Exit Sub
            End If
            Dim nextShow As Date
            Try
                ' Built first for every branch. A non-numeric hour or minute, or a second line
                ' without a colon, throws even in interval mode and lands in the catch below.
                nextShow = New Date(Now.Year, Now.Month, Now.Day, CInt(backupTime(0)), CInt(backupTime(1)), 0)
                ' This is the first schedule since start. In interval mode the show is that many
                ' minutes after the current whole minute, e.g. 30 at 10:17:45 gives 10:47. In
                ' daily mode a time already passed moves to the next day, and a Saturday then
                ' moves on to Monday.
                If shotime = Nothing Then
                    If backupTime.GetUpperBound(0) = 2 AndAlso CInt(backupTime(2)) > 0 Then
                        nextShow = New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
                        nextShow = DateAdd(DateInterval.Minute, CInt(backupTime(2)), nextShow)
                    Else
                        If nextShow <= Now Then
                            nextShow = DateAdd(DateInterval.Day, 1, nextShow)
                        End If
                        If nextShow.DayOfWeek = DayOfWeek.Saturday Then
                            nextShow = DateAdd(DateInterval.Day, 1, nextShow)
                        End If
                        If nextShow.DayOfWeek = DayOfWeek.Sunday Then
                            nextShow = DateAdd(DateInterval.Day, 1, nextShow)
                        End If
                    End If
                ElseIf shotime < DateAdd(DateInterval.Minute, -15, Now) And startedat < shotime Then
                    If backupTime.GetUpperBound(0) = 2 AndAlso CInt(backupTime(2)) > 0 Then
                        WriteLog("Showtime skipped. Reschedule i.t.o start request")
                        nextShow = New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
                        nextShow = DateAdd(DateInterval.Minute, CInt(backupTime(2)), nextShow)
                    Else
                        WriteLog("Showtime skipped. Reschedule for over 2 minutes")
                        nextShow = New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
                        nextShow = DateAdd(DateInterval.Minute, 2, nextShow)
                    End If
                ElseIf backupTime.GetUpperBound(0) = 2 AndAlso CInt(backupTime(2)) > 0 Then
                    ' Interval mode keeps a show that is still ahead. Once it has run, the next one
                    ' is again that many minutes after the current whole minute.
                    If shotime > Now Then
                        nextShow = shotime
                    Else
                        nextShow = New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
                        nextShow = DateAdd(DateInterval.Minute, CInt(backupTime(2)), nextShow)
                    End If
                Else
                    ' Daily mode uses today's time if it is still ahead and today is a weekday,
                    ' otherwise the next weekday's. After a show, this is what moves shotime on.
                    If nextShow <= Now Then
                        nextShow = DateAdd(DateInterval.Day, 1, nextShow)
                    End If
                    If nextShow.DayOfWeek = DayOfWeek.Saturday Then
                        nextShow = DateAdd(DateInterval.Day, 1, nextShow)
                    End If
                    If nextShow.DayOfWeek = DayOfWeek.Sunday Then
                        nextShow = DateAdd(DateInterval.Day, 1, nextShow)
                    End If
                End If
                ' Logged only when the show time changes, so the repeated checks stay quiet.
                If nextShow <> shotime Then
                    WriteLog("ShowTime @ " + nextShow.ToString + vbCrLf)
                    shotime = nextShow
                End If
                Dim nextSpan As System.TimeSpan = nextShow.Subtract(Now)
                ' Far shows are approached in 15-minute (900000 ms) steps, and each step rereads
                ' the ini and recomputes. Within 15 minutes the timer is set for the exact
                ' remaining span and checkrun turns False, so the next tick runs the show; e.g. 10
                ' minutes ahead gives 600000 ms.
                If nextSpan.TotalMilliseconds > 900000 Then
                    checkrun = True
                    Timer1.Interval = 900000
                    Timer1.Enabled = True
                Else
                    checkrun = False
                    Timer1.Interval = nextSpan.TotalMilliseconds
                    Timer1.Enabled = True
                End If
            Catch ex As Exception
                ' Reached when the time fields are missing or do not convert. The timer stays off,
                ' since checkrun was cleared and nothing re-enables it.
                WriteLog("Essential values not found in MASSBackup.ini! Hibernating until manual wakeup." + vbCrLf)
                Exit Sub
            End Try
        Else
            ' Timer rang - do a Show
            startedat = Now
            WriteLog("ShowTime!")
            ' Rereads the ini, so rows and a tool path edited since scheduling take effect for
            ' this show.
            Dim iniRows() As String = ReadIni()
            ' Without its ini the service hibernates, as ReadIni has logged.
            If iniRows Is Nothing Then Exit Sub

            ' All backups run before any restore, each in ini order. A row with fewer than four
            ' fields, such as a blank line, is passed over.
            For Each row In iniRows
                Dim rowVals() As String = row.Split(";")
                ' Fields are alias, database name, the letter B or R, and the folder for the
                ' compressed files. The letter must match exactly, in upper case.
                If rowVals.GetUpperBound(0) > 2 AndAlso rowVals(2) = "B" Then
                    WriteLog("Performing Backup of " + rowVals(1))
                    WriteLog("     with alias " + rowVals(0))
                    WriteLog("     to " + rowVals(3))
                    DoBackup(rowVals(0), rowVals(1), rowVals(3))
                End If
            Next
            For Each row In iniRows
                Dim rowVals() As String = row.Split(";")
                If rowVals.GetUpperBound(0) > 2 AndAlso rowVals(2) = "R" Then
                    WriteLog("Performing Restore of " + rowVals(1))
                    WriteLog("     with alias " + rowVals(0))
                    WriteLog("     from " + rowVals(3))
                    DoRestore(rowVals(0), rowVals(1), rowVals(3))
                End If
            Next
            WriteLog("Finis." + vbCrLf)
            ' Scheduling resumes in 30 seconds. By then the show time has passed, so interval mode
            ' counts the next interval from that minute and daily mode moves to the next weekday.
            checkrun = True
            Timer1.Interval = 30000
            Timer1.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Keeps one level 0 and one level 1 compressed backup per database in the given folder, named
    ''' name_0.nbk.nbkz and name_1.nbk.nbkz. A missing level 0 is made first, then a missing level
    ''' 1. Once both exist, a level 1 larger than 6% of level 0 (compressed sizes) starts a fresh
    ''' pair with level 0; otherwise only level 1 is replaced. E.g. with a 100 MB level 0, a 7 MB
    ''' level 1 starts over and a 5 MB one is replaced.
    ''' </summary>
    Private Sub DoBackup(ByVal DBAlias As String, ByVal DBName As String, ByVal DBBackupLocation As String)
        Dim lev0 As String = DBBackupLocation + "\" + DBName + "_0.nbk"
        Dim lev1 As String = DBBackupLocation + "\" + DBName + "_1.nbk"
        Try
            If Not My.Computer.FileSystem.FileExists(lev0 + ".nbkz") Then
                BackupDB(0, DBAlias, lev0)
            ElseIf Not My.Computer.FileSystem.FileExists(lev1 + ".nbkz") Then
                BackupDB(1, DBAlias, lev1)
            ElseIf My.Computer.FileSystem.GetFileInfo(lev1 + ".nbkz").Length > My.Computer.FileSystem.GetFileInfo(lev0 + ".nbkz").Length * 0.06 Then
                My.Computer.FileSystem.DeleteFile(lev1 + ".nbkz")
                My.Computer.FileSystem.DeleteFile(lev0 + ".nbkz")
                BackupDB(0, DBAlias, lev0)
            Else
                My.Computer.FileSystem.DeleteFile(lev1 + ".nbkz")
                BackupDB(1, DBAlias, lev1)
            End If
        Catch ex As Exception
            WriteLog("     Failed during files check!")
            Exit Sub
        End Try
    End Sub

    Private Sub BackupDB(ByVal BCKLevel As Integer, ByVal DBAlias As String, ByVal Tofile As String)
        Dim backupProc As New Process()
        Dim error_message As String
        ' A VB array bound of 4096 gives 4097 bytes per read.
        Dim chunk(4096) As Byte
        Dim backupzip As GZipStream = Nothing
        Try
            WriteLog("     Level " + BCKLevel.ToString + " backup started")
            backupProc.StartInfo.FileName = backupExe
            ' The tool is given stdout as its target and its output is redirected, so the backup
            ' streams straight into the gzip file with no uncompressed copy on disk.
            backupProc.StartInfo.Arguments = "-U SYSDBA -P " + DBPass + " -B " + BCKLevel.ToString + " " + DBAlias + " stdout"
            backupProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            backupProc.StartInfo.UseShellExecute = False
            backupProc.StartInfo.RedirectStandardError = True
            backupProc.StartInfo.RedirectStandardOutput = True
            backupProc.Start()
            backupzip = New GZipStream(File.Create(Tofile + ".nbkz"), CompressionMode.Compress)
            Dim bwriter As New BinaryWriter(backupzip)
            Dim rByte As Integer
            ' Read returns 0 only at end of stream, once the tool closes its output.
            rByte = backupProc.StandardOutput.BaseStream.Read(chunk, 0, chunk.Length)
            While (rByte <> 0)
                bwriter.Write(chunk, 0, rByte)
                rByte = backupProc.StandardOutput.BaseStream.Read(chunk, 0, chunk.Length)
            End While
            backupProc.StandardOutput.Close()
            ' Closing the writer also closes the gzip stream and its file, which finishes the gzip
            ' data.
            bwriter.Close()
            bwriter.Dispose()
            backupzip.Close()
            backupzip.Dispose()
            ' Standard error is read only after exit, and the exit code alone decides success.
            backupProc.WaitForExit()
            error_message = backupProc.StandardError.ReadToEnd
            If backupProc.ExitCode = 0 Then
                WriteLog("     Success.")
            Else
                WriteLog("     Failed! " + error_message)
                ' The file holds no usable backup, and the next show would build on it.
                File.Delete(Tofile + ".nbkz")
            End If
        Catch ex As Exception
            WriteLog("     Failed during zip or backup ! " + ex.Message)
            ' The file is released and removed, as it holds no usable backup either.
            If backupzip IsNot Nothing Then
                Try
                    backupzip.Dispose()
                Catch
                End Try
                File.Delete(Tofile + ".nbkz")
            End If
            Exit Sub
        Finally
            ' Releases the process on every path, including the Exit Sub in the catch.
            backupProc.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Prepares the unpacked level 0 and optional level 1 files next to their zips and passes them,
    ''' quoted, to RestoreDB. An unpacked file is kept between shows and reused only while it is at
    ''' least as new as its zip. It is deleted when its zip is gone or newer, so a backup replaced
    ''' since the last restore is unpacked again.
    ''' </summary>
    Private Sub DoRestore(ByVal DBAlias As String, ByVal DBName As String, ByVal DBRestoreLocation As String)
        Dim from0 As String
        Dim lev0 As String = DBRestoreLocation + "\" + DBName + "_0.nbk"
        Dim lev0zip As String = DBRestoreLocation + "\" + DBName + "_0.nbk.nbkz"
        Dim lev1 As String = DBRestoreLocation + "\" + DBName + "_1.nbk"
        Dim lev1zip As String = DBRestoreLocation + "\" + DBName + "_1.nbk.nbkz"

        Try

            ' The file list for the tool starts with the quoted level 0 path; level 1 is appended
            ' only if it exists after unpacking.
            from0 = """" + DBRestoreLocation + "\" + DBName + "_0.nbk"""
            If Not My.Computer.FileSystem.FileExists(lev0zip) Then
                If My.Computer.FileSystem.FileExists(lev0) Then
                    WriteLog("     No level 0 zip file - Removing backup file")
                    My.Computer.FileSystem.DeleteFile(lev0)
                End If
            Else
                Dim lev0zinfo As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(lev0zip)
                If My.Computer.FileSystem.FileExists(lev0) Then
                    If My.Computer.FileSystem.GetFileInfo(lev0).LastWriteTime < lev0zinfo.LastWriteTime Then
                        WriteLog("     Level 0 backup file too old - Removing")
                        My.Computer.FileSystem.DeleteFile(lev0)
                    End If
                End If
            End If

            If Not My.Computer.FileSystem.FileExists(lev1zip) Then
                If My.Computer.FileSystem.FileExists(lev1) Then
                    WriteLog("     No level 1 zip file - Removing backup file")
                    My.Computer.FileSystem.DeleteFile(lev1)
                End If
            Else
                Dim lev1zinfo As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(lev1zip)
                If My.Computer.FileSystem.FileExists(lev1) Then
                    If My.Computer.FileSystem.GetFileInfo(lev1).LastWriteTime < lev1zinfo.LastWriteTime Then
                        WriteLog("     Level 1 backup file too old - Removing")
                        My.Computer.FileSystem.DeleteFile(lev1)
                    End If
                End If
            End If

            ' Unpacks only when no usable unpacked copy survived the checks above.
            If Not My.Computer.FileSystem.FileExists(lev0) Then
                If My.Computer.FileSystem.FileExists(lev0zip) Then
                    WriteLog("     Unzipping " + lev0zip)
                    Const CHUNK_SIZE As Integer = 4096
                    Dim stream As System.IO.FileStream
                    Dim zipstream As GZipStream
                    Dim breader As BinaryReader
                    Dim writestream As FileStream
                    Dim bwriter As BinaryWriter
                    Dim read As Integer
                    Dim chunk(CHUNK_SIZE) As Byte
                    stream = New System.IO.FileStream(lev0zip, FileMode.Open, FileAccess.Read)
                    zipstream = New GZipStream(stream, CompressionMode.Decompress)
                    breader = New BinaryReader(zipstream)
                    writestream = New FileStream(lev0, FileMode.Create, FileAccess.Write)
                    bwriter = New BinaryWriter(writestream)
                    Try
                        ' Reads through the reader's base stream, the gzip stream, so the copied
                        ' bytes are already decompressed; a corrupt zip throws here.
                        read = breader.BaseStream.Read(chunk, 0, chunk.Length)
                        While (read <> 0)
                            bwriter.Write(chunk, 0, read)
                            read = breader.BaseStream.Read(chunk, 0, chunk.Length)
                        End While
                    Catch
                        ' A partly unpacked file would be newer than its zip and reused next time.
                        breader.Close()
                        bwriter.Close()
                        My.Computer.FileSystem.DeleteFile(lev0)
                        ' Rethrown so the outer catch logs it and no restore is attempted.
                        Throw
                    End Try
                    ' Closing the reader and writer also closes the zip and output file streams.
                    breader.Close()
                    breader.Dispose()
                    bwriter.Close()
                    bwriter.Dispose()
                    breader = Nothing
                    bwriter = Nothing
                    Thread.Sleep(1000)
                End If
            End If

            If Not My.Computer.FileSystem.FileExists(lev1) Then
                If My.Computer.FileSystem.FileExists(lev1zip) Then
                    WriteLog("     Unzipping " + lev1zip)
                    Const CHUNK_SIZE As Integer = 4096
                    Dim stream As System.IO.FileStream
                    Dim zipstream As GZipStream
                    Dim breader As BinaryReader
                    Dim writestream As FileStream
                    Dim bwriter As BinaryWriter
                    Dim read As Integer
                    Dim chunk(CHUNK_SIZE) As Byte
                    stream = New System.IO.FileStream(lev1zip, FileMode.Open, FileAccess.Read)
                    zipstream = New GZipStream(stream, CompressionMode.Decompress)
                    breader = New BinaryReader(zipstream)
                    writestream = New FileStream(lev1, FileMode.Create, FileAccess.Write)
                    bwriter = New BinaryWriter(writestream)
                    Try
                        read = breader.BaseStream.Read(chunk, 0, chunk.Length)
                        While (read <> 0)
                            bwriter.Write(chunk, 0, read)
                            read = breader.BaseStream.Read(chunk, 0, chunk.Length)
                        End While
                    Catch
                        ' A partly unpacked file would be newer than its zip and reused next time.
                        breader.Close()
                        bwriter.Close()
                        My.Computer.FileSystem.DeleteFile(lev1)
                        Throw
                    End Try
                    breader.Close()
                    breader.Dispose()
                    bwriter.Close()
                    bwriter.Dispose()
                    breader = Nothing
                    bwriter = Nothing
                    Thread.Sleep(1000)
                End If
            End If

            ' A level 1 alone cannot be restored, so a missing level 0 ends the attempt before the
            ' database is touched.
            If Not My.Computer.FileSystem.FileExists(lev0) Then
                WriteLog("     Failed! Level 0 backup file not found")
                Exit Sub
            End If

            If My.Computer.FileSystem.FileExists(lev1) Then
                ' E.g. for folder D:\b and name db the argument becomes "D:\b\db_0.nbk"
                ' "D:\b\db_1.nbk".
                from0 = from0 + " """ + DBRestoreLocation + "\" + DBName + "_1.nbk"""
            End If
            RestoreDB(DBAlias, from0)
        Catch ex As Exception
            WriteLog("     Failed during files check! " + ex.Message)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Finds the database file for the alias, takes the database offline and moves its file aside
    ''' as a .sav copy, then runs the tool's restore. After a failed restore or any error,
    ''' RestoreAfterFailure tries to put the .sav file back and bring the database online. If the
    ''' shutdown itself fails, the database is only brought back online and the restore is left for
    ''' the next show.
    ''' </summary>
    Private Sub RestoreDB(ByVal DBAlias As String, ByVal FromFile As String)
        Dim currentDBPath As String = ""

        Try
            ' get database path from aliases.conf
            Dim aliasFile As StreamReader = File.OpenText(backupExe.Replace("\bin\nbackup.exe", "\aliases.conf"))
            Dim current As String
            Dim currentRowVals() As String
            While Not aliasFile.EndOfStream
                current = aliasFile.ReadLine
                ' Lines have the form alias = path, and lines starting with # are skipped. The
                ' alias match is case-sensitive after trimming, and a later matching line
                ' overrides an earlier one.
                If Not current.StartsWith("#") Then
                    currentRowVals = current.Split("=")
                    If currentRowVals(0).Trim = DBAlias Then
                        currentDBPath = currentRowVals(1).Trim()
                    End If
                End If
            End While
            aliasFile.Close()
            ' An unknown alias stops the restore before anything is shut down.
            If currentDBPath.Length = 0 Then
                WriteLog("     Failed! Database Path not found.")
                Exit Sub
            End If
            ' A .sav file left from an earlier run is removed so the rename below can take its
            ' name.
            If My.Computer.FileSystem.FileExists(currentDBPath.Replace(".fdb", ".sav")) Then
                My.Computer.FileSystem.DeleteFile(currentDBPath.Replace(".fdb", ".sav"))
            End If

            ' A database file that does not exist is restored directly, with no shutdown and no
            ' .sav copy.
            If My.Computer.FileSystem.FileExists(currentDBPath) Then
                WriteLog("     Shutting down the DB")
                Dim shutdownProc As New Process()
                Dim error_message As String
                ' The gfix tool is expected in the same folder as the backup tool.
                shutdownProc.StartInfo.FileName = backupExe.Replace("nbackup.exe", "gfix.exe")
                shutdownProc.StartInfo.Arguments = "-shut single -force 10 " + DBAlias + " -user SYSDBA -password " + DBPass
                shutdownProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                shutdownProc.StartInfo.UseShellExecute = False
                shutdownProc.StartInfo.RedirectStandardError = True
                shutdownProc.Start()
                error_message = shutdownProc.StandardError.ReadToEnd
                shutdownProc.WaitForExit()
                If (shutdownProc.ExitCode = 0) Then
                    WriteLog("     Shutdown OK")
                    Application.DoEvents()
                    ' Renames in place, db.fdb to db.sav, keeping the old database;
                    ' RestoreAfterFailure renames it back if the restore fails.
                    My.Computer.FileSystem.RenameFile(currentDBPath, My.Computer.FileSystem.GetName(currentDBPath).Replace(".fdb", ".sav"))
                Else
                    WriteLog("     Shutdown Failed! " + error_message)
                    Try
                        ' After a failed shutdown the database is set back online, and the restore
                        ' is given up for this show whatever that step returns.
                        shutdownProc.StartInfo.Arguments = "-online normal " + DBAlias + " -user SYSDBA -password " + DBPass
                        shutdownProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                        shutdownProc.StartInfo.UseShellExecute = False
                        shutdownProc.StartInfo.RedirectStandardError = True
                        shutdownProc.Start()
                        error_message = shutdownProc.StandardError.ReadToEnd
                        shutdownProc.WaitForExit()
                        If (shutdownProc.ExitCode = 0) Then
                            WriteLog("            Database restarted")
                        Else
                            WriteLog("            Database restart attempt Failed! " + error_message)
                        End If
                    Catch ex As Exception
                        WriteLog("         Database restart attempt Failed! " + ex.Message)
                    Finally
                        shutdownProc.Close()
                        shutdownProc.Dispose()
                        WriteLog("      Restore attempt aborted. Will retry during next schedule!")
                    End Try
                    Exit Sub
                End If
                shutdownProc.Close()
                shutdownProc.Dispose()
            End If
            WriteLog("     Restoring")
            Dim restoreProc As New Process()
            Dim error_message2 As String
            restoreProc.StartInfo.FileName = backupExe
            ' FromFile is the quoted level 0 path, followed by the level 1 path when one exists.
            restoreProc.StartInfo.Arguments = "-R " + DBAlias + " " + FromFile
            restoreProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            restoreProc.StartInfo.UseShellExecute = False
            restoreProc.StartInfo.RedirectStandardError = True
            restoreProc.Start()
            error_message2 = restoreProc.StandardError.ReadToEnd
            restoreProc.WaitForExit()
            If restoreProc.ExitCode = 0 Then
                WriteLog("     Success.")
                restoreProc.Close()
                restoreProc.Dispose()
            Else
                WriteLog("     Restore Failed! " + error_message2)
                restoreProc.Close()
                restoreProc.Dispose()
                ' A non-zero exit starts the same recovery as an exception.
                RestoreAfterFailure(DBAlias, currentDBPath)
            End If
        Catch ex As Exception
            WriteLog("     Failed during Lock, Unzip or Restore! " + ex.Message)
            ' currentDBPath may still be empty here if the alias file could not be read or parsed.
            ' The recovery then only logs its failed rename and goes on to the online step.
            RestoreAfterFailure(DBAlias, currentDBPath)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Recovers in up to three logged steps. It puts the .sav file back under the database name
    ''' when no database file exists, then sets the database online with gfix, and only if that
    ''' exits non-zero runs the backup tool with -F on the alias. A failed rename does not stop the
    ''' later steps.
    ''' </summary>
    Private Sub RestoreAfterFailure(ByVal DBAlias As String, ByVal currentDBPath As String)
        Dim restoreProc As Process
        Dim error_message As String
        WriteLog("     Recovery attempt after failure")
        Try
            ' A file created by the failed restore is left in place; the .sav copy goes back only
            ' when no database file exists.
            If My.Computer.FileSystem.FileExists(currentDBPath) = False Then
                My.Computer.FileSystem.RenameFile(currentDBPath.Replace(".fdb", ".sav"), My.Computer.FileSystem.GetName(currentDBPath))
                WriteLog("        Backed up DB restored")
            End If
        Catch ex As Exception
            WriteLog("        Backup DB restore Failed!")
        End Try

        restoreProc = New Process()
        Try

            restoreProc.StartInfo.FileName = backupExe.Replace("nbackup.exe", "gfix.exe")
            restoreProc.StartInfo.Arguments = "-online normal " + DBAlias + " -user SYSDBA -password " + DBPass
            restoreProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            restoreProc.StartInfo.UseShellExecute = False
            restoreProc.StartInfo.RedirectStandardError = True
            restoreProc.Start()
            error_message = restoreProc.StandardError.ReadToEnd
            restoreProc.WaitForExit()
            If (restoreProc.ExitCode = 0) Then
                restoreProc.Close()
                restoreProc.Dispose()
                WriteLog("        Database restarted")
            Else
                WriteLog("        Database restart attempt Failed! " + error_message)
                restoreProc.Close()
                restoreProc.Dispose()
                WriteLog("     Final Recovery attempt after second failure")
                restoreProc = New Process()
                Try
                    restoreProc.StartInfo.FileName = backupExe
                    restoreProc.StartInfo.Arguments = "-F " + DBAlias
                    restoreProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    restoreProc.StartInfo.UseShellExecute = False
                    restoreProc.StartInfo.RedirectStandardError = True
                    restoreProc.Start()
                    error_message = restoreProc.StandardError.ReadToEnd
                    restoreProc.WaitForExit()
                    If restoreProc.ExitCode = 0 Then
                        WriteLog("        Database restarted")
                    Else
                        WriteLog("        Final Database restart attempt Failed! " + error_message)
                    End If
                Catch ex As Exception
                    WriteLog("        Final Database restart attempt Failed! " + ex.Message)
                Finally
                    restoreProc.Close()
                    restoreProc.Dispose()
                End Try
            End If
        Catch ex As Exception
            WriteLog("     Database restart attempt Failed! " + ex.Message)
        End Try

    End Sub

    Private Function ReadIni() As String()
        ' Static keeps its value across calls, so the setup lines are logged only until the first
        ' successful read.
        Static firstcall As Boolean = True
        Dim backupReader As StreamReader = Nothing
        Dim returnArray() As String = Nothing
        Dim current As Integer

        If firstcall Then
            WriteLog("Reading setup values from MASSBackup.ini ...")
        End If
        If Not My.Computer.FileSystem.FileExists(iniFile) Then
            WriteLog("MASSBackup.ini not found! Hibernating till manual wakeup." + vbCrLf)
            Return Nothing
        End If
        Try
            backupReader = File.OpenText(iniFile)
            backupExe = backupReader.ReadLine
            If firstcall Then
                WriteLog("nBackup file @ " + backupExe)
            End If
            backupTime = backupReader.ReadLine.Split(":")

            Do While Not (backupReader.EndOfStream)
                Dim currentRow As String = backupReader.ReadLine
                If Not currentRow.StartsWith("#") Then
                    ' Grows the array by one per row, keeping the earlier rows.
                    ReDim Preserve returnArray(current)
                    returnArray(current) = currentRow
                    current = current + 1
                End If
            Loop
            firstcall = False
            Return returnArray
        Catch
            Return Nothing
        Finally
            If backupReader IsNot Nothing Then
                backupReader.Close()
            End If
        End Try

    End Function

    Private Function WriteLog(ByVal logMes As String) As Boolean
        ' The file is opened and closed for every message, so it is never held between writes. It is
        ' written in UTF-8 with no byte order mark, as the ini is.
        Using writetolog As StreamWriter = New StreamWriter(logFile, True)
            ' A message that is only a line break is written bare. Other messages get the local
            ' time and " :- " in front, and those ending in vbCrLf leave a blank line after them.
            If logMes = vbCrLf Then
                writetolog.WriteLine(logMes)
            Else
                writetolog.WriteLine(Now.ToString + " :- " + logMes)
            End If
            writetolog.Close()
        End Using
    End Function


End Class
