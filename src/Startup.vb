Module Startup
    'the program's start: the main window with the list of the machine's services
    Public Sub Main()
        Dim frmMain As New Form
        Dim lvwServices As New ListView

        frmMain.Text = "ServiceWatch Wizard"
        lvwServices.Dock = DockStyle.Fill
        frmMain.Controls.Add(lvwServices)

        'the list has its size once the window loads
        AddHandler frmMain.Load, Sub() GetServiceList(lvwServices)
        Application.Run(frmMain)
    End Sub
End Module
