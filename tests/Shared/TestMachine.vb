' Test helpers shared by both test projects: the settings folder that both parts use, and a copy of
' stubs/firebird with an aliases.conf and real databases of its own.
Public Module Settings

    Public ReadOnly Folder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "/RenbeTix"
    Public ReadOnly IniFile As String = Folder & "/MASSBackup.ini"
    Public ReadOnly LogFile As String = Folder & "/MASSBackup.log"

    Public Sub WriteIni(ParamArray lines() As String)
        IO.File.WriteAllLines(IniFile, lines)
    End Sub

    Public Function ReadLog() As String
        Return If(IO.File.Exists(LogFile), IO.File.ReadAllText(LogFile), "")
    End Function

    ' Runs a program to its end and answers what it printed.
    Public Function Run(program As String, arguments As String, Optional input As String = "") As String
        Dim info As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(info)
            p.StandardInput.Write(input)
            p.StandardInput.Close()
            Dim errors As Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(program & " " & arguments & " failed: " & errors.Result)
            Return output
        End Using
    End Function

End Module

' A test starts as the window leaves a new machine, with the settings folder made and no log, and
' leaves no ini or log of its own behind.
Public MustInherit Class SettingsTest
    Implements IDisposable

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        IO.File.Delete(LogFile)
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(IniFile)
        IO.File.Delete(LogFile)
    End Sub

End Class

Public Class FirebirdCopy
    Implements IDisposable

    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "firebird-" & Guid.NewGuid().ToString("N"))

    ' The nbackup path as a user types it here: backslashes after the Firebird folder.
    Public ReadOnly Property NBackup As String
        Get
            Return Folder & "\bin\nbackup.exe"
        End Get
    End Property

    Public Sub New(ParamArray aliases() As String)
        Dim stubs As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until IO.Directory.Exists(IO.Path.Combine(stubs, "stubs/firebird"))
            stubs = IO.Path.GetDirectoryName(stubs.TrimEnd("/"c))
        Loop
        Run("cp", "-a """ & IO.Path.Combine(stubs, "stubs/firebird") & """ """ & Folder & """")
        ' A blank line after the comment, as in Firebird's own aliases.conf.
        IO.File.WriteAllLines(Folder & "/aliases.conf", {"# aliases of this copy", ""}.Concat(aliases.Select(Function(a) a & " = " & DatabasePath(a))))
    End Sub

    Public Function DatabasePath(dbAlias As String) As String
        Return Folder & "/" & dbAlias & ".fdb"
    End Function

    Public Sub CreateDatabase(dbAlias As String)
        Query(dbAlias, "create table t (i integer, s varchar(200)); insert into t values (1, 'first'); commit;", True)
    End Sub

    Public Function Query(dbAlias As String, sql As String, Optional create As Boolean = False) As String
        Dim db As String = "'" & DatabasePath(dbAlias) & "' user 'SYSDBA' password 'x'"
        Return Run("isql-fb", "-q", If(create, "create database " & db & ";", "connect " & db & ";") & sql & vbLf)
    End Function

    Public Function RowCount(dbAlias As String) As Integer
        Return CInt(Query(dbAlias, "set heading off; select count(*) from t;").Trim())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Folder, True)
    End Sub

End Class
