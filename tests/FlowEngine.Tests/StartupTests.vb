Imports System.IO

''' <summary>Start (job 1) and Set Workgroup (job 14).</summary>
Module StartupTests

    <Test()>
    Public Sub StartReadsSettingsAndLogsStartupInTheMonthsLog()
        ' Deleting the month's log means only this test's startups are counted.
        NewWorkgroup()
        Dim Form As frmMain = StartForm()
        CheckEqual(Group, Form.WorkGroupBox.Text, "workgroup shown")
        CheckEqual("http://127.0.0.1:18731/XMLFlow.asmx", Form.statusBoxWeb.Text, "service URL shown")
        Check(Form.Text.StartsWith("FLOW ENGINE"), "the window's title")
        Check(Form.MainLoop.Enabled, "the timer runs")
        ' The log file is named by year and month, and startup is written to it at once.
        Check(File.ReadAllText(LogFile).Contains("System Startup"), "System Startup in " & LogFile)
        CloseForm()
        ' A second start loads the month's log again and adds to it.
        StartForm()
        ' One startup is read back from the file and one is added now, making two.
        CheckEqual(2, DSlog.Tables(0).Select("LogEvent = 'System Startup'").Length, "startups in the loaded log")
        CheckEqual(2, frmMain.GridLog.Rows.Count, "log rows shown")
    End Sub

    <Test()>
    Public Sub SetWorkgroupSavesForTheNextStartAndTestsTheWorkgroupOnTheNextTick()
        NewWorkgroup()
        Dim Form As frmMain = StartForm()
        Tick()
        ' Cancel must leave the saved workgroup as it was.
        AnswerSetWorkgroup(Form, Nothing)
        CheckEqual(Group, My.Settings.WorkGroup, "workgroup after Cancel")
        ' OK with a user name saves the settings and restarts the timer.
        AnswerSetWorkgroup(Form, "tester")
        Check(Form.MainLoop.Enabled, "the timer runs after the dialog")
        CheckEqual("Stop Engine", Form.CmdStartStop.Text, "the button")
        Tick()
        ' The workgroup is tested once on the first tick and again on the tick after OK.
        CheckEqual(2, DSlog.Tables(0).Select("LogEvent = 'Web service tested OK for workgroup " & Group & "'").Length, "workgroup tested again")
        ' What the next start reads: the user.config saved under XDG_DATA_HOME.
        Dim Saved As New Xml.XmlDocument
        ' Single fails unless exactly one user.config exists under XDG_DATA_HOME, so the file read
        ' is unambiguous.
        Saved.Load(Directory.GetFiles(Environment.GetEnvironmentVariable("XDG_DATA_HOME"), "user.config", SearchOption.AllDirectories).Single)
        Dim Expected As New Dictionary(Of String, String) From {{"WorkGroup", Group}, {"UserName", "tester"}, {"ReportsPath", ReportsPath}, _
            {"GeoCodeURL", "http://127.0.0.1:18731/geocode/json"}, {"CountryRef", "South Africa"}}
        For Each Setting As KeyValuePair(Of String, String) In Expected
            Dim Value As Xml.XmlNode = Saved.SelectSingleNode("//FlowEngine.My.MySettings/setting[@name='" & Setting.Key & "']/value")
            CheckEqual(Setting.Value, If(Value Is Nothing, Nothing, Value.InnerText), "saved " & Setting.Key)
        Next
    End Sub

    ''' <summary>Clicks Set Workgroup and answers the dialog: Cancel, or OK with the user name given.</summary>
    Private Sub AnswerSetWorkgroup(ByVal Form As frmMain, ByVal UserName As String)
        ' PerformClick on Set Workgroup returns only when the dialog closes. This Windows Forms
        ' timer ticks on the same thread's message loop meanwhile and answers the dialog.
        Dim Answer As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler Answer.Tick, Sub()
                                    ' The timer may tick before the dialog is shown, so it waits.
                                    If Not DialogSettings.Visible Then Return
                                    ' Stopping first means the dialog is answered once only.
                                    Answer.Stop()
                                    If UserName Is Nothing Then DialogSettings.Cancel_Button.PerformClick() : Return
                                    DialogSettings.TxtUserName.Text = UserName
                                    DialogSettings.OK_Button.PerformClick()
                                End Sub
        Form.cmdSetWorkGroup.PerformClick()
        ' By this point the dialog has closed, so the timer is no longer needed.
        Answer.Dispose()
    End Sub
End Module
