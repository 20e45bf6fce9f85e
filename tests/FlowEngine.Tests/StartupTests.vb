Imports System.IO

''' <summary>Start (job 1) and Set Workgroup (job 14).</summary>
Module StartupTests

    <Test()>
    Public Sub StartReadsSettingsAndLogsStartupInTheMonthsLog()
        NewWorkgroup()
        Dim Form As frmMain = StartForm()
        CheckEqual(Group, Form.WorkGroupBox.Text, "workgroup shown")
        CheckEqual("http://127.0.0.1:18731/XMLFlow.asmx", Form.statusBoxWeb.Text, "service URL shown")
        Check(Form.Text.StartsWith("FLOW ENGINE"), "the window's title")
        Check(Form.MainLoop.Enabled, "the timer runs")
        Check(File.ReadAllText(LogFile).Contains("System Startup"), "System Startup in " & LogFile)
        CloseForm()
        ' A second start loads the month's log again and adds to it.
        StartForm()
        CheckEqual(2, DSlog.Tables(0).Select("LogEvent = 'System Startup'").Length, "startups in the loaded log")
        CheckEqual(2, frmMain.GridLog.Rows.Count, "log rows shown")
    End Sub

    <Test()>
    Public Sub SettingsDialogSavesItsFourFieldsOnOkOnly()
        Dim Before As String = My.Settings.WorkGroup
        DialogSettings.Show()
        DialogSettings.TxtWorkGroup.Text = "OtherGroup"
        DialogSettings.TxtPassword.Text = "secret"
        DialogSettings.Cancel_Button.PerformClick()
        CheckEqual(Before, My.Settings.WorkGroup, "workgroup after Cancel")
        Dim Dialog As DialogSettings = DialogSettings
        Dialog.Show()
        CheckEqual(Before, Dialog.TxtWorkGroup.Text, "workgroup field filled from the settings")
        Dialog.TxtWorkGroup.Text = "OtherGroup"
        Dialog.TxtUserName.Text = "tester"
        Dialog.TxtPassword.Text = "secret"
        Dialog.TxtReportsPath.Text = ReportsPath
        Dialog.OK_Button.PerformClick()
        CheckEqual(DialogResult.OK, Dialog.DialogResult, "the dialog's answer")
        My.Settings.Reload()
        CheckEqual("OtherGroup", My.Settings.WorkGroup, "saved workgroup")
        CheckEqual("tester", My.Settings.UserName, "saved user name")
        CheckEqual("secret", My.Settings.Password, "saved password")
        CheckEqual(ReportsPath, My.Settings.ReportsPath, "saved reports path")
        CheckEqual("South Africa", My.Settings.CountryRef, "a setting the dialog does not show")
    End Sub
End Module
