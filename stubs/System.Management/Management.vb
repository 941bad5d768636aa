' Stand-in for WMI's Win32_Service class, which these machines lack: only the members that
' ServicesManager calls, over a table of services in a text file, one service a line,
' Name,State,StartMode. The table is the file that SERVICES_TABLE names, else services.csv
' beside this assembly.
Namespace System.Management

    Public Class ManagementPath
        Friend ReadOnly ServiceName As String

        ' path is Win32_Service.Name='X'
        Public Sub New(path As String)
            ' Only the text between the first two single quotes is kept, while the real class
            ' parses the whole path, including namespace and class.
            ServiceName = path.Split("'"c)(1)
        End Sub
    End Class

    Public Class InvokeMethodOptions
    End Class

    Public Class ManagementException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PropertyData
        Public ReadOnly Property Value As Object

        Friend Sub New(value As Object)
            Me.Value = value
        End Sub
    End Class

    Public Class PropertyDataCollection
        Private ReadOnly values As Dictionary(Of String, Object)

        Friend Sub New(values As Dictionary(Of String, Object))
            Me.values = values
        End Sub

        Default Public ReadOnly Property Item(name As String) As PropertyData
            Get
                Return New PropertyData(values(name))
            End Get
        End Property
    End Class

    Public Class ManagementBaseObject
        Public ReadOnly Property Properties As PropertyDataCollection

        Friend Sub New(values As Dictionary(Of String, Object))
            Properties = New PropertyDataCollection(values)
        End Sub

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Properties(name).Value
            End Get
        End Property
    End Class

    Public Class ManagementObject
        Implements IDisposable

        Private ReadOnly serviceName As String

        ' Like WMI, this reads nothing until a property or method is asked for.
        Public Sub New(path As ManagementPath)
            serviceName = path.ServiceName
        End Sub

        Public ReadOnly Property Properties As PropertyDataCollection
            Get
                Dim row As String() = FindRow(ReadTable())
                Return New PropertyDataCollection(New Dictionary(Of String, Object) From {
                    {"Name", row(0)}, {"State", If(row(1) = "", Nothing, row(1))}, {"StartMode", row(2)}})
            End Get
        End Property

        ''' <summary>
        ''' inParameters and options are ignored, and a method name other than the two below returns
        ''' 0 instead of failing as in WMI.
        ''' </summary>
        Public Function InvokeMethod(methodName As String, inParameters As ManagementBaseObject, options As InvokeMethodOptions) As ManagementBaseObject
            Dim table As String()() = ReadTable()
            Dim row As String() = FindRow(table)
            Dim code As UInteger = 0
            Select Case methodName
                Case "StartService"
                    If row(2) = "Disabled" Then
                        code = 14
                    ElseIf row(1) <> "Stopped" Then
                        code = 10
                    Else
                        row(1) = "Running"
                    End If
                Case "StopService"
                    If row(1) = "Stopped" Then
                        code = 5
                    Else
                        row(1) = "Stopped"
                    End If
            End Select
            If code = 0 Then File.WriteAllLines(TablePath(), table.Select(Function(r) String.Join(",", r)))
            Return New ManagementBaseObject(New Dictionary(Of String, Object) From {{"ReturnValue", code}})
        End Function

        Private Shared Function TablePath() As String
            Return If(Environment.GetEnvironmentVariable("SERVICES_TABLE"),
                      Path.Combine(Path.GetDirectoryName(GetType(ManagementObject).Assembly.Location), "services.csv"))
        End Function

        Private Shared Function ReadTable() As String()()
            Return File.ReadAllLines(TablePath()).Select(Function(line) line.Split(","c)).ToArray()
        End Function

        ' Service names match ignoring case, as on Windows; WMI's message for a missing one is "Not found ".
        Private Function FindRow(table As String()()) As String()
            Dim row As String() = table.FirstOrDefault(Function(r) String.Equals(r(0), serviceName, StringComparison.OrdinalIgnoreCase))
            If row Is Nothing Then Throw New ManagementException("Not found ")
            Return row
        End Function

        ''' <summary>
        ''' Does nothing, while the real Dispose releases the underlying WMI object.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
