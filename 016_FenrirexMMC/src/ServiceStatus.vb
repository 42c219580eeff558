Imports System.ServiceProcess

''' <summary>
''' Whether a Windows service runs. Mono does not implement ServiceController (it throws), so on this
''' platform a service whose status cannot be read counts as not running.
''' </summary>
Friend Module ServiceStatus

    Friend Function IsServiceRunning(serviceName As String) As Boolean
        Try
            Using service As New ServiceController(serviceName)
                Return service.Status = ServiceControllerStatus.Running
            End Using
        Catch ex As Exception When TypeOf ex Is NotImplementedException OrElse TypeOf ex Is InvalidOperationException
            Return False
        End Try
    End Function

End Module
