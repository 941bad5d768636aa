' Starts, stops or reads the state of a service: example start|stop|state NAME
Module Program

    Function Main(args As String()) As Integer
        ' Stays Nothing for a wrong argument count or an unknown verb, and both cases fall through
        ' to the usage message and exit code 1.
        Dim result As Object = Nothing
        If args.Length = 2 Then
            Select Case args(0)
                Case "start"
                    result = ServicesManager.StartService(args(1))
                Case "stop"
                    result = ServicesManager.StopService(args(1))
                Case "state"
                    result = ServicesManager.GetServiceState(args(1))
            End Select
        End If
        If result Is Nothing Then
            Console.WriteLine("usage: example start|stop|state NAME")
            Return 1
        End If
        ' Prints whatever ServicesManager returned; the exit code is 0 even when that value
        ' reports a failure.
        Console.WriteLine(result.ToString())
        Return 0
    End Function

End Module
