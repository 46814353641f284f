' Stand-in for Windows' System.Configuration.Install.ManagedInstallerClass, which Mono does not implement
' on Linux. InstallHelper registers each ServiceInstaller of the assembly's RunInstaller(True) classes as
' a service key of the service control manager stand-in (see ServiceController.vb); "/u" removes them.
Imports System.ServiceProcess

Namespace System.Configuration.Install

    Public Class ManagedInstallerClass

        Public Shared Sub InstallHelper(args As String())
            Dim uninstall As Boolean = args.Contains("/u")
            Dim exe As Reflection.Assembly = Reflection.Assembly.LoadFrom(args.Last())
            For Each installerType As Type In exe.GetTypes()
                Dim marks() As Object = installerType.GetCustomAttributes(GetType(ComponentModel.RunInstallerAttribute), False)
                If marks.Length = 0 OrElse Not CType(marks(0), ComponentModel.RunInstallerAttribute).RunInstaller Then Continue For
                For Each part As Object In Activator.CreateInstance(installerType).Installers
                    If part.GetType().Name <> "ServiceInstaller" Then Continue For
                    If uninstall Then
                        Registry.LocalMachine.DeleteSubKeyTree(ServiceController.ServicesKey & "\" & part.ServiceName, False)
                    Else
                        ServiceController.Register(part.ServiceName, """" & exe.Location & """")
                    End If
                Next
            Next
        End Sub

    End Class

End Namespace
