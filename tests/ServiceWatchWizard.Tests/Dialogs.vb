<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Dialogs
    'MsgBox is modal: runs the call while a timer closes each message box it shows, and returns
    'how many there were
    Function CountMessageBoxes(ByVal action As Action) As Integer
        Dim intShown As Integer = 0
        Dim tmrClose As New Timer With {.Interval = 200}
        AddHandler tmrClose.Tick, Sub()
                                      For Each frm As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                          frm.Close()
                                          intShown += 1
                                      Next
                                  End Sub
        tmrClose.Start()
        action()
        tmrClose.Dispose()
        Return intShown
    End Function
End Module
