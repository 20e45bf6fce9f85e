Imports System.IO
Imports System.Reflection

''' <summary>
''' What the tests share: the test workgroup on the XMLFlow stand-in started for the run (its data
''' folder in FLOWENGINE_TEST_DATA), the main form started and ticked as the program does, and checks.
''' </summary>
Module TestSupport
    Public Const Group As String = "TestGroup"
    Public ReadOnly DataPath As String = Environment.GetEnvironmentVariable("FLOWENGINE_TEST_DATA")
    Public ReadOnly ReportsPath As String = Path.Combine(DataPath, "reports")
    Public ReadOnly LogFile As String = Path.Combine(ReportsPath, "Log" & Format(Today, "yyyyMM") & ".xml")
    Public ReadOnly TodayNumber As Integer = CInt(Today.ToOADate())
    Private Service As dbWewService.Service1
    Private ReadOnly Tables() As String = {"Jobs", "JobTypes", "JobTemplates", "Persons", "PersonJobTypes", "PersonHolidays", "ZonePoints", _
        "DataDestinations", "ImportDefs", "ImportDefFields", "FunctionNames", "ExportRules", "Brules", "Projects", "ProjectActivities", _
        "ActivityPrerequisites", "ActivityNames"}

    Public Function Sql(ByVal Statement As String) As String
        If Service Is Nothing Then Service = New dbWewService.Service1
        Return Service.ExecuteQuery(Group, "", "", Statement)
    End Function

    Private Const CustomerDb As String = "DRIVER={MySQL ODBC 3.51 Driver};SERVER=localhost;DATABASE=flowtest;UID=flow;PWD=flow"

    ''' <summary>Runs statements on the customer's database (MariaDB, database flowtest).</summary>
    Public Sub Customer(ByVal ParamArray Statements() As String)
        Using Con As New Odbc.OdbcConnection(CustomerDb)
            Con.Open()
            For Each Statement As String In Statements
                Call New Odbc.OdbcCommand(Statement, Con).ExecuteNonQuery()
            Next
        End Using
    End Sub

    Public Function CustomerRows(ByVal Statement As String) As DataTable
        Dim Rows As New DataTable
        Using Con As New Odbc.OdbcConnection(CustomerDb)
            Call New Odbc.OdbcDataAdapter(Statement, Con).Fill(Rows)
        End Using
        Return Rows
    End Function

    Public Function Query(ByVal Statement As String) As DataTable
        If Service Is Nothing Then Service = New dbWewService.Service1
        Return Service.SelectQuery(Group, "", "", Statement).Tables(0)
    End Function

    ''' <summary>Empties the test workgroup and this month's log, so that a test starts on its own data.</summary>
    Public Sub NewWorkgroup()
        For Each Table As String In Tables
            Sql("Delete * From " & Table & ";")
        Next
        Directory.CreateDirectory(ReportsPath)
        File.Delete(LogFile)
    End Sub

    ''' <summary>Starts the main form as the program does: its default instance, with the test's settings.</summary>
    Public Function StartForm(Optional ByVal WorkGroup As String = Group) As frmMain
        My.Settings.WorkGroup = WorkGroup
        My.Settings.ReportsPath = ReportsPath
        My.Settings.GeoCodeURL = "http://127.0.0.1:18731/geocode/json"
        frmMain.Show()
        Return frmMain
    End Function

    ''' <summary>One tick of the engine's timer.</summary>
    Public Sub Tick()
        GetType(frmMain).GetMethod("MainLoop_Tick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frmMain, New Object() {Nothing, EventArgs.Empty})
    End Sub

    Public Function LogText() As String
        Dim Text As String = ""
        For Each Row As DataRow In DSlog.Tables(0).Rows
            Text &= Row("LogEvent").ToString & vbLf
        Next
        Return Text
    End Function

    Public Sub CloseForm()
        For Each Open As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
            Open.Close()
            Open.Dispose()
        Next
    End Sub

    Public Sub Check(ByVal Condition As Boolean, ByVal What As String)
        If Not Condition Then Throw New Exception("Expected: " & What)
    End Sub

    Public Sub CheckEqual(ByVal Expected As Object, ByVal Actual As Object, ByVal What As String)
        If Not Object.Equals(Expected, Actual) Then Throw New Exception(What & ": expected <" & Expected.ToString & "> but was <" & If(Actual Is Nothing, "Nothing", Actual.ToString) & ">")
    End Sub
End Module
