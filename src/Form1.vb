''' <summary>
''' A Windows Forms panel for the local service that goes with an installation directory, letting
''' the user watch that service and start or stop it. The installation directory is first taken as
''' the parent of the executable's folder, or later as a folder the user picks. The "qmconfig" file
''' there supplies the ports, the tenant id and the service name. UpdateDisplay must read that file
''' before it opens the Service Control Manager and the service, because the service name comes from
''' the file. The service handle it stores is then used by QueryStatus, the start and stop buttons
''' and the timer.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Fixed-length string attributes make these strings marshal inline as fixed-size character
    ''' buffers, so each structure keeps the byte layout its Win32 counterpart expects.
    ''' </summary>
    Public Structure OSVERSIONINFO
        Dim dwOSVersionInfoSize As Integer
        Dim dwMajorVersion As Integer
        Dim dwMinorVersion As Integer
        Dim dwBuildNumber As Integer
        Dim dwPlatformId As Integer
        <VBFixedString(128), _
        System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> _
        Dim szCSDVersion As String
        Dim wServicePackMajor As Short
        Dim wServicePackMinor As Short
        Dim wSuiteMask As Short
        Dim wProductType As Byte
        Dim wReserved As Byte
    End Structure

    Public Structure PROCESSENTRY32
        Dim dwSize As Integer
        Dim cntUsage As Integer
        Dim th32ProcessID As Integer
        Dim th32DefaultHeapID As Integer
        Dim th32ModuleID As Integer
        Dim cntThreads As Integer
        Dim th32ParentProcessID As Integer
        Dim pcPriClassBase As Integer
        Dim dwFlags As Integer
        <VBFixedString(260), _
        System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=260)> _
        Dim szExeFile As String
    End Structure

    Public Structure SERVICE_STATUS
        Dim dwServiceType As Integer
        Dim dwCurrentState As Integer
        Dim dwControlsAccepted As Integer
        Dim dwWin32ExitCode As Integer
        Dim dwServiceSpecificExitCode As Integer
        Dim dwCheckPoint As Integer
        Dim dwWaitHint As Integer
    End Structure

    Const STANDARD_RIGHTS_REQUIRED = &HF0000&
    Const TH32CS_SNAPPROCESS = 2&
    Const SC_MANAGER_CONNECT = 1
    Const SC_MANAGER_CREATE_SERVICE = 2
    Const SC_MANAGER_ENUMERATE_SERVICE = 4
    Const SC_MANAGER_LOCK = 8
    Const SC_MANAGER_QUERY_LOCK_STATUS = 16
    Const SC_MANAGER_MODIFY_BOOT_CONFIG = 32
    ''' <summary>
    ''' Equals STANDARD_RIGHTS_REQUIRED (&amp;HF0000) combined with the six SC_MANAGER bits above,
    ''' 1+2+4+8+16+32 = &amp;H3F.
    ''' </summary>
    Const SC_MANAGER_ALL_ACCESS = &HF003F
    Const SERVICE_QUERY_CONFIG = 1
    Const SERVICE_CHANGE_CONFIG = 2
    Const SERVICE_QUERY_STATUS = 4
    Const SERVICE_ENUMERATE_DEPENDENTS = 8
    Const SERVICE_START = 16
    Const SERVICE_STOP = 32
    Const SERVICE_PAUSE_CONTINUE = 64
    Const SERVICE_INTERROGATE = 128
    Const SERVICE_USER_DEFINED_CONTROL = 256
    ''' <summary>
    ''' Equals &amp;HF0000 combined with the nine SERVICE_ access bits above, 1 through 256, which
    ''' add up to &amp;H1FF.
    ''' </summary>
    Const SERVICE_ALL_ACCESS = &HF01FF
    ''' <summary>
    ''' Control code passed to ControlService. It shares the value 1 with SERVICE_STOPPED, which is
    ''' a state code read back from QueryServiceStatus.
    ''' </summary>
    Const SERVICE_CONTROL_STOP = 1
    Const SERVICE_STOPPED = 1
    Const SERVICE_START_PENDING = 2
    Const SERVICE_STOP_PENDING = 3
    Const SERVICE_RUNNING = 4
    Const SERVICE_CONTINUE_PENDING = 5
    Const SERVICE_PAUSE_PENDING = 6
    Const SERVICE_PAUSED = 7
    Const PROCESS_TERMINATE = &H1

    ''' <summary>
    ''' Handles are declared as 32-bit Integers, and 0 is treated as "no handle" throughout the
    ''' form.
    ''' </summary>
    Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As Integer) As Integer
    Declare Function CloseServiceHandle Lib "advapi32.dll" (ByVal hSCObject As Integer) As Integer
    Declare Function ControlService Lib "advapi32.dll" (ByVal hService As Integer, ByVal dwControl As Integer, ByRef lpServiceStatus As SERVICE_STATUS) As Integer
    Declare Function CreateToolhelp32Snapshot Lib "kernel32.dll" (ByVal dwFlags As Integer, ByVal th32ProcessID As Long) As Integer
    Declare Function GetLastError Lib "kernel32.dll" () As Integer
    Declare Function GetVersionEx Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVERSIONINFO) As Integer
    Declare Function OpenProcess Lib "kernel32.dll" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    ''' <summary>
    ''' Passing Nothing for both pointers targets the local machine's default service database.
    ''' </summary>
    Declare Function OpenSCManager Lib "advapi32.dll" Alias "OpenSCManagerW" (ByVal lpMachineName As IntPtr, ByVal lpDatabaseName As IntPtr, ByVal dwDesiredAccess As Integer) As Integer
    Declare Function OpenService Lib "advapi32.dll" Alias "OpenServiceA" (ByVal hSCManager As Integer, ByVal lpServiceName As String, ByVal dwDesiredAccess As Integer) As Integer
    Declare Function Process32First Lib "kernel32.dll" (ByVal hSnapshot As Integer, ByRef lppe As PROCESSENTRY32) As Integer
    Declare Function Process32Next Lib "kernel32.dll" (ByVal hSnapshot As Integer, ByRef lppe As PROCESSENTRY32) As Integer
    Declare Function QueryServiceStatus Lib "advapi32.dll" (ByVal hService As Integer, ByRef lpServiceStatus As SERVICE_STATUS) As Integer
    Declare Function StartService Lib "advapi32.dll" Alias "StartServiceA" (ByVal hService As Integer, ByVal dwNumServiceArgs As Integer, ByVal lpServiceArgVectors As Integer) As Integer
    Declare Function TerminateProcess Lib "kernel32.dll" (ByVal hProcess As Integer, ByVal uExitCode As Integer) As Integer

    Dim Sysdir As String
    Dim ConfigPath As String
    Dim QMId As Integer                         ' Tenant id to create service name
    Dim TelnetPort As Integer
    Dim QMClientPort As Integer
    Dim QMSrvrProcessId As Integer
    Dim PortmapLoPort As Integer
    Dim PortmapHiPort As Integer
    Dim ServiceName As String = "QMSvc"
    ''' <summary>
    ''' hSCM and hSVC are zero whenever no handle is open. UpdateDisplay closes and zeroes them
    ''' before opening new ones.
    ''' </summary>
    Dim hSCM As Integer                         ' SCM handle
    Dim hSVC As Integer                         ' Service handle

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim SysPath As String

        ' Start at zero so that the first UpdateDisplay finds nothing to close.
        hSCM = 0
        hSVC = 0

        ' Determine path of executable
        SysPath = My.Application.Info.DirectoryPath
        ' Drops the last folder from the executable's path. DCount counts the fields separated by
        ' the platform's directory separator, and Field keeps all but the last one. For
        ' "C:\QMSYS\bin", DCount gives 3 and Field(..., 1, 2) gives "C:\QMSYS".
        Sysdir = Field(SysPath, IO.Path.DirectorySeparatorChar, 1, DCount(SysPath, IO.Path.DirectorySeparatorChar) - 1)

    End Sub

    ''' <summary>
    ''' The first display runs here, once the form has a window, so that a failure's Me.Close()
    ''' closes the form and ends the program.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        UpdateDisplay()

    End Sub

    Public Sub UpdateDisplay()

        ' Closing the handles from an earlier call lets cmdBrowse call this method again without
        ' leaving the previous service handles open.
        If hSCM <> 0 Then
            CloseServiceHandle(hSCM)
            hSCM = 0
        End If
        If hSVC <> 0 Then
            CloseServiceHandle(hSVC)
            hSVC = 0
        End If

        txtSysDir.Text = Sysdir
        ' Each call re-reads the configuration, so picking a new directory also picks up that
        ' directory's ports and service name.
        ConfigPath = Sysdir & "\qmconfig"

        If ReadConfig() = False Then
            ' Failure
            Me.Close()
            Exit Sub
        End If

        lblPorts.Text = "Ports:  Telnet = " & TelnetPort & ", QMClient = " & QMClientPort

        ' An Integer in an If counts as true when it is nonzero. ReadConfig resets PortmapLoPort
        ' to 0 on every read, so the mapped range is shown only when the current file holds a
        ' valid PORTMAP entry.
        If PortmapLoPort Then
            lblPorts.Text = lblPorts.Text & vbNewLine & "Mapped = " & PortmapLoPort
            If PortmapHiPort <> PortmapLoPort Then
                lblPorts.Text = lblPorts.Text & "-" & PortmapHiPort
            End If
        End If

        If QMId Then
            lblQMId.Text = "Tenant id: " & QMId
        Else
            ' Original service without id
            lblQMId.Text = ""
        End If


        ' Full access is requested because the same handles are later used to query, start and
        ' stop the service.
        hSCM = OpenSCManager(Nothing, Nothing, SC_MANAGER_ALL_ACCESS)
        If hSCM = 0 Then
            MsgBox("Cannot open Service Control Manager. Error = " & Err.LastDllError)
            Me.Close()
            Exit Sub
        End If

        ' ServiceName was just set by ReadConfig: "QMSvc", or "QMSvc-<id>" when the file gives a
        ' nonzero tenant id.
        hSVC = OpenService(hSCM, ServiceName, SERVICE_ALL_ACCESS)
        If hSVC = 0 Then
            MsgBox("OpenService failed. Error = " & Err.LastDllError)
            Me.Close()
            Exit Sub
        End If

        ' Sets the status label and the button states from the service's current state.
        QueryStatus()


    End Sub

    ''' <summary>
    ''' Counts delimited fields by searching the remaining text after each delimiter. A string with
    ''' no delimiter counts as 1, and an empty string counts as 0. For "C:\QMSYS\bin" the searches
    ''' find delimiters at 3 and then 6 within "QMSYS\bin", then none in "bin", so the result is 3.
    ''' </summary>
    Private Function DCount(ByVal Str As String, ByVal Delim As String) As Integer

        Dim Count As Integer, Sts As Integer, Pos As Integer

        Count = 0

        If Str = "" Then
            DCount = Count
            Exit Function
        End If

        Pos = 1
        Do
            Count = Count + 1
            Sts = InStr(Mid(Str, Pos), Delim)
            Pos = Pos + Sts
        Loop While Sts

        DCount = Count

    End Function

    ''' <summary>
    ''' Returns Count fields starting at field number Occurrence, with the delimiters between them
    ''' kept. The first loop skips Occurrence-1 delimiters, and the second loop finds the delimiter
    ''' that ends the last wanted field. If that delimiter is missing, the rest of the string is
    ''' returned. For "QMID=3" with "=", 2, 1, Pos becomes 6 and no further "=" is found, so the
    ''' result is "3".
    ''' </summary>
    Private Function Field(ByVal Str As String, ByVal Delim As String, ByVal Occurrence As Integer, ByVal Count As Integer) As String

        Dim Pos, Sts, EndSts, SPos, EPos As Integer

        Pos = 1

        ' Find the occurrence
        Do While Occurrence > 1
            Sts = InStr(Pos, Str, Delim)
            ' Asking for a field past the last delimiter gives an empty string.
            If Sts = 0 Then
                ' Occurrence not found
                SPos = Len(Str) + 1
                EPos = SPos
                Field = ""
                Exit Function
            Else
                Pos = Sts + 1
            End If
            Occurrence = Occurrence - 1
        Loop

        SPos = Pos

        ' Next, find the end of the string
        Do While Count > 0
            EndSts = InStr(SPos, Str, Delim)
            If EndSts = 0 Then
                Exit Do
            Else
                SPos = EndSts + 1
            End If
            Count = Count - 1
        Loop

        If EndSts = 0 Then
            ' the end not found
            EPos = Len(Str) + 1
            SPos = Pos - 1
            Field = Mid(Str, Pos)
        Else
            EPos = SPos - 1
            SPos = Pos - 1
            ' The text runs from Pos up to the delimiter just before SPos. For "PORT=4242" with
            ' field 1, the delimiter is found at 5, so Mid(Str, 1, 4) gives "PORT".
            Field = Mid(Str, Pos, EPos - Pos)
        End If

    End Function

    ''' <summary>
    ''' Parses an INI-style file: "[name]" lines start a section, and other lines are split at the
    ''' first "=" into a name and a value. Only entries in the QM section are used. Section names
    ''' are upper-cased, but entry names must match exactly. A later duplicate entry overwrites an
    ''' earlier one. Returns False if the file cannot be opened or if any line fails to parse.
    ''' </summary>
    Private Function ReadConfig() As Boolean

        Dim Ln As String, EntryId As String, EntryData As String

        ' The file is opened under this handler, so a missing or unreadable file returns False
        ' before any defaults are reset and before there is a file to close.
        On Error GoTo RFail

        Dim fd As Integer

        fd = FreeFile()
        FileOpen(fd, ConfigPath, OpenMode.Input)

        ' Initialize defaults
        QMId = 0
        ServiceName = "QMSvc"
        TelnetPort = 4242
        QMClientPort = 4243
        PortmapLoPort = 0

        ' Lines that come before the first section header belong to an empty section and are
        ' ignored.
        Dim Sect As String = ""

        ' From here on any error, such as CInt on a non-numeric value, goes to EndRead, which
        ' closes the file.
        On Error GoTo EndRead


        While EOF(fd) = False

            Ln = LineInput(fd)
            If Trim(Ln) = "" Then
                ' Empty line
                Continue While
            End If

            If Microsoft.VisualBasic.Left(Ln, 1) = "[" Then
                ' Start of new section
                Sect = UCase(Field(Mid(Ln, 2), "]", 1, 1))
                Continue While
            End If

            EntryId = Field(Ln, "=", 1, 1)
            EntryData = Field(Ln, "=", 2, 1)

            Select Case Sect

                Case "QM"
                    Select Case EntryId

                        Case "CLIPORT"
                            If EntryData <> "" Then
                                QMClientPort = CInt(EntryData)
                            End If

                        Case "PORT"
                            If EntryData <> "" Then
                                TelnetPort = CInt(EntryData)
                            End If

                        Case "PORTMAP"
                            ' The first and third comma-separated values are the low port and the
                            ' count. For "4000,x,10" the range is 4000 to 4000+10-1 = 4009. The
                            ' second value is not read.
                            Dim lo As String = Field(EntryData, ",", 1, 1)
                            Dim cnt As String = Field(EntryData, ",", 3, 1)
                            If IsNumeric(lo) And IsNumeric(cnt) Then
                                PortmapLoPort = CInt(lo)
                                PortmapHiPort = CInt(Val(lo) + Val(cnt) - 1)
                            End If

                        Case "QMID"
                            QMId = CInt(EntryData)
                            ' A tenant id of 0 keeps the plain "QMSvc" service name.
                            If QMId Then
                                ServiceName = "QMSvc-" & QMId
                            End If

                    End Select
            End Select

        End While

        FileClose(fd)
        On Error GoTo 0
        Return True

