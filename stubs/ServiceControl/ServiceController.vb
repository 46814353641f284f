' Stand-in for the Windows service control manager, which Mono does not implement on Linux: the members
' of System.ServiceProcess.ServiceController that the scheduler window calls. As on Windows, a service is
' the registry key HKLM\SYSTEM\CurrentControlSet\Services\<name> with its ImagePath. Start runs the image
' (a .NET service exe under mono-service, any other program as it is) and keeps its process id in the key;
' Stop sends that process SIGTERM, so mono-service calls OnStop. Mono's registry keeps key names in lower
' case, so each key also holds the service's name as written, in its value ServiceName.
Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        ContinuePending = 5
        PausePending = 6
        Paused = 7
    End Enum

    Public Class TimeoutException
        Inherits System.Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ServiceController
        Implements IDisposable

        Friend Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services"
        Private Declare Function kill Lib "libc" (pid As Integer, sig As Integer) As Integer
        Private Const SIGTERM As Integer = 15

        Public Property ServiceName As String

        Public Sub New(name As String)
            ServiceName = name
        End Sub

        Public Shared Function GetServices() As ServiceController()
            Using services As RegistryKey = Registry.LocalMachine.CreateSubKey(ServicesKey)
                Return services.GetSubKeyNames().Select(Function(name) New ServiceController(services.OpenSubKey(name).GetValue("ServiceName", name).ToString())).ToArray()
            End Using
        End Function

        ' Creates the service, as sc create and an installer do, or sets the image of an existing one.
        Friend Shared Sub Register(name As String, imagePath As String)
            Using service As RegistryKey = Registry.LocalMachine.CreateSubKey(ServicesKey & "\" & name)
                service.SetValue("ServiceName", name)
                service.SetValue("ImagePath", imagePath)
                service.Flush()
            End Using
        End Sub

        Private Function OpenKey(writable As Boolean) As RegistryKey
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(ServicesKey & "\" & ServiceName, writable)
            If key Is Nothing Then Throw New InvalidOperationException("Service " & ServiceName & " was not found on computer '.'.")
            Return key
        End Function

        ' Running while the started process lives; StopPending from Stop until it has ended.
        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Using key As RegistryKey = OpenKey(False)
                    If Not IsAlive(CInt(key.GetValue("ProcessId", 0))) Then Return ServiceControllerStatus.Stopped
                    If CInt(key.GetValue("StopRequested", 0)) = 1 Then Return ServiceControllerStatus.StopPending
                    Return ServiceControllerStatus.Running
                End Using
            End Get
        End Property

        ' A process lives while /proc lists it in a state other than zombie.
        Private Shared Function IsAlive(pid As Integer) As Boolean
            Try
                Return pid > 0 AndAlso Not IO.File.ReadAllText("/proc/" & pid & "/stat").Split(")"c).Last().Trim().StartsWith("Z")
            Catch ex As IO.IOException
                Return False
            End Try
        End Function

        ' Status is read anew each time.
        Public Sub Refresh()
        End Sub

        Public Sub Start()
            If Status <> ServiceControllerStatus.Stopped Then Throw New InvalidOperationException("An instance of the service is already running.")
            Using key As RegistryKey = OpenKey(True)
                Dim image As String = key.GetValue("ImagePath").ToString()
                Dim programEnd As Integer = If(image.StartsWith(""""), image.IndexOf(""""c, 1) + 1, (image & " ").IndexOf(" "c))
                Dim program As String = image.Substring(0, programEnd).Trim(""""c)
                Dim info As New ProcessStartInfo(program, image.Substring(programEnd).Trim()) With {.UseShellExecute = False}
                Try
                    Reflection.AssemblyName.GetAssemblyName(program)
                    info.Arguments = "--no-daemon -l:""" & IO.Path.Combine(IO.Path.GetTempPath(), ServiceName & ".lock") & """ """ & program & """ " & info.Arguments
                    info.FileName = "mono-service"
                Catch ex As BadImageFormatException
                    ' Not a .NET assembly: the program runs as it is.
                End Try
                key.SetValue("ProcessId", Process.Start(info).Id)
                key.SetValue("StopRequested", 0)
                key.Flush()
            End Using
        End Sub

        Public Sub [Stop]()
            If Status <> ServiceControllerStatus.Running Then Throw New InvalidOperationException("The service " & ServiceName & " is not running.")
            Using key As RegistryKey = OpenKey(True)
                kill(CInt(key.GetValue("ProcessId")), SIGTERM)
                key.SetValue("StopRequested", 1)
                key.Flush()
            End Using
        End Sub

        Public Sub WaitForStatus(desiredStatus As ServiceControllerStatus, timeout As TimeSpan)
            Dim giveUp As Date = Now + timeout
            Do Until Status = desiredStatus
                If Now >= giveUp Then Throw New TimeoutException("Time out has expired and the operation has not been completed.")
                Threading.Thread.Sleep(200)
            Loop
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
