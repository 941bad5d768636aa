' Starts, stops and queries Windows services by name through WMI, binding a Win32_Service object
' from a path built from that name. Each public method builds the same path, wraps the object in a
' Using block and turns any exception into an enum value instead of letting it escape. Start and
' stop return parsed WMI return codes, while the state query maps the service's State text onto
' ServiceState.
Imports System
Imports System.Management


Public Class ServicesManager

    'enumerator of the error handling modes
    Public Enum OnError
        UserIsNotNotified = 0
        UserIsNotified = 1
        SystemRestartedLastGoodConfiguraion = 2
        SystemAttemptStartWithGoodConfiguration = 3
    End Enum

    'enumerator of the return codes
    Public Enum ReturnValue
        ''' <summary>
        ''' OtherError and ServiceNotFound are what the catch blocks below return; the other values
        ''' come from parsing the code WMI hands back.
        ''' </summary>
        OtherError = CInt(-1)
        Success = CInt(0)
        NotSupported = CInt(1)
        AccessDenied = CInt(2)
        DependentServicesRunning = CInt(3)
        InvalidServiceControl = CInt(4)
        ServiceCannotAcceptControl = CInt(5)
        ServiceNotActive = CInt(6)
        ServiceRequestTimeout = CInt(7)
        UnknownFailure = CInt(8)
        PathNotFound = CInt(9)
        ServiceAlreadyRunning = CInt(10)
        ServiceDatabaseLocked = CInt(11)
        ServiceDependencyDeleted = CInt(12)
        ServiceDependencyFailure = CInt(13)
        ServiceDisabled = CInt(14)
        ServiceLogonFailure = CInt(15)
        ServiceMarkedForDeletion = CInt(16)
        ServiceNoThread = CInt(17)
        StatusCircularDependency = CInt(18)
        StatusDuplicateName = CInt(19)
        StatusInvalidName = CInt(20)
        StatusInvalidParameter = CInt(21)
        StatusInvalidServiceAccount = CInt(22)
        StatusServiceExists = CInt(23)
        ServiceAlreadyPaused = CInt(24)
        ServiceNotFound = CInt(25)
    End Enum


    'enumerator for ServiceState
    Public Enum ServiceState
        ''' <summary>
        ''' GetServiceState maps WMI state text onto these values, with OtherError meaning the
        ''' lookup itself threw.
        ''' </summary>
        OtherError = CInt(-1)
        Running = CInt(0)
        Stopped = CInt(1)
        Paused = CInt(2)
        StartPending = CInt(3)
        StopPending = CInt(4)
        PausePending = CInt(5)
        ContinuePending = CInt(6)
    End Enum

    'enumerator for service types
    Public Enum ServiceType
        ''' <summary>
        ''' Each value is a distinct power of two.
        ''' </summary>
        KernelDriver = CInt(1)
        FileSystemDriver = CInt(2)
        Adapter = CInt(4)
        RecognizerDriver = CInt(8)
        OwnProcess = CInt(16)
        ShareProcess = CInt(32)
        Interactive = CInt(256)
    End Enum

    'enumerator for the valid start mode
    Public Enum StartMode
        Boot = CInt(0)
        System = CInt(1)
        Automatic = CInt(2)
        Manual = CInt(3)
        Disabled = CInt(4)
    End Enum

    Public Shared Function StartService(ByVal svcName As String) As ReturnValue
        ' The name goes between single quotes to key the path on Name, so "Spooler" gives
        ' Win32_Service.Name='Spooler'.
        Dim svcPath As String = String.Format("Win32_Service.Name='{0}'", svcName)
        Using objRequestedService As ManagementObject = New ManagementObject(New ManagementPath(svcPath))
            Try
                ' No input parameters are passed; the out-parameters carry a numeric ReturnValue.
                Dim outParams As ManagementBaseObject = objRequestedService.InvokeMethod("StartService", Nothing, Nothing)
                ' Enum.Parse accepts the numeric text, so "0" becomes Success and "5"
                ' ServiceCannotAcceptControl; a number with no named member still parses, to an
                ' unnamed value.
                Return CType(System.Enum.Parse(GetType(ReturnValue), outParams("ReturnValue").ToString()), ReturnValue)
            Catch ex As Exception
                ' Failures become return codes rather than exceptions; a message reading "not
                ' found" after lowercasing and trimming yields ServiceNotFound.
                Select Case (ex.Message.ToLower.Trim.Equals("not found") OrElse ex.GetHashCode() = 41149443)
                    Case True
                        Return ReturnValue.ServiceNotFound
                    Case Else
                        Return ReturnValue.OtherError
                End Select
            End Try
        End Using
    End Function

    Public Shared Function StopService(ByVal svcName As String) As ReturnValue
        Dim svcPath As String = String.Format("Win32_Service.Name='{0}'", svcName)
        Using objRequestedService As ManagementObject = New ManagementObject(New ManagementPath(svcPath))
            Try
                ' Same flow as StartService, invoking the WMI StopService method instead.
                Dim outParams As ManagementBaseObject = objRequestedService.InvokeMethod("StopService", Nothing, Nothing)
                Return CType(System.Enum.Parse(GetType(ReturnValue), outParams("ReturnValue").ToString()), ReturnValue)
            Catch ex As Exception
                ' Same mapping of exceptions to codes as in StartService.
                Select Case (ex.Message.ToLower.Trim.Equals("not found") OrElse ex.GetHashCode() = 41149443)
                    Case True
                        Return ReturnValue.ServiceNotFound
                    Case Else
                        Return ReturnValue.OtherError
                End Select
            End Try
        End Using
    End Function

    Public Shared Function GetServiceState(ByVal svcName As String) As ServiceState
        ' Stopped is the default, so state text matching no Case below is reported as Stopped.
        Dim ssReturnValue As ServiceState = ServiceState.Stopped
        Dim stateText As String = String.Empty
        Dim svcPath As String = String.Format("Win32_Service.Name='{0}'", svcName)
        Using objRequestedService As New ManagementObject(New ManagementPath(svcPath))
            Try
                ' Reading a property is when the object binds, so a missing service throws here,
                ' and a null Value throws on ToString; both land in the Catch.
                stateText = objRequestedService.Properties("State").Value.ToString().Trim()
                ' Matching is exact and case-sensitive, e.g. "Start Pending" maps to StartPending.
                Select Case stateText
                    Case "Running"
                        ssReturnValue = ServiceState.Running
                    Case "Stopped"
                        ssReturnValue = ServiceState.Stopped
                    Case "Paused"
                        ssReturnValue = ServiceState.Paused
                    Case "Start Pending"
                        ssReturnValue = ServiceState.StartPending
                    Case "Stop Pending"
                        ssReturnValue = ServiceState.StopPending
                    Case "Continue Pending"
                        ssReturnValue = ServiceState.ContinuePending
                    Case "Pause Pending"
                        ssReturnValue = ServiceState.PausePending
                End Select
            Catch ex As Exception
                ' Any exception gives OtherError, so callers never see WMI errors.
                Return ServiceState.OtherError
            End Try
        End Using
        ' Reached only when no exception occurred, carrying the mapped state or the Stopped
        ' default.
        Return ssReturnValue
    End Function

End Class