RFail:
        Return False

EndRead:
        FileClose(fd)
        On Error GoTo 0
        Return False

    End Function

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click

        Me.Close()

    End Sub

    Private Sub QueryStatus()


        Dim Status As SERVICE_STATUS

        ' Does nothing when no service handle is open.
        If hSVC Then
            If QueryServiceStatus(hSVC, Status) <> 0 Then
                ' Only the stopped and running states change the buttons. Pending and paused
                ' states leave them as the last click or poll set them.
                Select Case Status.dwCurrentState
                    Case SERVICE_STOPPED
                        lblState.Text = "QMSvc is stopped"
                        cmdStop.Enabled = False
                        cmdStart.Enabled = True

                    Case SERVICE_START_PENDING
                        lblState.Text = "QMSvc is starting"
                    Case SERVICE_STOP_PENDING
                        lblState.Text = "QMSvc is stopping"
                    Case SERVICE_RUNNING
                        lblState.Text = "QMSvc is running"
                        cmdStart.Enabled = False
                        cmdStop.Enabled = True

                    Case SERVICE_CONTINUE_PENDING
                        lblState.Text = "QMSvc is continuing"
                    Case SERVICE_PAUSE_PENDING
                        lblState.Text = "QMSvc is pausing"
                    Case SERVICE_PAUSED
                        lblState.Text = "QMSvc is paused"

                    Case Else
                        lblState.Text = "QMSvc status is " & Status.dwCurrentState
                End Select
            End If
        End If

    End Sub

    Private Sub cmdStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStart.Click

        ' No start arguments are passed. Start is disabled at once because the service usually
        ' reports a pending state first, and QueryStatus leaves the buttons unchanged while a
        ' state is pending.
        If StartService(hSVC, 0, 0) Then
            QueryStatus()
            cmdStart.Enabled = False
        Else
            MsgBox("StartService failed. Error = " & Err.LastDllError)
        End If

    End Sub

    Private Sub cmdStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStop.Click

        Dim Status As SERVICE_STATUS
        ' ControlService fills Status with the state after the request, but that value is not used
        ' here. QueryStatus reads the state again instead.
        If ControlService(hSVC, SERVICE_CONTROL_STOP, Status) Then
            QueryStatus()
            cmdStop.Enabled = False
        Else
            MsgBox("ControlService failed. Error = " & GetLastError())
        End If

    End Sub

    ''' <summary>
    ''' Polling keeps the label and buttons current while the service moves through its pending
    ''' states, and it also reflects changes made outside this form.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        QueryStatus()

    End Sub

    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click

        Dim Dir As String

        If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Validate this path
            Dir = FolderBrowserDialog1.SelectedPath


            ' A folder is accepted only if it contains bin\qmsvc.exe. Otherwise Sysdir and the
            ' open handles stay as they were.
            If My.Computer.FileSystem.FileExists(Dir & "\bin\qmsvc.exe") Then
                ' looks good
                Sysdir = Dir
                UpdateDisplay()
            Else
                MsgBox("Not a QMSYS directory")
            End If

        End If


    End Sub

End Class
