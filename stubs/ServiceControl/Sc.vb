' Stand-in for Windows' sc.exe, for the service control manager stand-in (see ServiceController.vb):
'   sc create NAME binPath= PATH    registers a service
'   sc start NAME                   starts it
Imports System.ServiceProcess

Module Sc

    Function Main(args As String()) As Integer
        Try
            If args.Length = 4 AndAlso args(0) = "create" AndAlso args(2) = "binPath=" Then
                ServiceController.Register(args(1), args(3))
            ElseIf args.Length = 2 AndAlso args(0) = "start" Then
                Call New ServiceController(args(1)).Start()
            Else
                Console.Error.WriteLine("usage: sc create NAME binPath= PATH | sc start NAME")
                Return 1
            End If
        Catch ex As InvalidOperationException
            Console.Error.WriteLine("[SC] " & args(0) & " " & args(1) & " FAILED: " & ex.Message)
            Return 1
        End Try
        Console.WriteLine("[SC] " & args(0) & " " & args(1) & " SUCCESS")
        Return 0
    End Function

End Module
