' Queries and changes Windows service configuration and state. Start mode is read and written
' through WMI Win32_Service queries built with EscapeWqlString. Starting, stopping and status
' checks go through ServiceController. The name-based overloads create a controller and take the
' machine name from ActiveDirectoryTools.GetComputerNetBiosName when none is given. They then
' delegate to the controller overloads, which check the current state before acting and wrap
' failures in exceptions naming the service and machine.
Imports Microsoft.VisualBasic
Imports System
Imports System.Linq
Imports System.ServiceProcess
Imports System.Threading
Imports System.Management

Public Class Services

	''' <summary>
	''' Mirrors the WMI StartMode strings, with Unknown for any value GetServiceStartMode does not
	''' recognise; only Automatic, Manual and Disabled can be written back by SetServiceStartMode.
	''' </summary>
	Public Enum ServiceStartupStatus
		Boot
		System
		Automatic
		Manual
		Disabled
		Unknown
	End Enum

	''' <summary>
	''' Prepares a value for a single-quoted WQL literal: null becomes empty, and backslashes are
	''' doubled before quotes are escaped so the backslash added for a quote is not doubled too;
	''' a'b\c becomes a\'b\\c.
	''' </summary>
	Private Shared Function EscapeWqlString(ByVal value As String) As String
		Return If(value, String.Empty).Replace("\", "\\").Replace("'", "\'")
	End Function

	''' <summary>
	''' Throws when the query cannot be created or no service matches; a matching service whose mode
	''' is none of the five listed strings yields Unknown.
	''' </summary>
	Public Shared Function GetServiceStartMode(ByVal ServiceName As String) As ServiceStartupStatus
		Dim Searcher As System.Management.ManagementObjectSearcher

		Try
			Searcher = New System.Management.ManagementObjectSearcher(String.Format("Select * from Win32_Service where Name = '{0}'", EscapeWqlString(ServiceName)))
		Catch ex As Exception
			Throw New Exception("Unable to query local services.", ex)
		End Try

		Dim ServiceList As ManagementObjectCollection = Searcher.Get()

		If ServiceList.Count = 0 Then
			ServiceList.Dispose()
			Searcher.Dispose()
			Throw New ApplicationException(String.Format("The {0} service was not found on the system.", ServiceName))
		End If

		Try
			For Each Ele As Management.ManagementObject In ServiceList
				' Both names are upper-cased, so a difference only in case still counts as a
				' match.
				If Ele("Name").ToString().ToUpper = ServiceName.ToUpper Then
					Select Case Ele("StartMode")
						Case "Boot"
							Return ServiceStartupStatus.Boot
						Case "System"
							Return ServiceStartupStatus.System
						Case "Auto"
							Return ServiceStartupStatus.Automatic
						Case "Manual"
							Return ServiceStartupStatus.Manual
						Case "Disabled"
							Return ServiceStartupStatus.Disabled
					End Select
				End If
			Next
		Catch ex As Exception
			Throw New Exception("Unable to access properties of the service """ & ServiceName & """.", ex)
		Finally
			' Returns inside the loop still pass through this Finally, so the collection and
			' searcher are disposed on every path out of the Try.
			If Not ServiceList Is Nothing Then ServiceList.Dispose()
			If Not Searcher Is Nothing Then Searcher.Dispose()
		End Try

		Return ServiceStartupStatus.Unknown
	End Function

	''' <summary>
	''' Acts on the first matching service only; Boot, System and Unknown are rejected with an
	''' exception, and if no service matches the method returns without change or error.
	''' </summary>
	Public Shared Sub SetServiceStartMode(ByVal ServiceName As String, ByVal StartMode As ServiceStartupStatus)
		Dim Searcher As System.Management.ManagementObjectSearcher
		Dim Params As Management.ManagementBaseObject
		Dim ServiceList As ManagementObjectCollection
		Dim ExitCode As Integer

		Try
			Searcher = New ManagementObjectSearcher("Select * from Win32_Service where Name = '" & EscapeWqlString(ServiceName) & "'")
		Catch ex As Exception
			Throw New Exception("Unable to query local services.", ex)
		End Try

		Try
			ServiceList = Searcher.Get()

			For Each Ele As System.Management.ManagementObject In ServiceList

				If Ele("Name").ToString.ToUpper = ServiceName.ToUpper Then

					Params = Ele.GetMethodParameters("ChangeStartMode")

					Select Case StartMode
						Case ServiceStartupStatus.Automatic
							Params("StartMode") = "Automatic"
						Case ServiceStartupStatus.Disabled
							Params("StartMode") = "Disabled"
						Case ServiceStartupStatus.Manual
							Params("StartMode") = "Manual"
						Case Else
							Throw New Exception("Invalid startup type provided: " & StartMode)
					End Select

					' A returnValue of 0 means success and ends the loop; any other code is put
					' into the exception message.
					ExitCode = Convert.ToInt32(Ele.InvokeMethod("ChangeStartMode", Params, Nothing).Item("returnValue"))

					If ExitCode = 0 Then
						Exit For
					Else
						Throw New Exception("Unable to change service start mode for services """ & ServiceName & """ Result code: " & ExitCode & ".")
					End If
				End If
			Next
		Finally
			If Not ServiceList Is Nothing Then ServiceList.Dispose()
			If Not Searcher Is Nothing Then Searcher.Dispose()
		End Try

		ServiceList = Nothing
		Searcher = Nothing
	End Sub

	''' <summary>
	''' The controller is disposed when the call ends, even when the stop throws.
	''' </summary>
	Public Shared Sub StopService(ByVal ServiceName As String, Optional ByVal ComputerName As String = "")
		If ComputerName = String.Empty Then
			ComputerName = ActiveDirectoryTools.GetComputerNetBiosName()
		End If

		Using controller = New ServiceController(ServiceName, ComputerName)
			StopService(controller, TimeSpan.Zero)
		End Using
	End Sub

	Public Shared Sub StopService(ByVal ServiceName As String, ByVal Timeout As TimeSpan, Optional ByVal ComputerName As String = "")
		If ComputerName = String.Empty Then
			ComputerName = ActiveDirectoryTools.GetComputerNetBiosName()
		End If

		Using controller = New ServiceController(ServiceName, ComputerName)
			StopService(controller, Timeout)
		End Using
	End Sub

	''' <summary>
	''' Only a Running service that reports CanStop is stopped; a service already stopped or in a
	''' pending state throws at once instead of being skipped.
	''' </summary>
	Public Shared Sub StopService(ByVal Service As ServiceController, ByVal Timeout As TimeSpan)
		If Service.Status = ServiceControllerStatus.Running Then
			If Service.CanStop Then
				Try
					Service.Stop()
					' Timeout = Nothing compares against the default TimeSpan, which is zero, so a
					' zero timeout waits without limit; a bounded wait that expires throws, and
					' that error is rethrown below with only its message.
					If Timeout = Nothing Then
						Service.WaitForStatus(ServiceControllerStatus.Stopped)
					Else
						Service.WaitForStatus(ServiceControllerStatus.Stopped, Timeout)
					End If
				Catch ex As Exception
					Throw New Exception("An error occurred stopping the """ & Service.ServiceName & """ service on """ & Service.MachineName & """: " & ex.Message)
				End Try
			Else
				Throw New Exception("The """ & Service.ServiceName & """ service on """ & Service.MachineName & """ currently can not be stopped.")
			End If
		Else
			Throw New Exception("The """ & Service.ServiceName & """ service on """ & Service.MachineName & """ is currently not running and thus can not be stopped.")
		End If
	End Sub

	Public Shared Sub StartService(ByVal ServiceName As String, Optional ByVal ComputerName As String = "")
		If ComputerName = String.Empty Then
			ComputerName = ActiveDirectoryTools.GetComputerNetBiosName()
		End If

		Using controller = New ServiceController(ServiceName, ComputerName)
			StartService(controller, TimeSpan.Zero)
		End Using
	End Sub

	Public Shared Sub StartService(ByVal ServiceName As String, ByVal Timeout As TimeSpan, Optional ByVal ComputerName As String = "")
		If ComputerName = String.Empty Then
			ComputerName = ActiveDirectoryTools.GetComputerNetBiosName()
		End If

		Using controller = New ServiceController(ServiceName, ComputerName)
			StartService(controller, Timeout)
		End Using
	End Sub

	Public Shared Sub StartService(ByVal Service As ServiceController, ByVal Timeout As TimeSpan)
		If Service.Status = ServiceControllerStatus.Stopped Then
			' Only Automatic and Manual start types are started here; Disabled, Boot and System
			' services get the can not be started error even when stopped.
			If ((Service.StartType = ServiceStartMode.Automatic) Or (Service.StartType = ServiceStartMode.Manual)) Then
				Try
					Service.Start()
					If Timeout = Nothing Then
						Service.WaitForStatus(ServiceControllerStatus.Running)
					Else
						Service.WaitForStatus(ServiceControllerStatus.Running, Timeout)
					End If
				Catch ex As Exception
					Throw New Exception("An error occurred starting the """ & Service.ServiceName & """ service on """ & Service.MachineName & """: " & ex.Message)
				End Try
			Else
				Throw New Exception("The """ & Service.ServiceName & """ service on """ & Service.MachineName & """ currently can not be started.")
			End If
		Else
			' The current status, such as StartPending, is included so the caller can tell why the
			' start was refused.
			Throw New Exception("The """ & Service.ServiceName & """ service on """ & Service.MachineName & """ is currently " & Service.Status.ToString() & " and thus can not be started.")
		End If
	End Sub

	''' <summary>
	''' The status is read once from a fresh controller that is then disposed, so the value is a
	''' snapshot that can change right after the call.
	''' </summary>
	Public Shared Function GetServiceStatus(ByVal ServiceName As String, Optional ByVal ComputerName As String = "") As ServiceControllerStatus
		If ComputerName = String.Empty Then
			ComputerName = ActiveDirectoryTools.GetComputerNetBiosName()
		End If

		Using cvarServiceController = New ServiceController(ServiceName, ComputerName)
			Return cvarServiceController.Status
		End Using
	End Function
End Class
