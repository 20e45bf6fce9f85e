''' <summary>
''' Dialog for the workgroup settings. It shows WorkGroup, UserName, Password and ReportsPath from
''' My.Settings; OK saves the four fields, Cancel changes nothing.
''' </summary>
Public Class DialogSettings

    Private Sub DialogSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TxtWorkGroup.Text = My.Settings.WorkGroup
        TxtUserName.Text = My.Settings.UserName
        TxtPassword.Text = My.Settings.Password
        TxtReportsPath.Text = My.Settings.ReportsPath
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        My.Settings.WorkGroup = TxtWorkGroup.Text
        My.Settings.UserName = TxtUserName.Text
        My.Settings.Password = TxtPassword.Text
        My.Settings.ReportsPath = TxtReportsPath.Text
        ' Mono saves a user setting that was not assigned in this run as empty, so the others are
        ' assigned their own values before the save.
        For Each Setting As System.Configuration.SettingsProperty In My.Settings.Properties
            If Setting.Attributes.Contains(GetType(System.Configuration.UserScopedSettingAttribute)) Then My.Settings(Setting.Name) = My.Settings(Setting.Name)
        Next
        My.Settings.Save()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
