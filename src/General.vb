' Shared helpers for a settings screen: they fill a ListView with the machine's Windows services,
' start or stop the service named "ServiceWatch", read, write and reset registry values, and write
' event log entries. GetServiceList calls SetListviewDefaults first, so each refresh clears the
' list and rebuilds its columns. Each routine catches its own exceptions and shows them in a
' message box instead of rethrowing. Callers learn of failure only from a Boolean that is True
' when an error occurred, or from the ByRef ErrInfo text. The two public flags are module state
' for other code; nothing here reads or changes them.
Option Strict On
Option Explicit On 
Imports Microsoft.Win32

Module General
    Public blnDirty As Boolean = False
    Public blnRegistered As Boolean = False
    ''' <summary>
    ''' Each service becomes one checked-box row whose text is the display name plus status and
    ''' whose second column repeats the status. An exception part way through keeps the rows already
    ''' added.
    ''' </summary>
    Public Sub GetServiceList(ByRef lvwServices As System.Windows.Forms.ListView)
        Dim Counter As Integer
        Dim lvwitem As Windows.Forms.ListViewItem
        Dim svController() As System.ServiceProcess.ServiceController
        Dim strErr As String

        'try getting the list of services
        Try

            ' This must run before rows are added, because it clears old rows and creates the two
            ' columns that the subitem below fills.
            SetListviewDefaults(lvwServices) 'set all defaults for listview

            svController = System.ServiceProcess.ServiceController.GetServices() 'get servicelist

            'add al services to the listitems
            For Counter = 0 To svController.Length - 1

                ' For example, a running service shown as "Print Spooler" gives the row text
                ' "Print Spooler (Running)" with the subitem "Running". Ascending sort therefore
                ' orders rows by display name.
                lvwitem = New Windows.Forms.ListViewItem(svController(Counter).DisplayName & " (" & svController(Counter).Status.ToString & ")")
                lvwitem.SubItems.Add(svController(Counter).Status.ToString)
                lvwServices.Items.Add(lvwitem)

            Next
        Catch ex As Exception
            strErr = "An error occurred." & vbCrLf & "The system errormessage was: " & ex.Message
            MsgBox(strErr, MsgBoxStyle.Information)
        End Try

        'set everything to nothing to free up memory
        lvwitem = Nothing
        svController = Nothing

    End Sub

    ''' <summary>
    ''' Returns True only when an exception was caught. "start" and "stop" match in any letter case
    ''' because of LCase.
    ''' </summary>
    Public Function SendServiceControlStatus(ByVal strStatusRequest As String) As Boolean
        'this function starts/stops the ServiceWatch Service.
        'This is needed, so the master-servicewatch service is not running while config is changed

        Dim strErr As String
        Dim svcservice As New System.ServiceProcess.ServiceController("ServiceWatch")
        Dim blnErr As Boolean = False
        Dim ServiceStatus As String
        Try

            Select Case LCase(strStatusRequest)
                Case "start"
                    svcservice.Start()
                    ServiceStatus = "started"
                Case "stop"
                    ' A service already in StopPending is not sent a second Stop. The user is only
                    ' told that it is stopping.
                    If Not svcservice.Status.Equals(System.ServiceProcess.ServiceControllerStatus.StopPending) Then
                        svcservice.Stop()
                        ServiceStatus = "stopped"
                    Else
                        MsgBox("The ServiceWatch Service is stopping", MsgBoxStyle.Information)
                        ' Exit Function still runs the Finally block, so this path returns False.
                        Exit Function
                    End If

            End Select
            MsgBox("ServiceWatch Service succesfully " & ServiceStatus, MsgBoxStyle.Information)

        Catch ex As Exception
            strErr = "Could not " & strStatusRequest & " the ServiceWatch Service." & vbCrLf & "The system errormessage was: " & ex.Message
            ' The controller's own exception message is often general, so the inner exception's
            ' message is appended when there is one.
            If Not ex.InnerException Is Nothing Then
                strErr = strErr & vbCrLf & ex.InnerException.Message
            End If
            MsgBox(strErr, MsgBoxStyle.Information)
            blnErr = True
        Finally
            ' Assigning the result inside Finally makes every exit path return blnErr, including
            ' the early Exit Function.
            SendServiceControlStatus = blnErr
        End Try

    End Function

    Public Sub SetListviewDefaults(ByRef lvwServices As System.Windows.Forms.ListView)
        'Sets all Listview default subs
        Dim strErr As String
        Dim sngColWidth As Single
        Try
            ' Clear removes the columns as well as the items, so adding columns again below never
            ' duplicates them.
            lvwServices.Clear() 'clear all records from listview
            ' The first column takes three quarters of the control's width. For example, a
            ' 400-pixel ListView gives a 300-pixel Service column, and Status keeps the default
            ' width.
            sngColWidth = CSng(lvwServices.Width * 75 / 100) 'set the width of the first column
            lvwServices.Columns.Add("Service", CInt(sngColWidth))
            lvwServices.Columns.Add("Status")

            'set listviewdefaults
            lvwServices.View = Windows.Forms.View.Details

            lvwServices.CheckBoxes = True
            lvwServices.FullRowSelect = True

            lvwServices.Sorting = Windows.Forms.SortOrder.Ascending

        Catch ex As Exception
            strErr = "An error occurred." & vbCrLf & "The system errormessage was: " & ex.Message
            MsgBox(strErr, MsgBoxStyle.Information)
        End Try

    End Sub

    'Registry Functions
    Public Function GetRegValue(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String, Optional ByRef ErrInfo As String = "") As String
        'Function to read a value from the registry

        Dim regkey_parent As RegistryKey
        ' Returns "" when the key does not exist or reading fails. If the key exists but the value
        ' does not, GetValue yields Nothing, so the result is Nothing rather than "".
        Dim regkey As RegistryKey
        Dim strRegValue As String = ""

        Try
            ' All seven RegistryHive members are mapped to their root key. The same mapping is
            ' repeated in SetRegValue and DeleteRegKey.
            Select Case Hive
                Case RegistryHive.ClassesRoot
                    regkey_parent = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    regkey_parent = Registry.CurrentConfig
                Case RegistryHive.CurrentUser
                    regkey_parent = Registry.CurrentUser
                Case RegistryHive.DynData
                    regkey_parent = Registry.DynData
                Case RegistryHive.LocalMachine
                    regkey_parent = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    regkey_parent = Registry.PerformanceData
                Case RegistryHive.Users
                    regkey_parent = Registry.Users
            End Select

            regkey = regkey_parent.OpenSubKey(Key)

            If Not regkey Is Nothing Then
                ' CType converts non-string data too; for example, a DWORD holding 5 is returned
                ' as "5".
                strRegValue = CType(regkey.GetValue(ValueName), String)
                regkey.Close()
            End If

        Catch ex As Exception
            ErrInfo = "Could not get the setting for registrykey '" & ValueName & "'" & vbCrLf & "The system errormessage was: " & ex.Message
            MsgBox(ErrInfo, MsgBoxStyle.Information)

        Finally
            ' Set in Finally so the error path still returns a value, namely whatever strRegValue
            ' held when the exception occurred.
            GetRegValue = strRegValue
        End Try

    End Function

    ''' <summary>
    ''' Writes RegValue as a string value and creates the key first if needed. Returns True on
    ''' failure, with the message in ErrInfo.
    ''' </summary>
    Public Function SetRegValue(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String, ByVal RegValue As String, Optional ByRef ErrInfo As String = "") As Boolean
        Dim regkey_parent As RegistryKey
        Dim regkey As RegistryKey
        Dim blnErr As Boolean = False
        Try
            Select Case Hive
                Case RegistryHive.ClassesRoot
                    regkey_parent = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    regkey_parent = Registry.CurrentConfig
                Case RegistryHive.CurrentUser
                    regkey_parent = Registry.CurrentUser
                Case RegistryHive.DynData
                    regkey_parent = Registry.DynData
                Case RegistryHive.LocalMachine
                    regkey_parent = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    regkey_parent = Registry.PerformanceData
                Case RegistryHive.Users
                    regkey_parent = Registry.Users
            End Select

            ' Opened with write access, because SetValue on a read-only handle throws.
            regkey = regkey_parent.OpenSubKey(Key, True)

            'if registrykey dos not exist, create it
            If regkey Is Nothing Then
                ' After this block regkey is an open writable handle, whether or not the key
                ' existed before.
                regkey = regkey_parent.CreateSubKey(Key)
                regkey.Close()
                regkey = regkey_parent.OpenSubKey(Key, True)
            End If

            'write value
            regkey.SetValue(ValueName, RegValue)
            regkey.Close()

        Catch ex As Exception
            blnErr = True
            ErrInfo = "Could not save the setting " & ValueName & " ('" & RegValue & "')" & vbCrLf & "The system errormessage was: " & ex.Message
            MsgBox(ErrInfo, MsgBoxStyle.Information)

        Finally
            SetRegValue = blnErr

        End Try
    End Function

    ''' <summary>
    ''' Returns True on failure. On success the key exists and is empty, even if it was missing
    ''' before.
    ''' </summary>
    Public Function DeleteRegKey(ByVal Hive As RegistryHive, ByVal Key As String, Optional ByRef ErrInfo As String = "") As Boolean
        'Function to delete a key from the registry and create it again empty
        Dim regkey_parent As RegistryKey
        Dim regkey As RegistryKey
        Dim blnErr As Boolean = False

        Try
            Select Case Hive
                Case RegistryHive.ClassesRoot
                    regkey_parent = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    regkey_parent = Registry.CurrentConfig
                Case RegistryHive.CurrentUser
                    regkey_parent = Registry.CurrentUser
                Case RegistryHive.DynData
                    regkey_parent = Registry.DynData
                Case RegistryHive.LocalMachine
                    regkey_parent = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    regkey_parent = Registry.PerformanceData
                Case RegistryHive.Users
                    regkey_parent = Registry.Users
            End Select

            regkey = regkey_parent.OpenSubKey(Key)

            'delete subkey and value if they exist
            If Not regkey Is Nothing Then
                ' The handle is closed before the key is deleted.
                regkey.Close()
                ' DeleteSubKey throws when the key still has subkeys. The catch then reports the
                ' error, returns True and leaves the key as it was.
                regkey_parent.DeleteSubKey(Key)
            End If

            ' Runs whether or not a key was deleted, so a missing key is simply created empty.
            regkey = regkey_parent.CreateSubKey(Key)
            regkey.Close()

        Catch ex As Exception
            blnErr = True
            ErrInfo = "Could not delete the registrykey '" & Key & "'" & vbCrLf & "The system errormessage was: " & ex.Message
            MsgBox(ErrInfo, MsgBoxStyle.Information)

        Finally
            DeleteRegKey = blnErr

        End Try
    End Function

    'Logging function
    Public Sub LogEvent(ByVal strLogMessage As String, ByVal strSource As String, ByVal strLogName As String, ByVal LogType As System.Diagnostics.EventLogEntryType)
        ' strLogName is used only when the source is not yet registered. An existing source keeps
        ' the log it was first registered in.
        Dim objEventLog As New System.Diagnostics.EventLog()
        Dim strErr As String


        'logs error to Eventlog

        Try
            'Register the Event Source
            If Not System.Diagnostics.EventLog.SourceExists(strSource) Then
                ' Creating a source needs administrative rights. The source is registered in the
                ' log named by strLogName.
                System.Diagnostics.EventLog.CreateEventSource(strSource, strLogName)
            End If

            ' WriteEntry needs a Source, which also decides which log receives the entry.
            objEventLog.Source = strSource
            objEventLog.WriteEntry(strLogMessage, LogType)
        Catch ex As Exception
            strErr = "An error occurred." & vbCrLf & "The system errormessage was: " & ex.Message
            MsgBox(strErr, MsgBoxStyle.Information)
        End Try
    End Sub

End Module
