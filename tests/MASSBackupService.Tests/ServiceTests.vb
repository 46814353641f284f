<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' MASSBackupS as the service host drives it: OnStart, OnStop, OnShutdown and the ticks of its timer.
Public Class ServiceHost
    Inherits Global.MASSBackupService.MASSBackupS

    ''' <summary>
    ''' OnStart is protected in MASSBackupS, so this subclass exposes it. No arguments are passed,
    ''' as when the service starts without start parameters.
    ''' </summary>
    Public Sub Start()
        OnStart(New String() {})
    End Sub

    Public Sub StopService()
        OnStop()
    End Sub

    Public Sub Shutdown()
        OnShutdown()
    End Sub

    ''' <summary>
    ''' The Elapsed handler is non-public, so it is found by reflection and invoked with this
    ''' instance as sender and Nothing as event args. It runs synchronously on the caller's thread,
    ''' so whatever it logs or schedules is done before the next line runs.
    ''' </summary>
    Public Sub Tick()
        GetType(Global.MASSBackupService.MASSBackupS).GetMethod("Timer1_Elapsed", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Me, {Me, Nothing})
    End Sub

    Public ReadOnly Property TimerInterval As Double
        Get
            ' Reads the Interval of the non-public Timer1 property, in milliseconds. This is how
            ' far ahead the last tick armed the timer.
            Return CType(GetType(Global.MASSBackupService.MASSBackupS).GetProperty("Timer1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Me), Timers.Timer).Interval
        End Get
    End Property

    ' The tick of the show, as the timer rings at the time that the last check scheduled.
    Public Sub TickAtShowTime()
        ' Setting shotime to Now makes the tick find its planned moment already reached, without
        ' waiting out real minutes.
        GetType(Global.MASSBackupService.MASSBackupS).GetField("shotime", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(Me, Now)
        Tick()
    End Sub

    ' A service started with "N minutes after start" in the ini: the first tick schedules, the second is the show.
    Public Shared Sub RunShow()
        Dim service As New ServiceHost
        service.Start()
        service.Tick()
        service.Tick()
        ' The run ends with OnStop, so the stop line follows the show's lines in the log.
        service.StopService()
    End Sub

End Class

Public Class ServiceLifeTests
    Inherits SettingsTest

    <Fact>
    Public Sub StartStopAndShutdownAreLogged()
        Dim service As New ServiceHost
        service.Start()
        service.StopService()
        service.Shutdown()
        Dim log As String = ReadLog()
        ' The version in the started line varies, so it is matched as a pattern.
        Assert.Matches(" :- MASSBackup Service V.* started", log)
        Assert.Contains("MASSBackup Service stopped by control module", log)
        Assert.Contains("System ShutDown!", log)
        ' A new log begins with its first line, not with a byte order mark.
        Assert.NotEqual(&HEF, File.ReadAllBytes(LogFile)(0))
    End Sub

    <Fact>
    Public Sub LogIsRotatedOnlyPast512000Bytes()
        ' Year, month and day are joined without padding, as the service names its rotated log.
        ' The file is deleted first so one left by an earlier run cannot satisfy the checks.
        Dim rotated As String = Folder & "/MASSBackup_" & Now.Year & Now.Month & Now.Day & ".log"
        File.Delete(rotated)
        ' Exactly 512000 bytes is the boundary: a start on a log of that size must leave it where
        ' it is.
        File.WriteAllText(LogFile, New String("x"c, 512000))
        Call New ServiceHost().Start()
        Assert.False(File.Exists(rotated))

        ' One byte more moves the whole old log to the dated file, so its length is 512001. The
        ' new log then holds the started line and none of the x's.
        File.WriteAllText(LogFile, New String("x"c, 512001))
        Call New ServiceHost().Start()
        Assert.Equal(512001, New FileInfo(rotated).Length)
        Assert.Contains("started", ReadLog())
        Assert.DoesNotContain("x", ReadLog())
        File.Delete(rotated)
    End Sub

End Class

Public Class SchedulingTests
    Inherits SettingsTest

    ''' <summary>
    ''' One tick after the start plans the show. Single fails unless exactly one ShowTime line was
    ''' logged.
    ''' </summary>
    Private Shared Function ScheduledShow(service As ServiceHost) As Date
        service.Start()
        service.Tick()
        service.StopService()
        Return LoggedShows().Single()
    End Function

    Private Shared Function LoggedShows() As Date()
        ' Splitting on both CRLF and LF finds the lines whichever ending the log uses. 11 is the
        ' length of "ShowTime @ ", so Date.Parse gets only the time after it.
        Dim lines = ReadLog().Split({vbCrLf, vbLf}, StringSplitOptions.None).Where(Function(l) l.Contains("ShowTime @ "))
        Return lines.Select(Function(l) Date.Parse(l.Substring(l.IndexOf("ShowTime @ ") + 11))).ToArray()
    End Function

    Private Shared Function MinutesAfter(minutes As Integer, ParamArray times() As Date) As IEnumerable(Of Date)
        ' Each time is cut to its whole minute before adding. For example, 10:04:59 and 10:05:00
        ' with 5 give 10:09 and 10:10, the two shows a start between those readings can produce.
        Return times.Select(Function(t) New Date(t.Year, t.Month, t.Day, t.Hour, t.Minute, 0).AddMinutes(minutes))
    End Function

    <Fact>
    Public Sub MinutesAfterStartCountFromTheWholeMinute()
        WriteIni("/fb\bin\nbackup.exe", "0:0:5", "cust;cust;B;/backups")
        Dim service As New ServiceHost
        ' Now is read before and after the start, since the minute may roll over in between. The
        ' show must match one of the two.
        Dim before As Date = Now
        Dim show As Date = ScheduledShow(service)
        Dim after As Date = Now
        Assert.Contains(show, MinutesAfter(5, before, after))
        ' Under 15 minutes away, the timer is armed for the show itself.
        Assert.InRange(service.TimerInterval, 200000, 300000)
    End Sub

    <Fact>
    Public Sub MinutesAfterStartHoldAtEachCheckAndCountAgainAfterEachShow()
        ' A show 20 minutes after start is over 15 minutes away. The second tick is then only a
        ' check and must keep the planned time rather than log a new one.
        WriteIni("/fb\bin\nbackup.exe", "0:0:20", "cust;cust;B;/backups")
        Dim service As New ServiceHost
        service.Start()
        service.Tick()
        service.Tick()
        service.StopService()
        Assert.Single(LoggedShows())

        ' At five minutes, TickAtShowTime runs the show. The tick after it counts five minutes
        ' again from that moment, which the readings before and after bracket.
        WriteIni("/fb\bin\nbackup.exe", "0:0:5", "cust;cust;B;/backups")
        service = New ServiceHost
        service.Start()
        service.Tick()
        service.TickAtShowTime()
        Dim before As Date = Now
        service.Tick()
        Dim after As Date = Now
        service.StopService()
        Assert.Contains("Finis.", ReadLog())
        Assert.Contains(LoggedShows().Last(), MinutesAfter(5, before, after))
    End Sub

    <Fact>
    Public Sub TimeOfDayShowsFallOnTheNextWeekday()
        ' Half an hour ago has passed for today, so the show must fall on a later day at that same
        ' hour and minute.
        Dim target As Date = Now.AddMinutes(-30)
        WriteIni("/fb\bin\nbackup.exe", target.Hour & ":" & target.Minute & ":0", "cust;cust;B;/backups")
        Dim service As New ServiceHost
        Dim show As Date = ScheduledShow(service)
        Assert.True(show > Now)
        Assert.Equal(target.Hour & ":" & target.Minute, show.Hour & ":" & show.Minute)
        Assert.DoesNotContain(show.DayOfWeek, {DayOfWeek.Saturday, DayOfWeek.Sunday})
        ' 3.1 days allows a Friday whose next weekday is Monday.
        Assert.True(show < Now.AddDays(3.1))
        ' Further than 15 minutes away: the service checks again every 15 minutes.
        Assert.Equal(900000, service.TimerInterval)
    End Sub

    <Fact>
    Public Sub MissingIniOrValuesHibernate()
        ' With the ini gone, the first tick hibernates.
        File.Delete(IniFile)
        Dim service As New ServiceHost
        service.Start()
        service.Tick()
        Assert.Contains("MASSBackup.ini not found! Hibernating till manual wakeup.", ReadLog())

        ' "nine:thirty" does not parse as a time, so the essential values are missing and no show
        ' is planned.
        WriteIni("/fb\bin\nbackup.exe", "nine:thirty", "cust;cust;B;/backups")
        service = New ServiceHost
        service.Start()
        service.Tick()
        Assert.Contains("Essential values not found in MASSBackup.ini! Hibernating until manual wakeup.", ReadLog())
        Assert.DoesNotContain("ShowTime @", ReadLog())
    End Sub

    <Fact>
    Public Sub AShowPassesOverShortRowsAndHibernatesWhenItsIniIsGone()
        ' One task row is empty and the other has only two fields. The show has no full task to
        ' run, yet it still reaches Finis.
        WriteIni("/fb\bin\nbackup.exe", "0:0:5", "", "cust;cust")
        Dim service As New ServiceHost
        service.Start()
        service.Tick()
        service.Tick()
        service.StopService()
        Assert.Contains("Finis.", ReadLog())
        Assert.Equal(30000, service.TimerInterval)

        service = New ServiceHost
        service.Start()
        service.Tick()
        ' The tick after planning is the show, so deleting the ini between them makes the show
        ' find it gone.
        File.Delete(IniFile)
        service.Tick()
        service.StopService()
        Assert.Contains("MASSBackup.ini not found! Hibernating till manual wakeup.", ReadLog())
    End Sub

End Class

Public Class ShowTests
    Inherits SettingsTest

    Private ReadOnly firebird As New FirebirdCopy("cust")
    ''' <summary>
    ''' Backups are written to a folder inside the Firebird copy's folder.
    ''' </summary>
    Private ReadOnly backups As String = firebird.Folder & "/backups"

    Public Sub New()
        Directory.CreateDirectory(backups)
        ' Each test starts with an empty backup folder and a cust database.
        firebird.CreateDatabase("cust")
    End Sub

    Public Overrides Sub Dispose()
        firebird.Dispose()
        MyBase.Dispose()
    End Sub

    Private Sub RunShow(task As String)
        ' The row holds cust twice, then the task letter (B to back up, R to restore), then the
        ' backup folder. With 0:0:2, RunShow's second tick is the show.
        WriteIni(firebird.NBackup, "0:0:2", "cust;cust;" & task & ";" & backups)
        ServiceHost.RunShow()
    End Sub

    <Fact>
    Public Sub BackupShowsWriteLevelZeroThenLevelOneThenANewLevelZeroPastSixPercent()
        Dim level0 As String = backups & "/cust_0.nbk.nbkz", level1 As String = backups & "/cust_1.nbk.nbkz"
        RunShow("B")
        Assert.True(File.Exists(level0))
        Assert.False(File.Exists(level1))
        Dim firstFull As Date = File.GetLastWriteTime(level0)

        RunShow("B")
        Assert.True(File.Exists(level1))
        ' A level 1 taken right after its level 0 holds little change. It must not be empty, yet
        ' must stay within 6% of the level 0.
        Assert.InRange(New FileInfo(level1).Length, 1, New FileInfo(level0).Length * 0.06)

        ' A level 1 past 6% of level 0 is replaced by a new level 0 at the next show.
        firebird.Query("cust", "insert into t select 2, cast(gen_uuid() as varchar(40)) || lpad('', 150, cast(gen_uuid() as varchar(40))) from rdb$types; commit;")
        ' Many long rows are inserted, one per row of rdb$types, so this level 1 grows past 6%.
        ' The next show must then write a fresh level 0 and drop the level 1.
        RunShow("B")
        Assert.True(New FileInfo(level1).Length > New FileInfo(level0).Length * 0.06)
        RunShow("B")
        Assert.False(File.Exists(level1))
        Assert.True(File.GetLastWriteTime(level0) > firstFull)
        Assert.DoesNotContain("Failed", ReadLog())
    End Sub

    <Fact>
    Public Sub AFailedBackupLeavesNoFileForTheNextShowToBuildOn()
        ' With the database file gone, nbackup cannot read it and the backup fails.
        File.Delete(firebird.DatabasePath("cust"))
        RunShow("B")
        Assert.Contains("     Failed! ", ReadLog())
        ' No level 0 may remain for a later level 1 to build on.
        Assert.False(File.Exists(backups & "/cust_0.nbk.nbkz"))
    End Sub

    <Fact>
    Public Sub RestoreShowBringsTheBackupBackAndKeepsTheOldDatabase()
        ' Two shows leave a level 0 and a level 1. The row inserted after them must be gone once
        ' the backup is restored.
        RunShow("B")
        RunShow("B")
        firebird.Query("cust", "insert into t values (2, 'after the backup'); commit;")
        Assert.Equal(2, firebird.RowCount("cust"))

        RunShow("R")
        Assert.Equal(1, firebird.RowCount("cust"))
        ' The database as it was before the restore is kept beside it as cust.sav.
        Assert.True(File.Exists(firebird.Folder & "/cust.sav"))
        Assert.Contains("Shutdown OK", ReadLog())
        Assert.DoesNotContain("Failed", ReadLog())
    End Sub

    <Fact>
    Public Sub FailedRestoreBringsTheSavedDatabaseBack()
        ' A level 0 file that gunzips to no backup at all.
        Using zip As New IO.Compression.GZipStream(File.Create(backups & "/cust_0.nbk.nbkz"), IO.Compression.CompressionMode.Compress)
            ' 65536 zero bytes make a valid gzip file. The failure therefore comes from nbackup's
            ' restore, not from unzipping.
            zip.Write(New Byte(65535) {}, 0, 65536)
        End Using
        RunShow("R")
        Assert.Contains("Restore Failed!", ReadLog())
        Assert.Contains("Backed up DB restored", ReadLog())
        ' After the failed restore, cust.sav is moved back in place, so it no longer exists and
        ' the database keeps its one row.
        Assert.False(File.Exists(firebird.Folder & "/cust.sav"))
        Assert.Equal(1, firebird.RowCount("cust"))
    End Sub

End Class
