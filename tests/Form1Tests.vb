Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports QMNetworkCtrl

''' <summary>
''' Drives Form1 as the program joins it: the QMSYS folder is the parent of the exe's folder, and
''' the services are files in a service folder of the test's own (SCM_DIR, read by the stand-in).
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Const Members = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    ''' <summary>
    ''' Covers instance members of any visibility, so reflection reaches the form's private
    ''' controls, properties and methods as well as Timer's protected OnTick.
    ''' </summary>
    Shared ReadOnly Qmsys As String = Path.GetDirectoryName(Path.GetDirectoryName(GetType(Form1).Assembly.Location))
    ''' <summary>
    ''' A random name under the temp folder gives each test instance its own service folder, which
    ''' Dispose deletes with everything in it.
    ''' </summary>
    ReadOnly ScmDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ReadOnly Forms As New List(Of Form1)
    ReadOnly Dialogs As New List(Of String)
    ''' <summary>
    ''' The interval is short so that the tick fires while a modal dialog runs its own message loop,
    ''' and WithEvents lets DialogTimer_Tick handle it.
    ''' </summary>
    WithEvents DialogTimer As New Timer With {.Interval = 100}

    Public Sub New()
        ' SCM_DIR is set before any form exists, so every form and every run of Main in this test
        ' reads this folder; each test starts with a bare [QM] config and QMSvc in state 1, which
        ' the tests show as stopped.
        Directory.CreateDirectory(ScmDir)
        Environment.SetEnvironmentVariable("SCM_DIR", ScmDir)
        WriteConfig(Qmsys, "[QM]")
        Install("QMSvc", 1)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DialogTimer.Dispose()
        For Each f In Forms
            f.Dispose()
        Next
        Directory.Delete(ScmDir, True)
    End Sub

    Shared Sub WriteConfig(Dir As String, ParamArray Lines As String())
        File.WriteAllLines(Path.Combine(Dir, "qmconfig"), Lines)
    End Sub

    Sub Install(Name As String, State As Integer)
        ' A service is a file named after it whose text is the state number and a line feed;
        ' rewriting it between ticks changes what the next poll reads.
        File.WriteAllText(Path.Combine(ScmDir, Name), State & vbLf)
    End Sub

    ''' <summary>Shows a new form, which loads its display, and its buttons can be clicked as a user clicks them.</summary>
    Function NewForm() As Form1
        ' Show, not ShowDialog, lets the test go on, and the display is already filled when it
        ' returns, so assertions can follow at once.
        Dim f As New Form1()
        Forms.Add(f)
        f.Show()
        Return f
    End Function

    ''' <summary>Runs the program's start, Form1.Main, which returns once its form has closed.</summary>
    Shared Sub RunProgram()
        ' Nothing as the target fits a Shared method and Nothing as the arguments fits a
        ' parameterless one; if Main throws, Invoke rethrows it wrapped and the test fails.
        GetType(Form1).GetMethod("Main", BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(Nothing, Nothing)
    End Sub

    Shared Function Ctl(f As Form1, Name As String) As Control
        ' Looks only among the form's direct children; an unknown name gives Nothing.
        Return f.Controls(Name)
    End Function

    Shared Sub Click(f As Form1, Name As String)
        DirectCast(Ctl(f, Name), Button).PerformClick()
    End Sub

    Shared Function Member(f As Form1, Name As String) As Object
        Return GetType(Form1).GetProperty(Name, Members).GetValue(f)
    End Function

    Shared Function Invoke(f As Form1, Name As String, ParamArray Args As Object()) As Object
        Return GetType(Form1).GetMethod(Name, Members).Invoke(f, Args)
    End Function

    ''' <summary>One tick of the form's one-second status poll.</summary>
    Shared Sub Tick(f As Form1)
        Dim t = DirectCast(Member(f, "Timer1"), Timer)
        ' Calling OnTick directly runs the Tick handlers once and synchronously, with no
        ' one-second wait and whether or not the timer is enabled.
        GetType(Timer).GetMethod("OnTick", Members).Invoke(t, {EventArgs.Empty})
    End Sub

    ''' <summary>Answers OK to each modal dialog (MsgBox, FolderBrowserDialog) and keeps its text.</summary>
    Sub AnswerDialogs()
        ' Must run before the step that opens a dialog; the timer then keeps answering every later
        ' dialog until Dispose.
        DialogTimer.Start()
    End Sub

    Private Sub DialogTimer_Tick(sender As Object, e As EventArgs) Handles DialogTimer.Tick
        ' ToList copies the forms first because closing a dialog changes OpenForms; the Modal
        ' filter leaves the test's own non-modal forms alone.
        For Each d In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
            ' Mono's message box keeps its text in this field.
            Dialogs.Add(If(d.GetType().GetField("msgbox_text", Members)?.GetValue(d), d.Text))
            ' Setting DialogResult on a modal form closes it and returns OK to the code that
            ' opened it.
            d.DialogResult = DialogResult.OK
        Next
    End Sub

    Sub AssertState(f As Form1, Text As String, StartEnabled As Boolean, StopEnabled As Boolean)
        Assert.Equal(Text, Ctl(f, "lblState").Text)
        Assert.Equal(StartEnabled, Ctl(f, "cmdStart").Enabled)
        Assert.Equal(StopEnabled, Ctl(f, "cmdStop").Enabled)
    End Sub

    ' ---- The program's jobs ----

    <Fact>
    Public Sub StartShowsFolderPortsTenantAndServiceState()
        ' PORTMAP 6000,1,5 shows as the five ports 6000-6004; QMID=3 names the service QMSvc-3, so
        ' that entry is installed for the form to read.
        WriteConfig(Qmsys, "[QM]", "PORT=5000", "CLIPORT=5001", "PORTMAP=6000,1,5", "QMID=3")
        Install("QMSvc-3", 1)
        Dim f = NewForm()
        Assert.Equal(Qmsys, Ctl(f, "txtSysDir").Text)
        Assert.Equal("Ports:  Telnet = 5000, QMClient = 5001" & vbNewLine & "Mapped = 6000-6004", Ctl(f, "lblPorts").Text)
        Assert.Equal("Tenant id: 3", Ctl(f, "lblQMId").Text)
        AssertState(f, "QMSvc is stopped", True, False)
    End Sub

    <Fact>
    Public Sub StartStartsTheServiceAndThePollShowsItRunning()
        Dim f = NewForm()
        Click(f, "cmdStart")
        ' Straight after the click both buttons are off; only the next poll reads the new state.
        AssertState(f, "QMSvc is starting", False, False)
        Tick(f)
        AssertState(f, "QMSvc is running", False, True)
    End Sub

    <Fact>
    Public Sub StopStopsTheServiceAndThePollShowsItStopped()
        Install("QMSvc", 4)
        Dim f = NewForm()
        AssertState(f, "QMSvc is running", False, True)
        Click(f, "cmdStop")
        AssertState(f, "QMSvc is stopping", False, False)
        Tick(f)
        AssertState(f, "QMSvc is stopped", True, False)
    End Sub

    <Fact>
    Public Sub PollShowsAStateChangedOutsideTheProgram()
        Install("QMSvc", 4)
        Dim f = NewForm()
        ' The file changes after the form is built, so only the tick can show state 7, and as
        ' paused Stop stays enabled.
        Install("QMSvc", 7)
        Tick(f)
        AssertState(f, "QMSvc is paused", False, True)
    End Sub

    <Fact>
    Public Sub BrowseTakesAQmsysFolderAndRefusesAnother()
        ' This folder gets bin\qmsvc.exe and a qmconfig while ScmDir has neither, so one browse is
        ' taken and the other refused.
        Dim Other = Path.Combine(ScmDir, "QMSYS")
        Directory.CreateDirectory(Path.Combine(Other, "bin"))
        File.WriteAllText(Path.Combine(Other, "bin", "qmsvc.exe"), "")
        WriteConfig(Other, "[QM]", "PORT=7000", "QMID=4")
        Install("QMSvc-4", 4)
        Dim f = NewForm()
        Dim Dialog = DirectCast(Member(f, "FolderBrowserDialog1"), FolderBrowserDialog)
        AnswerDialogs()

        ' The path is set before the click and the dialog is answered OK, so the form takes this
        ' path.
        Dialog.SelectedPath = Other
        Click(f, "cmdBrowse")
        Assert.Equal(Other, Ctl(f, "txtSysDir").Text)
        Assert.StartsWith("Ports:  Telnet = 7000,", Ctl(f, "lblPorts").Text)
        Assert.Equal("Tenant id: 4", Ctl(f, "lblQMId").Text)
        AssertState(f, "QMSvc is running", False, True)

        Dialog.SelectedPath = ScmDir
        Click(f, "cmdBrowse")
        Assert.Equal("Not a QMSYS directory", Dialogs.Last())
        Assert.Equal(Other, Ctl(f, "txtSysDir").Text)
        Assert.Equal("Tenant id: 4", Ctl(f, "lblQMId").Text)
    End Sub

    <Fact>
    Public Sub CloseClosesTheWindow()
        Dim f = NewForm()
        Click(f, "cmdClose")
        Assert.True(f.IsDisposed)
    End Sub

    ' ---- Config reading, status texts and failures ----

    <Fact>
    Public Sub DCountAndField()
        Dim f = NewForm()
        ' An empty string counts 0 parts, a string with no delimiter 1, and two backslashes split
        ' C:\QMSYS\bin into 3.
        Assert.Equal(0, Invoke(f, "DCount", "", "\"))
        Assert.Equal(1, Invoke(f, "DCount", "QMSYS", "\"))
        Assert.Equal(3, Invoke(f, "DCount", "C:\QMSYS\bin", "\"))
        ' Field joins count parts from start with the delimiter; as traced below, a count past the
        ' end stops at the last part and a missing part gives "".
        Assert.Equal("C:\QMSYS", Invoke(f, "Field", "C:\QMSYS\bin", "\", 1, 2))
        Assert.Equal("4242", Invoke(f, "Field", "PORT=4242", "=", 2, 1))
        Assert.Equal("b", Invoke(f, "Field", "a=b=c", "=", 2, 1))
        Assert.Equal("", Invoke(f, "Field", "PORT", "=", 2, 1))
        Assert.Equal("b,c", Invoke(f, "Field", "a,b,c", ",", 2, 5))
    End Sub

    <Fact>
    Public Sub ConfigSectionsKeysAndValues()
        ' [qm] still matches; the value "5000=1" gives 5000 and port=1 does not replace it;
        ' "CLIPORT = 2" and the [OTHER] line leave the default 4243; with no QMID the tenant label
        ' is empty.
        WriteConfig(Qmsys, "[qm]", "PORT=5000=1", "port=1", "CLIPORT = 2", "", "[OTHER]", "CLIPORT=3")
        Dim f = NewForm()
        Assert.Equal("Ports:  Telnet = 5000, QMClient = 4243", Ctl(f, "lblPorts").Text)
        Assert.Equal("", Ctl(f, "lblQMId").Text)
    End Sub

    <Fact>
    Public Sub ConfigPortmap()
        ' A count of 10 gives 4000-4009, a count of 1 a single port, and only two fields no Mapped
        ' line; each case rewrites the config and builds a new form.
        For Each c In {({"PORTMAP=4000,5,10"}, vbNewLine & "Mapped = 4000-4009"),
                       ({"PORTMAP=4000,5,1"}, vbNewLine & "Mapped = 4000"),
                       ({"PORTMAP=4000,10"}, "")}
            WriteConfig(Qmsys, {"[QM]"}.Concat(c.Item1).ToArray())
            Assert.Equal("Ports:  Telnet = 4242, QMClient = 4243" & c.Item2, Ctl(NewForm(), "lblPorts").Text)
        Next
    End Sub

    <Fact>
    Public Sub ConfigQMIdNamesTheService()
        Install("QMSvc", 4)
        Install("QMSvc-2", 1)
        ' QMID=0 reads plain QMSvc (state 4, running); QMID=2 reads QMSvc-2 (state 1, stopped).
        WriteConfig(Qmsys, "[QM]", "QMID=0")
        AssertState(NewForm(), "QMSvc is running", False, True)
        WriteConfig(Qmsys, "[QM]", "QMID=2")
        AssertState(NewForm(), "QMSvc is stopped", True, False)
    End Sub

    <Fact>
    Public Sub BadOrMissingConfigEndsTheProgram()
        ' With no assertion, the test passes when Main returns without throwing for a non-numeric
        ' port and then for a missing qmconfig.
        WriteConfig(Qmsys, "[QM]", "PORT=abc")
        RunProgram()
        File.Delete(Path.Combine(Qmsys, "qmconfig"))
        RunProgram()
    End Sub

    <Fact>
    Public Sub ServiceControlManagerErrorsEndTheProgram()
        AnswerDialogs()
        ' No QMSvc-5 entry exists, so the service lookup fails; a SCM_DIR folder that does not
        ' exist then makes the manager fail, and Dialogs holds both messages in that order.
        WriteConfig(Qmsys, "[QM]", "QMID=5")
        RunProgram()
        Environment.SetEnvironmentVariable("SCM_DIR", Path.Combine(ScmDir, "none"))
        RunProgram()
        Assert.Equal("OpenService failed. Error = 1060", Dialogs(0))
        Assert.StartsWith("Cannot open Service Control Manager.", Dialogs(1))
    End Sub

    <Fact>
    Public Sub StatusTextsChangeButtonsOnlyWhenStoppedOrRunning()
        Dim f = NewForm()
        ' Every state here other than stopped or running changes only the label, so the buttons
        ' keep the stopped layout; 9 falls to the generic text.
        For Each s In {(2, "QMSvc is starting"), (3, "QMSvc is stopping"), (5, "QMSvc is continuing"),
                       (6, "QMSvc is pausing"), (7, "QMSvc is paused"), (9, "QMSvc status is 9")}
            Install("QMSvc", s.Item1)
            Tick(f)
            AssertState(f, s.Item2, True, False)
        Next
    End Sub

    <Fact>
    Public Sub RefusedStartOrStopChangesNothing()
        Dim f = NewForm()
        AnswerDialogs()
        ' The file shows running before the click, so the start is refused and the form still
        ' reads stopped; the tick then shows running, and the stop is refused the same way.
        Install("QMSvc", 4)
        Click(f, "cmdStart")
        AssertState(f, "QMSvc is stopped", True, False)
        Tick(f)
        Install("QMSvc", 1)
        Click(f, "cmdStop")
        AssertState(f, "QMSvc is running", False, True)
    End Sub

End Class
