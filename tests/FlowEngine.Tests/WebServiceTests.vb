Imports System.IO

''' <summary>The web service check (job 2), the event log upload (job 12), Start/Stop (job 13) and closing (job 16).</summary>
Module WebServiceTests

    <Test()>
    Public Sub FirstTickTestsTheServiceAndLoadsDefinitionsAgainOnRefresh()
        NewWorkgroup()
        ' One import definition, Meters, is loaded on the first tick.
        Sql("INSERT INTO ImportDefs (ImportDefNo, ImportName, DataDestNo, Query, Frequency) VALUES (1, 'Meters', 1, 'SELECT 1', 1);")
        Dim Form As frmMain = StartForm()
        Tick()
        Check(LogText.Contains("Web service tested OK for workgroup " & Group), "the check logged")
        CheckEqual("OK", Form.statusBoxWeb.Text, "web service status")
        CheckEqual(1, Form.GridDefs.Rows.Count, "definitions shown")
        CheckEqual("Meters", Form.GridDefs.Rows(0).Cells(1).Value, "definition's name")
        ' A new definition's LastDate shows as yesterday.
        CheckEqual(Today.AddDays(-1), Form.GridDefs.Rows(0).Cells(2).Value, "LastDate")
        Sql("INSERT INTO ImportDefs (ImportDefNo, ImportName, DataDestNo, Query, Frequency) VALUES (2, 'Valves', 1, 'SELECT 1', 1);")
        Tick()
        ' Later ticks keep the definitions already loaded, so Valves is not yet shown.
        CheckEqual(1, Form.GridDefs.Rows.Count, "definitions before Refresh")
        ' Refresh makes the next tick load the definitions again.
        Form.cmdRefresh.PerformClick()
        Tick()
        CheckEqual(2, Form.GridDefs.Rows.Count, "definitions after Refresh")
    End Sub

    <Test()>
    Public Sub UnknownWorkgroupIsShownAndStopsTheEngine()
        NewWorkgroup()
        ' The service knows no workgroup of this name.
        Dim Form As frmMain = StartForm("NoSuchGroup")
        Tick()
        Check(Form.LblMsg.Text.Contains("NoSuchGroup does not exist"), "the service's answer shown, not " & Form.LblMsg.Text)
        Check(LogText.Contains("The XMLflow WEB service returned an error for Workgroup NoSuchGroup"), "the answer logged")
        CheckEqual("Start Engine", Form.CmdStartStop.Text, "the button")
        ' The service's error stops the timer and sets the button back to Start Engine.
        Check(Not Form.MainLoop.Enabled, "the timer stopped")
    End Sub

    <Test()>
    Public Sub TickThatLogsUploadsTheLog()
        NewWorkgroup()
        ' The uploaded copy is named by workgroup and month.
        Dim Saved As String = Path.Combine(DataPath, "saved", Group & "_Log" & Format(Today, "yyyyMM") & ".xml")
        File.Delete(Saved)
        StartForm()
        Tick()
        ' The first tick logs the service check, and that log is uploaded.
        Check(File.ReadAllText(Saved).Contains("Web service tested OK"), "the log saved as " & Saved)
    End Sub

    <Test()>
    Public Sub StartStopEngine()
        NewWorkgroup()
        Dim Form As frmMain = StartForm()
        ' StartForm leaves the engine running, so this click stops it.
        Form.CmdStartStop.PerformClick()
        CheckEqual("Start Engine", Form.CmdStartStop.Text, "the button after Stop")
        Check(LogText.Contains("Engine Stopped"), "Engine Stopped logged")
        Tick()
        Check(Not Form.MainLoop.Enabled, "the timer off after a stopped tick")
        ' The stopped tick must not test the connection.
        Check(Not LogText.Contains("Testing connection"), "a stopped tick does no work")
        Form.CmdStartStop.PerformClick()
        CheckEqual("Stop Engine", Form.CmdStartStop.Text, "the button after Start")
        Check(Form.MainLoop.Enabled And LogText.Contains("Engine Started"), "the timer on and Engine Started logged")
    End Sub

    <Test()>
    Public Sub ClosingDisposesTheService()
        NewWorkgroup()
        StartForm()
        Dim Disposed As Boolean = False
        ' The handler records whether the form's web service object gets disposed.
        AddHandler gXMLdbservice.Disposed, Sub() Disposed = True
        ' Closing the default instance must dispose the service.
        frmMain.Close()
        Check(Disposed, "the service disposed")
    End Sub
End Module
