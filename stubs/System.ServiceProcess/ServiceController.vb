' A plain stand-in for the Windows service control manager, which these machines lack (Mono's
' ServiceController is not implemented on Linux). Its state is a text file, one service a line:
' name, display name and status, tab-separated. The environment variable SERVICEWATCH_SERVICES
' names the file.
Imports System.IO

Public Enum ServiceControllerStatus
    Stopped = 1
    StartPending
    StopPending
    Running
    ContinuePending
    PausePending
    Paused
End Enum

Public Class ServiceController
    Private ReadOnly strName As String

    Public Sub New(ByVal name As String)
        strName = name
    End Sub

    Public Shared Function GetServices() As ServiceController()
        Return ReadLines().Select(Function(fields) New ServiceController(fields(0))).ToArray()
    End Function

    Public ReadOnly Property DisplayName As String
        Get
            Return FindLine(ReadLines())(1)
        End Get
    End Property

    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            Return CType([Enum].Parse(GetType(ServiceControllerStatus), FindLine(ReadLines())(2)), ServiceControllerStatus)
        End Get
    End Property

    Public Sub Start()
        SetStatus(ServiceControllerStatus.Running, "is already running")
    End Sub

    Public Sub [Stop]()
        SetStatus(ServiceControllerStatus.Stopped, "has not been started")
    End Sub

    'writes the new status back to the file; a service already in that state is refused
    Private Sub SetStatus(ByVal newStatus As ServiceControllerStatus, ByVal strRefusal As String)
        Dim lines As String()() = ReadLines()
        Dim fields As String() = FindLine(lines)

        If fields(2) = newStatus.ToString Then
            Throw New InvalidOperationException("The service " & strName & " " & strRefusal & ".")
        End If
        fields(2) = newStatus.ToString
        File.WriteAllLines(Environment.GetEnvironmentVariable("SERVICEWATCH_SERVICES"), lines.Select(Function(f) String.Join(vbTab, f)))
    End Sub

    Private Function FindLine(ByVal lines As String()()) As String()
        For Each fields As String() In lines
            If fields(0) = strName Then Return fields
        Next
        Throw New InvalidOperationException("The service " & strName & " was not found on this computer.")
    End Function

    Private Shared Function ReadLines() As String()()
        Return File.ReadAllLines(Environment.GetEnvironmentVariable("SERVICEWATCH_SERVICES")).Where(Function(line) line <> "").Select(Function(line) line.Split(ControlChars.Tab)).ToArray()
    End Function
End Class
