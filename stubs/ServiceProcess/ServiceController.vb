' Stand-in for the Windows service control manager, which Mono does not implement on Linux, and
' for the two SQL Server services that UploadDatabases stops and starts. AutoUpdate is built on
' it in place of the framework's System.ServiceProcess when it is not built on Windows.
Namespace System.ServiceProcess
    Public Enum ServiceControllerStatus
        Stopped = 1
        StopPending = 3
        Running = 4
    End Enum

    ' Each service starts Running; Stop and Start change its status and print a line.
    Public Class ServiceController
        Private ReadOnly ServiceName As String
        Public Status As ServiceControllerStatus = ServiceControllerStatus.Running

        Public Sub New(name As String)
            ServiceName = name
        End Sub

        Public Sub [Stop]()
            Status = ServiceControllerStatus.Stopped
            Console.WriteLine("Service " & ServiceName & " stopped")
        End Sub

        Public Sub Start()
            Status = ServiceControllerStatus.Running
            Console.WriteLine("Service " & ServiceName & " started")
        End Sub
    End Class
End Namespace
