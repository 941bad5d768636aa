' Each test writes its own table of services and points SERVICES_TABLE at it; xunit runs the
' tests of one class one at a time, so no two share the variable at once.
Public Class ServicesManagerTests
    Implements IDisposable

    ''' <summary>
    ''' GetTempFileName creates an empty file, so each test must write its rows before calling
    ''' ServicesManager.
    ''' </summary>
    Private ReadOnly table As String = Path.GetTempFileName()

    Public Sub New()
        ' Set in the constructor because xunit builds a new instance for each test, so every test
        ' reads only the file made for it.
        Environment.SetEnvironmentVariable("SERVICES_TABLE", table)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clearing the variable makes the stub fall back to services.csv beside its assembly for
        ' any code run after these tests.
        Environment.SetEnvironmentVariable("SERVICES_TABLE", Nothing)
        File.Delete(table)
    End Sub

    <Fact>
    Public Sub StartServiceStartsAStoppedService()
        File.WriteAllLines(table, {"Spooler,Stopped,Manual"})
        Assert.Equal(ServicesManager.ReturnValue.Success, ServicesManager.StartService("Spooler"))
        ' The state is read back from the file, so this checks that StartService wrote Running
        ' into the table.
        Assert.Equal(ServicesManager.ServiceState.Running, ServicesManager.GetServiceState("Spooler"))
    End Sub

    <Fact>
    Public Sub StartServiceRefusesARunningOrDisabledService()
        File.WriteAllLines(table, {"W32Time,Running,Auto", "RemoteRegistry,Stopped,Disabled"})
        Assert.Equal(ServicesManager.ReturnValue.ServiceAlreadyRunning, ServicesManager.StartService("W32Time"))
        ' RemoteRegistry is Stopped, so ServiceDisabled shows that the stub checks StartMode
        ' before State.
        Assert.Equal(ServicesManager.ReturnValue.ServiceDisabled, ServicesManager.StartService("RemoteRegistry"))
    End Sub

    <Fact>
    Public Sub StopServiceStopsARunningServiceOnce()
        File.WriteAllLines(table, {"W32Time,Running,Auto"})
        Assert.Equal(ServicesManager.ReturnValue.Success, ServicesManager.StopService("W32Time"))
        Assert.Equal(ServicesManager.ServiceState.Stopped, ServicesManager.GetServiceState("W32Time"))
        ' The second stop finds the row already Stopped, so the stub returns its failure code for
        ' that case instead of rewriting the file.
        Assert.Equal(ServicesManager.ReturnValue.ServiceCannotAcceptControl, ServicesManager.StopService("W32Time"))
    End Sub

    <Theory>
    <InlineData("Paused", ServicesManager.ServiceState.Paused)>
    <InlineData("Start Pending", ServicesManager.ServiceState.StartPending)>
    <InlineData("Unknown", ServicesManager.ServiceState.Stopped)>
    <InlineData("", ServicesManager.ServiceState.OtherError)>
    Public Sub GetServiceStateMapsTheStateText(state As String, expected As ServicesManager.ServiceState)
        ' An empty state column becomes Nothing in the stub, which ServicesManager reports as
        ' OtherError; the Unknown row shows that unknown text is reported as Stopped.
        File.WriteAllLines(table, {"Spooler," & state & ",Manual"})
        Assert.Equal(expected, ServicesManager.GetServiceState("Spooler"))
    End Sub

    <Fact>
    Public Sub AServiceNotInTheTableIsNotFound()
        File.WriteAllLines(table, {"Spooler,Stopped,Manual"})
        ' The stub throws ManagementException for a name not in the table, and ServicesManager
        ' reports it as ServiceNotFound for start and stop but as OtherError for state.
        Assert.Equal(ServicesManager.ReturnValue.ServiceNotFound, ServicesManager.StartService("NoSuchService"))
        Assert.Equal(ServicesManager.ReturnValue.ServiceNotFound, ServicesManager.StopService("NoSuchService"))
        Assert.Equal(ServicesManager.ServiceState.OtherError, ServicesManager.GetServiceState("NoSuchService"))
    End Sub

End Class
