Imports System.IO

Public Class ServicesTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own empty temporary file
    ''' for the services list.
    ''' </summary>
    Private ReadOnly strServicesFile As String = Path.GetTempFileName()

    Public Sub New()
        ' ServiceController reads this variable on each call, so it must be set before any service
        ' call. The process-wide value is not shared between tests because the assembly turns off
        ' parallel test runs.
        Environment.SetEnvironmentVariable("SERVICEWATCH_SERVICES", strServicesFile)
    End Sub

    ''' <summary>
    ''' Returns the status, which is the third tab-separated field, of the first line. The tests
    ''' below write only one service.
    ''' </summary>
    Private Function StatusInFile() As String
        Return File.ReadAllLines(strServicesFile)(0).Split(ControlChars.Tab)(2)
    End Function

    <Fact>
    Public Sub GetServiceListFillsTheListSortedWithTwoColumns()
        ' The rows are written out of order (c, a, b) so that the assertions can show the list
        ' comes back sorted by display name.
        File.WriteAllLines(strServicesFile, {"c" & vbTab & "Gamma" & vbTab & "Paused", "a" & vbTab & "Alpha" & vbTab & "Running", "b" & vbTab & "Beta" & vbTab & "Stopped"})
        Dim lvwServices As New ListView With {.Width = 400}
        lvwServices.CreateControl() 'the list sorts once it has a handle, as in the main window

        ' Zero message boxes means the list was filled without an error report.
        Assert.Equal(0, CountMessageBoxes(Sub() GetServiceList(lvwServices)))

        Assert.True(lvwServices.CheckBoxes)
        Assert.Equal({"Alpha (Running)", "Beta (Stopped)", "Gamma (Paused)"}, lvwServices.Items.Cast(Of ListViewItem).Select(Function(item) item.Text))
        Assert.Equal({"Running", "Stopped", "Paused"}, lvwServices.Items.Cast(Of ListViewItem).Select(Function(item) item.SubItems(1).Text))
        Assert.Equal(2, lvwServices.Columns.Count)
        ' The list is 400 wide, and the test expects the first column to be 300.
        Assert.Equal(300, lvwServices.Columns(0).Width)
    End Sub

    <Fact>
    Public Sub GetServiceListWithoutServicesFileShowsTheErrorAndNoRows()
        ' The path does not exist, so File.ReadAllLines inside the services code fails. The test
        ' expects one message box and an empty list.
        Environment.SetEnvironmentVariable("SERVICEWATCH_SERVICES", strServicesFile & ".missing")
        Dim lvwServices As New ListView

        Assert.Equal(1, CountMessageBoxes(Sub() GetServiceList(lvwServices)))
        Assert.Equal(0, lvwServices.Items.Count)
    End Sub

    <Fact>
    Public Sub SendServiceControlStatusStartsAndStopsServiceWatch()
        File.WriteAllText(strServicesFile, "ServiceWatch" & vbTab & "ServiceWatch" & vbTab & "Stopped")
        ' The variable starts as True, so the False assertions prove the call set it.
        Dim blnResult As Boolean = True

        ' Both "Start" and "stop" casings are passed. The test expects one message box, False, and
        ' the new status written to the file.
        Assert.Equal(1, CountMessageBoxes(Sub() blnResult = SendServiceControlStatus("Start")))
        Assert.False(blnResult)
        Assert.Equal("Running", StatusInFile())

        Assert.Equal(1, CountMessageBoxes(Sub() blnResult = SendServiceControlStatus("stop")))
        Assert.False(blnResult)
        Assert.Equal("Stopped", StatusInFile())
    End Sub

    <Fact>
    Public Sub SendServiceControlStatusSendsNoStopToAStoppingService()
        ' ServiceController.Stop only refuses a service already Stopped and would overwrite
        ' StopPending. An unchanged file therefore shows that no Stop was sent.
        File.WriteAllText(strServicesFile, "ServiceWatch" & vbTab & "ServiceWatch" & vbTab & "StopPending")
        Dim blnResult As Boolean = True

        Assert.Equal(1, CountMessageBoxes(Sub() blnResult = SendServiceControlStatus("stop")))
        Assert.False(blnResult)
        Assert.Equal("StopPending", StatusInFile())
    End Sub

    <Fact>
    Public Sub SendServiceControlStatusReportsAMissingService()
        File.WriteAllText(strServicesFile, "Spooler" & vbTab & "Print Spooler" & vbTab & "Running")
        ' The variable starts as False, so a True result must come from the call. With only
        ' Spooler in the file, looking up ServiceWatch throws "was not found".
        Dim blnResult As Boolean = False

        Assert.Equal(1, CountMessageBoxes(Sub() blnResult = SendServiceControlStatus("start")))
        Assert.True(blnResult)
    End Sub
End Class
