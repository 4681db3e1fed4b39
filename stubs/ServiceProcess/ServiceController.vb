' Stand-in for the Windows service control manager, which Mono does not implement on Linux, and
' for the two SQL Server services that UploadDatabases stops and starts. AutoUpdate is built on
' it in place of the framework's System.ServiceProcess when it is not built on Windows.
Namespace System.ServiceProcess
    Public Enum ServiceControllerStatus
        Stopped = 1
        StopPending = 3
        Running = 4
    End Enum

    ' Each service starts Running, or Stopped if STANDIN_STOPPED_SERVICES names it; Stop and Start
    ' change its state and print a line. As on Windows, Status keeps the state it first read until
    ' Refresh.
    Public Class ServiceController
        Private Shared ReadOnly States As New Dictionary(Of String, ServiceControllerStatus)
        Private ReadOnly ServiceName As String
        Private Read As ServiceControllerStatus?

        Public Sub New(name As String)
            ServiceName = name
            If Not States.ContainsKey(name) Then
                Dim stopped = (" " & Environ("STANDIN_STOPPED_SERVICES") & " ").Contains(" " & name & " ")
                States(name) = If(stopped, ServiceControllerStatus.Stopped, ServiceControllerStatus.Running)
            End If
        End Sub

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                If Read Is Nothing Then Read = States(ServiceName)
                Return Read
            End Get
        End Property

        Public Sub Refresh()
            Read = Nothing
        End Sub

        Public Sub [Stop]()
            States(ServiceName) = ServiceControllerStatus.Stopped
            Console.WriteLine("Service " & ServiceName & " stopped")
        End Sub

        Public Sub Start()
            States(ServiceName) = ServiceControllerStatus.Running
            Console.WriteLine("Service " & ServiceName & " started")
        End Sub
    End Class
End Namespace
