' Runs a timer-driven engine on a Windows form that reads job data from remote sources into a
' workgroup database reached through a web service, then allocates, completes, chains and archives
' those jobs. Each MainLoop tick stops the timer and, if the web service has not yet passed its
' check, tests it and loads the import definitions. It then calls the scheduled import, snapshot,
' project import, auto-complete, follow-up, allocation and archive steps in that order. Most of
' these steps throttle themselves with a timestamp kept in a shared global. The LastDate column of
' DVImportDefs decides when DoNextImport and SaveImports call DoImport. When the log view has
' grown during a tick, the log dataset is saved to the web, and the timer is re-armed only while
' MustRun stays True.
Imports System.IO
Imports System.Net
Imports System.Data.SqlClient

Public Class frmMain

    ''' <summary>
    ''' Run flag for the engine. MainLoop_Tick re-enables the timer only while this is True, so
    ''' clearing it stops the loop after the current tick finishes.
    ''' </summary>
    Private MustRun As Boolean
    ''' <summary>
    ''' Import definitions fetched by LoadImportDefs, with a LastDate column that is kept only in
    ''' memory and never sent back to the database.
    ''' </summary>
    Private DSImportDefs As DataSet
    ''' <summary>
    ''' Sorted by ImportDefNo. Its RowFilter is switched between "Frequency &gt; 0" and "", so a row
    ''' index is only meaningful under the filter that was active when it was taken.
    ''' </summary>
    Private DVImportDefs As DataView
    ''' <summary>
    ''' Row count of the log view at the start of a tick. The tick compares it with the count at the
    ''' end to decide whether the log must be saved to the web.
    ''' </summary>
    Private LogCount As Integer
    ''' <summary>
    ''' False until CheckWorkgroupDB returns "OK". Resetting it (Refresh button, new settings) makes
    ''' the next tick retest the service and reload the import definitions.
    ''' </summary>
    Private WebTestedOK As Boolean

    ''' <summary>
    ''' Releases the web service proxy and closes the remote ADODB connection if it is still open.
    ''' </summary>
    Private Sub frmMain_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Try
            gXMLdbservice.Dispose()
            ' Errors during shutdown are ignored.
            If ConRemote.State <> ADODB.ObjectStateEnum.adStateClosed Then ConRemote.Close()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads settings into the shared globals, sets up networking and the log, creates the web
    ''' service proxy and the remote connection, and finally arms the timer. The first tick is what
    ''' tests the web service.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            gActivity = "Startup"
            Dim MyVersion As Version = My.Application.Info.Version
            Me.Text = "FLOW ENGINE  " & MyVersion.ToString
            gGroupname = My.Settings.WorkGroup
            gUserName = My.Settings.UserName
            gPassword = My.Settings.Password
            gReportsPath = My.Settings.ReportsPath
            WorkGroupBox.Text = gGroupname
            ' Sizes the shared geometry arrays to a single element each before anything uses them.
            ReDim Polygons(0)
            ReDim PolyLines(0)
            ReDim ZoneNumbers(0)
            ' Stops .NET from sending the "Expect: 100-continue" header on POST requests, so each
            ' request body goes out without waiting for the server's interim reply.
            Net.ServicePointManager.Expect100Continue = False
            ' GeoCode goes out through the system's default proxy, with the default credentials.
            LocalProxy = WebProxy.GetDefaultProxy()
            LocalProxy.Credentials = CredentialCache.DefaultCredentials
            ' Clears the current data destination so that no earlier destination is assumed.
            gDataDestNo = 0
            gDataDestIsFile = False
            gDataDestPath = ""
            ' Must run before the first AddToLog and before the timer starts, because it creates
            ' DVlog and the tick reads DVlog.Count on entry.
            LoadLog()
            gXMLdbservice = New dbWewService.Service1
            statusBoxWeb.Text = gXMLdbservice.Url
            WebTestedOK = False
            ' DateDiff by minute counts minute boundaries crossed. ReceivedDone exits while that
            ' count is 0, so it first runs on a tick after the clock minute changes.
            gLastWebCheck = Now
            ' Without fresh imports, DoAllocate runs only when more than one minute boundary has
            ' passed since this time, which means at least two.
            gLastAllocate = Now
            ' Set to yesterday so that the day difference to today is 1 on the first tick, making
            ' DoArchive run once at startup.
            gLastArcCheck = DateAdd(DateInterval.Day, -1, Today)
            ' Also yesterday, so the gap is far above the 9 minutes DoProjectImport waits for, and
            ' project imports run on the first tick.
            gLastProjectImport = gLastArcCheck
            ' SaveImports skips until more than 180 minutes have passed since this time, so no
            ' snapshot is taken in the first three hours.
            LastImportSaved = Now
            ConRemote = New ADODB.Connection
            AddToLog("System Startup")
            MustRun = True
            ' Any exception above skips this line and is only logged, so the engine then stays
            ' stopped until the Start button is used.
            MainLoop.Enabled = True
        Catch ex As Exception
            AddToLog(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Opens the log for the current month from an XML file in the reports path if one exists.
    ''' Otherwise it builds an empty Log table with EventDate, Activity and LogEvent columns. It
    ''' then binds the grid's three fixed columns to those names through DVlog.
    ''' </summary>
    Private Sub LoadLog()
        Try
            DSlog = New DataSet("FLowLog")
            Dim strColName As String
            Dim sysType As Type
            ' One file per calendar month, named "Log" followed by the four-digit year and
            ' two-digit month, for example LogYYYYMM.xml.
            Dim strFile As String = gReportsPath & "\Log" & Format(Today, "yyyyMM") & ".xml"
            If File.Exists(strFile) Then
                DSlog.ReadXml(strFile)
            Else
                Dim RemoteTable As DataTable = New DataTable("Log")
                strColName = "EventDate"
                sysType = System.Type.GetType("System.DateTime")
                RemoteTable.Columns.Add(strColName, sysType)
                strColName = "Activity"
                sysType = System.Type.GetType("System.String")
                RemoteTable.Columns.Add(strColName, sysType)
                strColName = "LogEvent"
                sysType = System.Type.GetType("System.String")
                RemoteTable.Columns.Add(strColName, sysType)
                DSlog.Tables.Add(RemoteTable)
            End If
            ' Table 0 is the one read from the file or the one just built. The grid bindings below
            ' rely on it having the three column names.
            DVlog = New DataView(DSlog.Tables(0), "", "", DataViewRowState.CurrentRows)
            ' The grid's columns are designed ahead of time, so automatic generation is turned off
            ' and each column is tied to a field by name.
            GridLog.AutoGenerateColumns = False
            GridLog.Columns(0).DataPropertyName = "EventDate"
            GridLog.Columns(1).DataPropertyName = "Activity"

            GridLog.Columns(2).DataPropertyName = "LogEvent"
            GridLog.DataSource = DVlog
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub


    ''' <summary>
    ''' Fetches every import definition into DVImportDefs and binds it to GridDefs, then caches the
    ''' addresses and coordinates of jobs that already have a latitude. Any web service failure
    ''' propagates to the tick's handler, and WebTestedOK is already True by then.
    ''' </summary>
    Private Sub LoadImportDefs()
        gActivity = "Load Import Defs"
        Dim i As Integer
        Dim strQuery As String
        ' Yesterday's date. It is written into every LastDate so that each definition counts as
        ' overdue on the first pass.
        Dim strDate As Date = DateAdd(DateInterval.Day, -1, Today)
        'Load all definitions
        strQuery = "SELECT ImportDefNo, ImportName, DataDestNo, Query, Frequency , Now() AS LastDate"
        strQuery = strQuery & " FROM ImportDefs;"
        DSImportDefs = New DataSet
        DSImportDefs = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, strQuery)
        DVImportDefs = New DataView(DSImportDefs.Tables(0), "", "ImportDefNo", DataViewRowState.CurrentRows)

        GridDefs.AutoGenerateColumns = False
        GridDefs.Columns(0).DataPropertyName = "ImportDefNo"
        GridDefs.Columns(1).DataPropertyName = "ImportName"
        GridDefs.Columns(2).DataPropertyName = "LastDate"
        ' With LastDate at yesterday's midnight, the day check in DoNextImport sees a different
        ' day of month, the hourly limit becomes 60 - 0 = 60 minutes against a gap of at least a
        ' day, and SaveImports sees more than 180 minutes.
        For i = 0 To DVImportDefs.Count - 1
            DVImportDefs(i)("LastDate") = strDate
        Next
        GridDefs.DataSource = DVImportDefs

        'Load geo codes
        gDSgeoCodes = New DataSet
        ' Distinct street addresses with a nonzero latitude, together with their coordinates. They
        ' are kept in gDSgeoCodes and gDVgeoCodes for other code in the program.
        strQuery = "SELECT Distinct StreetNo, Street, Suburb, latitude, longitude"
        strQuery = strQuery & " FROM Jobs WHERE (latitude<>0);"
        gDSgeoCodes = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, strQuery)
        gDVgeoCodes = New DataView(gDSgeoCodes.Tables(0), "", "", DataViewRowState.CurrentRows)

    End Sub

    ''' <summary>
    ''' One engine cycle. The timer is turned off first so that the Application.DoEvents calls made
    ''' during a long tick cannot start a second tick inside it. It is turned back on at the end
    ''' only if MustRun is still True.
    ''' </summary>
    Private Sub MainLoop_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MainLoop.Tick
        Dim strMsg As String
        Dim RecsImported As Boolean = False
        MainLoop.Enabled = False
        gActivity = "Main Loop"
        ' Snapshot taken before any step can add log rows. It is compared at the end of the tick
        ' to decide whether to upload the log.
        LogCount = DVlog.Count

        ' A tick that arrives after the engine was stopped only clears the step indicators and
        ' leaves the timer off.
        If MustRun = False Then
            ResetRadioButtons()
            Exit Sub
        End If
        Try
            ' Runs on the first tick and after Refresh or a settings change. Success is the only
            ' path that loads the import definitions.
            If WebTestedOK = False Then
                AddToLog("Testing connection with web service")
                Dim REsult As String = gXMLdbservice.CheckWorkgroupDB(gGroupname)
                If REsult = "OK" Then
                    strMsg = "Web service tested OK for workgroup " & gGroupname
                    AddToLog(strMsg)
                    statusBoxWeb.Text = "OK"
                    WebTestedOK = True
                    ' DVImportDefs is created here, and DoNextImport and SaveImports use it below,
                    ' so nothing after this point can run until the test has passed once.
                    LoadImportDefs()
                Else
                    strMsg = "The XMLflow WEB service returned an error for Workgroup " & gGroupname & ":" & vbCrLf & REsult
                    AddToLog(strMsg)
                    LblMsg.Text = strMsg
                    MustRun = False
                    CmdStartStop.Text = "Start Engine"
                    ' Leaves the Try block with MustRun False, so the code after End Try clears
                    ' the indicators and does not re-arm the timer.
                    Exit Try
                End If
            End If

            ' DoImport writes LastDate into DVImportDefs. AcceptChanges marks those edits as
            ' unchanged rows in the local dataset.
            If DoNextImport() Then
                RecsImported = True
                DSImportDefs.AcceptChanges()
            End If
            ' Called on every tick, but it returns at once unless more than 180 minutes have
            ' passed since the last snapshot round.
            SaveImports()
            If DoProjectImport() Then RecsImported = True
            Application.DoEvents()
            AutoComplete()
            If ReceivedDone() Then RecsImported = True
            Application.DoEvents()
            ' Allocation runs at once after any step reported new or changed records. Otherwise it
            ' runs only after more than one minute boundary since the last allocation, for example
            ' from 10:00:30 until the first tick after 10:02:00.
            If RecsImported Then
                If DoAllocate() Then RecsImported = True
            Else
                If DateDiff(DateInterval.Minute, gLastAllocate, Now) > 1 Then
                    If DoAllocate() Then RecsImported = True
                End If
            End If

            ' gLastArcCheck is set to Now on every run, so this fires again only on the first tick
            ' of a later calendar day.
            If (DateDiff(DateInterval.Day, gLastArcCheck, Today) > 0) Then
                If DoArchive() Then RecsImported = True
            End If
            ' On a tick with no changes, the two idle radio buttons take turns being checked,
            ' which makes an idle engine visibly tick.
            If RecsImported = False Then
                If BtnIdle1.Checked Then
                    BtnIdle2.Checked = True
                Else
                    BtnIdle1.Checked = True
                End If
            End If
            ' The log is uploaded only when rows were added during this tick. The file name is the
            ' workgroup name, "_Log", then the year and month.
            If DVlog.Count > LogCount Then
                Dim strfile As String = gGroupname & "_Log" & Format(Today, "yyyyMM") & ".xml"
                strMsg = gXMLdbservice.SaveDataset(strfile, DSlog)
            End If
        Catch ex As Exception
            AddToLog(ex.Message)
            LblMsg.Text = ex.Message
            ' A message containing "503:" stops the engine. Any other error is logged and the loop
            ' carries on at the next tick.
            If ex.Message.Contains("503:") Then
                AddToLog("Stopping engine")
                MustRun = False
            End If
        End Try
        ' The single place where the timer is re-armed. On stop it also clears the step
        ' indicators.
        If MustRun Then
            MainLoop.Enabled = True
        Else
            ResetRadioButtons()
        End If

    End Sub

    ''' <summary>
    ''' Once a day it marks as complete every open project that has no open jobs. If any jobs were
    ''' completed before this month, it asks the web service to create an archive and then deletes
    ''' completed projects planned before this month. Returns True only when jobs qualified for
    ''' archiving.
    ''' </summary>
    Private Function DoArchive() As Boolean
        Dim DatePassed As Date
        Dim strList, strJobList As String
        Dim DSjobsToArc, DSprojs, DStempProjs As DataSet
        Dim i, DateNumber, pp As Integer
        DoArchive = False
        gActivity = "Archiving"
        ' The first day of the current month. As an OLE Automation date at midnight it is a whole
        ' day number, so any stored date below it falls in an earlier month.
        DatePassed = DateSerial(Year(Today), Month(Today), 1)
        DateNumber = CInt(DatePassed.ToOADate())

        'check projects that are complete. Complete any child projects that have all completed jobs
        strList = "SELECT ProjectNumber, IsComplete FROM Projects WHERE ((IsComplete=0) AND (PlannedStartDate < " & _
            DateNumber.ToString & "));"
        ' Open projects whose planned start lies before this month. IsComplete is set below to 1
        ' for each of them that has no job with a null or zero CompleteDate.
        DSprojs = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, strList)
        If DSprojs.Tables(0).Rows.Count > 0 Then
            For i = 0 To DSprojs.Tables(0).Rows.Count - 1
                strJobList = "Select JobNo FROM Jobs WHERE ((ProjectNumber=" & DSprojs.Tables(0).Rows(i)("ProjectNumber").ToString & _
                    ") AND ((CompleteDate Is Null) Or (CompleteDate=0)));"
                DStempProjs = New DataSet
                DStempProjs = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, strJobList)
                ' A project with zero open jobs counts as complete, including a project that has
                ' no jobs at all.
                If DStempProjs.Tables(0).Rows.Count = 0 Then
                    DSprojs.Tables(0).Rows(i)("Iscomplete") = 1
                End If
            Next
            'save time by updating changes here
            pp = gXMLdbservice.UpdateData(gGroupname, gUserName, gPassword, strList, DSprojs)

        End If
        'get list of jobs that can be archived. Finished before the start of this month

        DSjobsToArc = New DataSet
        ' Jobs whose CompleteDate is set (nonzero) and earlier than the first of this month.
        strList = "Select JobNo from Jobs Where (CompleteDate > 0) AND (CompleteDate < " & DateNumber.ToString & ");"
        DSjobsToArc = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, strList)

        If DSjobsToArc.Tables(0).Rows.Count > 0 Then
            'archive ready
            DoArchive = True
            BtnArchive.Checked = True

            Application.DoEvents()
            ' The text returned by CreateArchive is shown in the status label as it is.
            Dim strSource As String = gXMLdbservice.CreateArchive(gGroupname)
            LblMsg.Text = strSource
            'Delete archived projects if any
            DSjobsToArc = New DataSet
            ' Completed projects planned before this month. Their activity rows are removed before
            ' the project row itself.
            strList = "SELECT ProjectNumber, IsComplete FROM Projects WHERE ((IsComplete <> 0) AND (PlannedStartDate < " & _
                DateNumber.ToString & "));"
            DSjobsToArc = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, strList)
            If DSjobsToArc.Tables(0).Rows.Count > 0 Then
                For i = 0 To DSjobsToArc.Tables(0).Rows.Count - 1
                    strList = "Delete * From ProjectActivities Where (ProjectNumber = " & _
                    DSjobsToArc.Tables(0).Rows(i)("ProjectNumber").ToString & ");"
                    strSource = gXMLdbservice.ExecuteQuery(gGroupname, gUserName, gPassword, strList)
                    strList = "Delete * From Projects Where (ProjectNumber = " & _
                    DSjobsToArc.Tables(0).Rows(i)("ProjectNumber").ToString & ");"
                    strSource = gXMLdbservice.ExecuteQuery(gGroupname, gUserName, gPassword, strList)
                Next i

            End If

        End If
        ' Updated whether or not anything was archived, so the daily check does not repeat today.
        gLastArcCheck = Now
    End Function

    ''' <summary>
    ''' Gives each job that has no CompleteDate and no usable assignee to the person of lowest
    ''' RankNo who has the job's type and zone and is not on holiday that day. An assignee who is on
    ''' holiday on the job's date is cleared first, so the job is allocated again. All changes go
    ''' back in one update, and an SMS is queued per allocation when the SMS connection opened.
    ''' </summary>
    Private Function DoAllocate() As Boolean
        Dim DSjobs, DSjobTypeIDs, DSholidays As DataSet
        Dim DVjobs, DVjobTypeIDs, DVholidays As DataView
        Dim strQuery As String
        Dim strFilter As String
        Dim strUser As String
        Dim i, x, ZoneNo As Integer
        Dim jobLat, jobLong As Double
        Dim DateNumber, JobDateNumber As Integer
        Dim strError As String
        Dim REsult As Integer
        Dim JobDate As Date
        Dim cn As New SqlConnection
        Dim SMSisON As Boolean = False
        Dim FromEmail As String = ""
        DoAllocate = False
        ' The return value decides both whether AddSMS is called for each allocation and whether
        ' cn is closed at the end.
        SMSisON = OpenSMScon(cn, FromEmail)
        gActivity = "Allocate"
        ' Today's OLE Automation day number. Fix drops the time-of-day fraction.
        DateNumber = Fix(Today.ToOADate())

        'read all person properties
        strQuery = "SELECT UserName, JobTypeID, ZoneID, RankNo FROM PersonJobTypes;"
        DSjobTypeIDs = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, strQuery)
        ' Sorted by RankNo ascending, so under any filter the loop below tries lower-ranked
        ' numbers first.
        DVjobTypeIDs = New DataView(DSjobTypeIDs.Tables(0), "", "RankNo", DataViewRowState.CurrentRows)
        ' Only holidays from today onward are loaded, which is enough because every job date is
        ' moved to today or later.
        strQuery = "SELECT Username, DateNumber FROM PersonHolidays WHERE (DateNumber>=" & DateNumber.ToString & ");"
        DSholidays = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, strQuery)
        DVholidays = New DataView(DSholidays.Tables(0), "", "DateNumber", DataViewRowState.CurrentRows)

        DSjobs = New DataSet
        strQuery = "SELECT JobNo, ReqDate, JobTypeID, AssignedTo, AssignedDate, latitude, longitude" & _
        " FROM Jobs WHERE (CompleteDate Is Null);"
        DSjobs = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, strQuery)

        ' Jobs are handled in ReqDate order, so earlier requests are allocated first.
        DVjobs = New DataView(DSjobs.Tables(0), "", "ReqDate", DataViewRowState.CurrentRows)
        For i = 0 To DVjobs.Count - 1
            ' The date a job is allocated for. A null ReqDate, or one in the past, becomes today.
            ' For example, a ReqDate three days ago gives today's day number.
            If IsDBNull(DVjobs(i)("ReqDate")) Then
                JobDateNumber = DateNumber
            Else
                JobDate = DVjobs(i)("ReqDate")
                JobDateNumber = Fix(JobDate.ToOADate())
                If JobDateNumber < DateNumber Then JobDateNumber = DateNumber
            End If
            If IsDBNull(DVjobs(i)("AssignedTo")) Then
                strUser = ""
            Else
                strUser = DVjobs(i)("AssignedTo")
            End If
            If strUser <> "" Then
                ' Single quotes are doubled because the user name sits inside a quoted string
                ' literal in the DataView filter expression.
                strFilter = "(Username = '" & strUser.Replace("'", "''") & "') AND (DateNumber = " & JobDateNumber.ToString & ")"
                DVholidays.RowFilter = strFilter
                ' The assignee is off on the job's date, so the job is cleared and falls into the
                ' allocation branch below.
                If DVholidays.Count > 0 Then
                    strUser = ""
                    DVjobs(i)("AssignedTo") = ""
                End If
            End If
            ' Any job that reaches this branch makes the function return True and causes the final
            ' update, even when no person can be found.
            If strUser = "" Then
                DoAllocate = True
                BtnAllocate.Checked = True
                Application.DoEvents()
                If IsDBNull(DVjobs(i)("latitude")) Then
                    jobLat = 0
                Else
                    jobLat = DVjobs(i)("latitude")
                End If
                If IsDBNull(DVjobs(i)("longitude")) Then
                    jobLong = 0
                Else
                    jobLong = DVjobs(i)("longitude")
                End If
                ' A job with a missing or zero coordinate is matched on job type alone, in any
                ' zone, and ZoneNo 0 keeps the zone out of the failure message.
                If jobLat = 0 Or jobLong = 0 Then
                    ZoneNo = 0
                    strFilter = "JobTypeID = " & DVjobs(i)("JobTypeID").ToString
                Else
                    ZoneNo = GetZoneNo(jobLat, jobLong)
                    strFilter = "(JobTypeID = " & DVjobs(i)("JobTypeID").ToString
                    strFilter = strFilter & ") AND (ZoneID = " & ZoneNo.ToString & ")"
                End If
                DVjobTypeIDs.RowFilter = strFilter
                ' The first candidate in rank order without a holiday row on the job's date is
                ' taken. If every candidate is away, strUser stays empty.
                For x = 0 To DVjobTypeIDs.Count - 1
                    strFilter = "(Username = '" & DVjobTypeIDs(x)("Username").ToString.Replace("'", "''") & "') AND (DateNumber = " & _
                    JobDateNumber.ToString & ")"
                    DVholidays.RowFilter = strFilter
                    If DVholidays.Count = 0 Then
                        strUser = DVjobTypeIDs(x)("Username")
                        DVjobs(i)("AssignedTo") = strUser
                        DVjobs(i)("AssignedDate") = Now
                        Exit For
                    End If
                Next
                ' A job that cannot be allocated is only reported in the status label, not in the
                ' log, and it stays unassigned for the next run.
                If strUser = "" Then
                    JobDate = Date.FromOADate(JobDateNumber)
                    strError = "Cannot allocate Job " & DVjobs(i)("JobNo").ToString
                    strError = strError & " JobTypeID " & DVjobs(i)("JobTypeID").ToString
                    strError = strError & " on " & JobDate.ToShortDateString
                    If ZoneNo > 0 Then strError = strError & ", Zone " & ZoneNo.ToString
                    LblMsg.Text = strError
                Else
                    JobDate = Date.FromOADate(JobDateNumber)
                    strError = "TasktypeID  " & DVjobs(i)("JobTypeID").ToString & " allocated to " & strUser & " on " & JobDate.ToShortDateString
                    AddToLog(strError)
                    If SMSisON Then
                        AddSMS(cn, DVjobs(i), FromEmail)
                    End If

                End If
            End If
        Next i
        ' One UpdateData call sends every change made to DSjobs, including assignments cleared for
        ' holidays, together with the select text used to read them.
        If DoAllocate Then
            REsult = gXMLdbservice.UpdateData(gGroupname, gUserName, gPassword, strQuery, DSjobs)
        End If
        'close the SMS connection
        If SMSisON Then
            cn.Close()
            cn.Dispose()
        End If

        ' Set whether or not anything was allocated, which restarts the wait used by the tick when
        ' there were no imports.
        gLastAllocate = Now
    End Function


    ''' <summary>
    ''' Completes jobs that need no input. The grouped query picks jobs past their ReqDate with no
    ''' CompleteDate whose template rows all have InputboxType 'L', because both the minimum and the
    ''' maximum equal 'L'. Each job is then read alone, stamped "Auto Complete" with the current
    ''' time, and written back. Errors are logged and end the pass.
    ''' </summary>
    Private Sub AutoComplete()
        gActivity = "Auto Complete"
        Dim qd As String
        Dim DSjobs As DataSet
        Dim i, res, jobno As Integer
        Dim DSjob As DataSet

        Try
            qd = "Select Jobs.JobNo"
            qd = qd & " FROM Jobs INNER JOIN JobTemplates ON Jobs.JobTypeID = JobTemplates.JobTypeID"
            qd = qd & " WHERE(((Jobs.ReqDate) < Now()) And ((Jobs.CompleteDate) Is Null))"
            qd = qd & " GROUP BY Jobs.JobNo"
            qd = qd & " HAVING (((Min(JobTemplates.InputboxType))='L') AND ((Max(JobTemplates.InputboxType))='L'));"
            DSjobs = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, qd)
            For i = 0 To DSjobs.Tables(0).Rows.Count - 1
                jobno = DSjobs.Tables(0).Rows(i)("JobNo")
                qd = "Select JobNo, JobStatus, CompleteDate From Jobs Where (JobNo = " & jobno.ToString & ");"
                DSjob = New DataSet
                DSjob = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, qd)
                ' The job number came from the query above, so the single-job read is expected to
                ' return one row.
                DSjob.Tables(0).Rows(0)("JobStatus") = "Auto Complete"
                DSjob.Tables(0).Rows(0)("CompleteDate") = Now
                res = gXMLdbservice.UpdateData(gGroupname, gUserName, gPassword, qd, DSjob)
            Next
        Catch ex As Exception
            LblMsg.Text = ex.Message
            AddToLog(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Handles jobs that are complete but not yet linked onward. For each one, the first matching
    ''' business rule creates a follow-up job; if no rule matches, NextJobNo is set to 0. Every
    ''' export rule that matches then runs. New jobs are saved in one batch, and parent jobs are
    ''' linked to their children by PrevJobNo. Runs at most once per minute boundary.
    ''' </summary>
    Private Function ReceivedDone() As Boolean
        Dim Strg, strError As String

        Dim DSRemote, DSjobExport As DataSet
        Dim i, x, z, zz, res, ExistingJobNo, NextJobNo, ExDays, NewJobTypeID As Integer
        Dim dvjob As DataView
        Dim drTarget As DataRow
        Dim JobsCreated, ExportsCreated As Integer
        Dim JobInfo() As String
        Dim JobInfoArray() As JobInfoField
        Dim CurrentJobInfo As String
        Dim CurrentJobTypeID As Integer
        Dim DSRules, DSExportRules As DataSet
        Dim DVExportRuleList As DataView
        Dim blRuleMatch As Boolean
        Dim strRuleVal, strMethod As String
        Dim CurrentRuleNo, HeaderField As Integer
        Dim NewDate As DateTime
        Dim DSjob As DataSet
        Dim strField, FunctionName, ParameterList, ParameterVal As String
        Dim ParameterArray(), ValueArray() As String
        Dim ParamCount As Integer
        Dim ErrorMessage As String
        ReceivedDone = False
        gActivity = "Completed Jobs"
        ' DateDiff by minute is 0 within the same clock minute, so this exits until the minute
        ' changes after the last run.
        If DateDiff(DateInterval.Minute, gLastWebCheck, Now) <= 0 Then Exit Function
        ' The result is judged only by the connection state checked below.
        OpenConRemote(1)

        If ConRemote.State <> ADODB.ObjectStateEnum.adStateOpen Then
            strError = "Cannot open remote database"
            AddToLog(strError)
            LblMsg.Text = strError
            Exit Function
        End If

        Strg = "SELECT Jobs.*"
        ' Completed jobs (CompleteDate after day number 2) that are not cancelled and have no
        ' NextJobNo yet.
        Strg = Strg & " FROM Jobs WHERE (CompleteDate>2) AND (NextJobNo Is Null) AND (JobStatus <> 'Cancelled');"
        DSRemote = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, Strg)
        JobsCreated = 0
        ExportsCreated = 0
        If DSRemote.Tables(0).Rows.Count > 0 Then
            ReceivedDone = True
            BtnBrules.Checked = True
            Application.DoEvents()
            Dim dvRules As New DataView

            Try

                dvjob = New DataView(DSRemote.Tables(0), "", "", DataViewRowState.CurrentRows)

                ' JobNo 0 returns no rows but gives a table with the Jobs columns. It is cleared
                ' and then used to collect the follow-up rows created below.
                Strg = "Select Jobs.*"
                Strg = Strg & " FROM Jobs WHERE (JobNo=0);"
                DSjobExport = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, Strg)
                DSjobExport.Tables(0).Clear()
                For x = 0 To dvjob.Count - 1
                    ' Column 0 of the Jobs row is taken as the job's number.
                    ExistingJobNo = dvjob(x)(0)
                    LblMsg.Text = "Completing Job " & (x + 1).ToString & " of " & dvjob.Count.ToString
                    Application.DoEvents()
                    CurrentJobTypeID = dvjob(x)("JobTypeID")
                    ' The query only returns rows with a null NextJobNo, so this is -1 for each
                    ' job, and both the follow-up block and the export block below run.
                    If IsDBNull(dvjob(x)("NextJobNo")) Then
                        NextJobNo = -1
                    Else
                        NextJobNo = dvjob(x)("NextJobNo")
                    End If
                    If IsDBNull(dvjob(x)("JobInfo")) Then
                        CurrentJobInfo = ""
                    Else
                        CurrentJobInfo = dvjob(x)("JobInfo")
                    End If
                    Dim JobCopied As Boolean = False
                    NewJobTypeID = 0
                    ExDays = 0
                    If NextJobNo <= 0 Then
                        'follow-up job to be created here

                        'read header fields and record them
                        If CurrentJobInfo = "" Then
                            ' With no JobInfo, a single "." stands in. It has no "=", so the one
                            ' array entry keeps header 0 and an empty value.
                            ReDim JobInfo(0)
                            JobInfo(0) = "."
                        Else
                            ' JobInfo is a list of "HeaderID=value" entries, each ending in "|",
                            ' as DoImport builds it. For example, "12=YES|15=NO|" splits into
                            ' three parts, the last one empty.
                            JobInfo = Split(CurrentJobInfo, "|")
                        End If

                        If JobInfo.Length > 1 Then
                            ' One fewer entry than split parts, which drops the empty part after
                            ' the final "|". In the example above that gives entries 0 and 1.
                            ReDim JobInfoArray(JobInfo.Length - 2)
                        Else
                            ' A single part means no "|" was present. One entry with header 0 is
                            ' made, and the loop below fills it only if that part contains "=".
                            ReDim JobInfoArray(0)
                            JobInfoArray(0).HeaderID = 0
                            JobInfoArray(0).InfoValue = ""

                        End If
                        For i = 0 To UBound(JobInfoArray)
                            ' InStr is 1-based. "12=YES" gives 3, so Mid takes "12" as the header
                            ' and everything after the "=" as the value.
                            zz = InStr(1, JobInfo(i), "=", CompareMethod.Text)
                            If zz > 0 Then
                                ' Val reads the leading number and yields 0 when there is none,
                                ' which makes the entry match any rule's header.
                                JobInfoArray(i).HeaderID = Val(Mid(JobInfo(i), 1, zz - 1))
                                JobInfoArray(i).InfoValue = Mid(JobInfo(i), zz + 1)
                            End If
                        Next

                        'search for rules and create new jobs
                        DSRules = New DataSet
                        ' Rules for the completed job's type, tried in RuleNo order. The first
                        ' rule that matches any entry decides the follow-up type and delay.
                        Strg = "SELECT RuleNo, ToJobTypeID, HeaderID, InfoValue, Method, DelayDays"
                        Strg = Strg & " FROM Brules WHERE (FromJobTypeID = " & CurrentJobTypeID.ToString & ")"
                        Strg = Strg & " ORDER BY RuleNo;"

                        DSRules = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, Strg)
                        dvRules = New DataView(DSRules.Tables(0), "", "", DataViewRowState.CurrentRows)

                        If dvRules.Count > 0 Then
                            For z = 0 To dvRules.Count - 1
                                For i = 0 To UBound(JobInfoArray)
                                    ' An entry matches a rule by header ID, or for any rule when
                                    ' its own header is 0.
                                    If (JobInfoArray(i).HeaderID = dvRules(z)("HeaderID")) _
                                    Or (JobInfoArray(i).HeaderID = 0) Then
                                        ' Both the job value and the rule value are upper-cased,
                                        ' so the comparison ignores case. The rule's Method is
                                        ' passed to RuleMatch as it is.
                                        blRuleMatch = RuleMatch(UCase(JobInfoArray(i).InfoValue), UCase(dvRules(z)("InfoValue")), dvRules(z)("Method"))
                                        If blRuleMatch Then
                                            JobCopied = True
                                            NewJobTypeID = dvRules(z)("ToJobTypeID")
                                            ExDays = dvRules(z)("DelayDays")
                                            Exit For
                                        End If
                                    End If
                                Next
                                If JobCopied Then

                                    Exit For
                                End If
                            Next
                        End If

                        ' Builds the follow-up row from a fresh read of the completed job.
                        If JobCopied Then
                            'Create a new job template
                            Strg = "SELECT Jobs.*"
                            Strg = Strg & " FROM Jobs WHERE (JobNo=" & ExistingJobNo.ToString & ");"
                            DSjob = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, Strg)
                            If DSjob.Tables(0).Rows.Count > 0 Then
                                drTarget = DSjobExport.Tables(0).NewRow
                                ' Column 0 (the job number) is skipped, and null values are left
                                ' unset, so only fields accepted by IsTransferField and holding a
                                ' value are carried over.
                                For i = 1 To DSjob.Tables(0).Columns.Count - 1
                                    If IsTransferField(DSjob.Tables(0).Columns(i).ColumnName) Then
                                        If Not IsDBNull(DSjob.Tables(0).Rows(0)(i)) Then
                                            drTarget(i) = DSjob.Tables(0).Rows(0)(i)
                                        End If
                                    End If
                                Next
                                drTarget("JobTypeID") = NewJobTypeID
                                drTarget("JobStatus") = "NEW"
                                ' The follow-up is due DelayDays after today, not after the old
                                ' ReqDate. For example, DelayDays 3 makes it due three days from
                                ' today.
                                NewDate = DateAdd(DateInterval.Day, ExDays, Today)
                                drTarget("ReqDate") = NewDate
                                ' PrevJobNo is what the link update at the end uses to write this
                                ' job's number into the parent's NextJobNo.
                                drTarget("PrevJobNo") = ExistingJobNo
                                drTarget("JobInfo") = TransferLabels(CurrentJobTypeID, NewJobTypeID, DSjob.Tables(0).Rows(0)("JobInfo").ToString)
                                DSjobExport.Tables(0).Rows.Add(drTarget)
                                JobsCreated = JobsCreated + 1
                                AddToLog("Creating follow-Up Job " & JobsCreated.ToString)
                                Application.DoEvents()
                            End If
                        Else
                            'no more follow-up jobs. Set nextjobno to 0
                            Strg = "Update Jobs Set NextJobNo = 0 Where (JobNo = " & ExistingJobNo.ToString & ");"
                            Strg = gXMLdbservice.ExecuteQuery(gGroupname, gUserName, gPassword, Strg)
                            dvjob(x)("NextJobNo") = 0

                        End If
                    End If
                    ' Export rules for the job's type with ExportRuleNo 0 or above, run in order.
                    ' Unlike follow-up rules, every matching rule runs, not only the first.
                    If NextJobNo < 0 Then
                        'exports here
                        Strg = "SELECT ExportRuleNo, FunctionName, ParameterList, HeaderID, InfoValue, Method"
                        Strg = Strg & " FROM ExportRules WHERE (JobTypeID = " & CurrentJobTypeID.ToString & ") and (ExportRuleNo >= 0)"
                        Strg = Strg & " ORDER BY ExportRuleNo;"

                        DSExportRules = New DataSet
                        DSExportRules = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, Strg)
                        DVExportRuleList = New DataView(DSExportRules.Tables(0), "", "", DataViewRowState.CurrentRows)
                        'Figure out HeaderID and infovalue for this rule
                        If DVExportRuleList.Count > 0 Then
                            For CurrentRuleNo = 0 To DVExportRuleList.Count - 1
                                blRuleMatch = False
                                FunctionName = DVExportRuleList(CurrentRuleNo)("FunctionName")
                                ParameterList = DVExportRuleList(CurrentRuleNo)("ParameterList")
                                ' A null HeaderID, InfoValue or Method makes the rule match
                                ' unconditionally, and the job value is then not looked at.
                                If IsDBNull(DVExportRuleList(CurrentRuleNo)("HeaderID")) Then
                                    HeaderField = 0
                                    blRuleMatch = True
                                Else
                                    HeaderField = DVExportRuleList(CurrentRuleNo)("HeaderID")
                                End If
                                If IsDBNull(DVExportRuleList(CurrentRuleNo)("InfoValue")) Then
                                    strRuleVal = ""
                                    blRuleMatch = True
                                Else
                                    strRuleVal = DVExportRuleList(CurrentRuleNo)("InfoValue")
                                End If
                                If IsDBNull(DVExportRuleList(CurrentRuleNo)("Method")) Then
                                    strMethod = ""
                                    blRuleMatch = True
                                Else
                                    strMethod = DVExportRuleList(CurrentRuleNo)("Method")
                                End If
                                If blRuleMatch = False Then
                                    ' Otherwise the value stored under the rule's header in the
                                    ' job's JobInfo is compared by RuleMatch without upper-casing.
                                    strField = GetInfoVal(CurrentJobInfo, HeaderField)
                                    blRuleMatch = RuleMatch(strField, strRuleVal, strMethod)
                                End If


                                If blRuleMatch Then
                                    ParameterVal = ""

                                    If Trim(ParameterList) <> "" Then
                                        'read all field values from the stream
                                        ParameterArray = Split(ParameterList, ",")
                                        ReDim ValueArray(UBound(ParameterArray))
                                        For ParamCount = 0 To UBound(ParameterArray)
                                            ParameterArray(ParamCount) = Trim(ParameterArray(ParamCount))
                                            If ParameterArray(ParamCount).StartsWith("(") Then
                                                ' Mid from position 2 for Len - 2 characters takes
                                                ' the text inside the brackets: "(ABC)" has length
                                                ' 5, which gives "ABC".
                                                ValueArray(ParamCount) = Mid(ParameterArray(ParamCount), 2, Len(ParameterArray(ParamCount)) - 2)
                                            Else
                                                ValueArray(ParamCount) = GetFieldValue(ExistingJobNo, ParameterArray(ParamCount))
                                                ' A missing field is only logged, and the marker
                                                ' text "ERR_NOT FOUND" is still passed on as the
                                                ' value.
                                                If ValueArray(ParamCount) = "ERR_NOT FOUND" Then
                                                    ErrorMessage = "Cannot find a value for field '" & ParameterArray(ParamCount) _
                                                    & "' In job " & ExistingJobNo.ToString
                                                    AddToLog(ErrorMessage)
                                                End If
                                            End If

                                        Next
                                        ' Values are joined back with commas in parameter order.
                                        ' An empty list passes an empty string to ExecuteExternal.
                                        ParameterVal = ValueArray(0)
                                        For ParamCount = 1 To UBound(ParameterArray)
                                            ParameterVal = ParameterVal & "," & ValueArray(ParamCount)
                                        Next
                                    End If
                                    ExecuteExternal(FunctionName, ParameterVal)
                                    ExportsCreated = ExportsCreated + 1
                                    Application.DoEvents()

                                End If
                            Next
                        End If

                    End If
                Next
                ' All follow-up rows are saved in one call. A row count different from the number
                ' created is logged but not retried.
                If JobsCreated > 0 Then
                    Strg = "SELECT Jobs.*"
                    Strg = Strg & " FROM Jobs WHERE (JobNo=0);"

                    res = gXMLdbservice.UpdateData(gGroupname, gUserName, gPassword, Strg, DSjobExport)
                    If res <> JobsCreated Then
                        Strg = res.ToString & " new jobs added, but " & JobsCreated.ToString & " rows were expected."
                        AddToLog(Strg)
                    End If
                End If

                'update links
                Strg = "UPDATE Jobs AS Jobs_1 INNER JOIN Jobs ON Jobs_1.PrevJobNo = Jobs.JobNo SET Jobs.NextJobNo = [Jobs_1].[JobNo]"
                Strg = Strg & " WHERE (Jobs_1.PrevJobNo > 0) AND (Jobs.NextJobNo is null);"
                Strg = gXMLdbservice.ExecuteQuery(gGroupname, gUserName, gPassword, Strg)
                LblMsg.Text = "..."
            Catch ex As Exception
                AddToLog(ex.Message)
            End Try

        End If
        ' Stamped on every run that got past the connection check, so the once-per-minute throttle
        ' restarts.
        gLastWebCheck = Now
    End Function


    ''' <summary>
    ''' Runs at most once every 10 minute boundaries. For projects that have started and are not
    ''' complete, it moves running activities whose jobs are all complete to status 2, and moves
    ''' waiting activities with prerequisites met to status 1. It then runs the import linked to
    ''' each running activity, with the project's link fields substituted into the query.
    ''' </summary>
    Private Function DoProjectImport() As Boolean
        Dim qd, strSQLquery, strresults As String
        Dim DSconActs, DSimportDef, dsProjectActs As DataSet
        Dim DVconActs, DVactImportDef, DVnewProjectActs As DataView
        Dim ProjectNumber, DVcount, i As Integer
        Dim activeExists As Boolean
        Dim ActivityCode As String
        Dim CurrentDate As DateTime
        Dim DateNumber As Integer

        DoProjectImport = False
        gActivity = "Project Import"
        ' Exits while 9 or fewer minute boundaries have passed since the last run.
        If DateDiff(DateInterval.Minute, gLastProjectImport, Now) <= 9 Then Exit Function

        CurrentDate = Today
        DateNumber = Fix(CurrentDate.ToOADate())

        strSQLquery = "SELECT Projects.ProjectNumber, ProjectActivities.ActivityCode, ProjectActivities.Status, Projects.LinkField1, Projects.LinkField2, Projects.LinkField3"
        strSQLquery = strSQLquery & " FROM Projects INNER JOIN ProjectActivities ON Projects.ProjectNumber = ProjectActivities.ProjectNumber"
        ' Only projects whose planned start is today or earlier and that are still marked
        ' incomplete.
        strSQLquery = strSQLquery & " WHERE (((Projects.PlannedStartDate)<=" & DateNumber.ToString & ") AND ((Projects.IsComplete)=0));"
        dsProjectActs = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, strSQLquery)
        DVnewProjectActs = New DataView(dsProjectActs.Tables(0), "", "", DataViewRowState.CurrentRows)

        'normally there will be one projectno and one activity code
        'READ ALL ACTIVITIES WITH PROJECT STATUS = 1 (running). IF ALL JOBS WITH THIS ACTIVITY COMPLETED, SET STATUS TO '2'
        ' A changed Status takes the row out of the filtered view, so these loops go from the last row.
        DVnewProjectActs.RowFilter = "Status = 1"
        For i = DVnewProjectActs.Count - 1 To 0 Step -1
            ProjectNumber = DVnewProjectActs(i)("ProjectNumber")
            ActivityCode = DVnewProjectActs(i)("ActivityCode")
            ' If Not activity completed, see if any dependent (prerequisite)activities are complete
            strSQLquery = "SELECT JobNo,  CompleteDate FROM Jobs"
            strSQLquery &= " WHERE ((ProjectNumber=" & ProjectNumber.ToString & ") AND ( Jobs.ActivityCode ='" & _
            ActivityCode.Replace("'", "''") & "'));"
            DSconActs = New DataSet
            DSconActs = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, strSQLquery)
            DVcount = DSconActs.Tables(0).Rows.Count
            ' An activity with no jobs yet stays running. It moves to status 2 only when every one
            ' of its jobs has a completion date in the filter below.
            If DVcount > 0 Then
                ' Completed after day number 2, 1 January 1900.
                DVconActs = New DataView(DSconActs.Tables(0), "CompleteDate > #1/1/1900#", "", DataViewRowState.CurrentRows)
                If DVconActs.Count = DVcount Then
                    'all jobs are complete. Complete activity
                    DVnewProjectActs(i)("Status") = 2
                    qd = "Update ProjectActivities Set Status = 2 Where ((ProjectNumber = " & ProjectNumber.ToString _
                    & ")"
                    qd = qd & " AND (ActivityCode = '" & ActivityCode.Replace("'", "''") & "'));"
                    strresults = gXMLdbservice.ExecuteQuery(gGroupname, gUserName, gPassword, qd)
                End If
            End If
        Next
        'check new activities and see if prerequisites are complete
        DVnewProjectActs.RowFilter = "Status = 0"
        For i = DVnewProjectActs.Count - 1 To 0 Step -1
            ProjectNumber = DVnewProjectActs(i)("ProjectNumber")
            ActivityCode = DVnewProjectActs(i)("ActivityCode")
            'see if there are any prerequisites complete
            activeExists = CheckPreRequisites(ProjectNumber, ActivityCode)
            If activeExists Then
                'Set activity status to 1 (running)
                DVnewProjectActs(i)("Status") = 1
                qd = "Update ProjectActivities Set Status = 1 Where ((ProjectNumber = " & ProjectNumber.ToString _
                & ")"
                qd = qd & " AND (ActivityCode = '" & ActivityCode.Replace("'", "''") & "'));"
                strresults = gXMLdbservice.ExecuteQuery(gGroupname, gUserName, gPassword, qd)
            End If


        Next
        'import data for all active jobs
        DVnewProjectActs.RowFilter = "Status = 1"
        For i = 0 To DVnewProjectActs.Count - 1
            ProjectNumber = DVnewProjectActs(i)("ProjectNumber")
            ActivityCode = DVnewProjectActs(i)("ActivityCode")
            'find import definition
            strSQLquery = "SELECT ImportDefs.ImportDefNo, ImportDefs.ImportName, ImportDefs.DataDestNo, ImportDefs.Query, ImportDefs.Frequency"
            strSQLquery = strSQLquery & " FROM ActivityNames INNER JOIN ImportDefs ON ActivityNames.ImportDefNo = ImportDefs.ImportDefNo"
            strSQLquery = strSQLquery & " WHERE (((ActivityNames.ActivityCode)='" & ActivityCode.Replace("'", "''") & "'));"
            DSimportDef = New DataSet
            DSimportDef = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, strSQLquery)
            DVactImportDef = New DataView(DSimportDef.Tables(0), "", "", DataViewRowState.CurrentRows)
            ' Only the first import definition linked to the activity code is used. An activity with
            ' none imports nothing.
            If DVactImportDef.Count = 0 Then Continue For
            strSQLquery = DVactImportDef(0)("Query")
            ' Placeholders {1} to {3} in the stored query are replaced with the project's
            ' LinkField1 to LinkField3, with single quotes doubled for SQL. For example, {1} with
            ' LinkField1 "AB'C" becomes AB''C.
            If strSQLquery.Contains("{1}") Then strSQLquery = strSQLquery.Replace("{1}", CStr(DVnewProjectActs(i)("LinkField1")).Replace("'", "''"))
            If strSQLquery.Contains("{2}") Then strSQLquery = strSQLquery.Replace("{2}", CStr(DVnewProjectActs(i)("LinkField2")).Replace("'", "''"))
            If strSQLquery.Contains("{3}") Then strSQLquery = strSQLquery.Replace("{3}", CStr(DVnewProjectActs(i)("LinkField3")).Replace("'", "''"))
            ' DoImport reads the query from the view row, so the substituted text is written back
            ' into it.
            DVactImportDef(0)("Query") = strSQLquery

            ' Project imports always create jobs and pass MustDelete True. The project and
            ' activity are stamped on each new job.
            DoImport(DVactImportDef, 0, ProjectNumber, ActivityCode, True, True)
            DoProjectImport = True
        Next
        gLastProjectImport = Now
    End Function

    ''' <summary>
    ''' Every three hours, re-runs each import definition whose LastDate is more than 180 minutes
    ''' old, with job creation off. This refreshes the saved dataset on the web and the mapping of
    ''' existing jobs. LastDate is not changed on this path, so a definition that is never imported
    ''' on schedule is picked up in every snapshot round.
    ''' </summary>
    Public Sub SaveImports()
        Dim i As Integer
        Dim dtLastLast As DateTime
        If DateDiff(DateInterval.Minute, LastImportSaved, Now) <= 180 Then Exit Sub
        gActivity = "Import snapshots"
        ' DoNextImport leaves the "Frequency > 0" filter on. Clearing it includes definitions with
        ' frequency 0, and DoImport is given row numbers under this same filter.
        DVImportDefs.RowFilter = ""
        For i = 0 To DVImportDefs.Count - 1
            dtLastLast = DVImportDefs(i)("LastDate")
            If DateDiff(DateInterval.Minute, dtLastLast, Now) > 180 Then
                'do import
                DoImport(DVImportDefs, i, 0, "", False, False)
            End If
        Next
        LastImportSaved = Now
    End Sub

    ''' <summary>
    ''' Runs each import definition with a positive Frequency when it is due. Returns True if any
    ''' import was started.
    ''' </summary>
    Private Function DoNextImport() As Boolean
        Dim dtLastLast As DateTime
        Dim intfrequency As Integer
        Dim tod As Date
        Dim blCompleteDelete As Boolean
        Dim MinuteLimit, i As Integer
        DoNextImport = False
        gActivity = "Next Import"
        DVImportDefs.RowFilter = "Frequency > 0"
        For i = 0 To DVImportDefs.Count - 1
            intfrequency = DVImportDefs(i)("Frequency")
            ' A value of 100 or more means the same schedule as the value minus 100, but without
            ' deleting unmatched jobs. For example, 103 means hourly and keeps existing jobs.
            If intfrequency >= 100 Then
                intfrequency = intfrequency - 100
                blCompleteDelete = False
            Else
                blCompleteDelete = True
            End If
            dtLastLast = DVImportDefs(i)("LastDate")
            ' Frequency 4 or more runs once more than one minute boundary has passed. Frequency 3
            ' runs in the next clock hour: with the last run at 10:15 the limit is 45, and the
            ' first tick from 11:01 passes it.
            If intfrequency > 2 Then
                If intfrequency > 3 Then
                    MinuteLimit = 1
                Else
                    MinuteLimit = 60 - dtLastLast.Minute
                End If

                If DateDiff(DateInterval.Minute, dtLastLast, Now) > MinuteLimit Then
                    DoNextImport = True
                    DoImport(DVImportDefs, i, 0, "", True, blCompleteDelete)

                End If
            Else
                ' Daily schedules compare only the day of the month with today's. Frequency 1 runs
                ' on the first tick of a new day, and frequency 2 on the first tick after 630
                ' minutes past midnight, which is 10:30, so from 10:31.
                If dtLastLast.Day <> Today.Day Then
                    If intfrequency = 1 Then
                        DoNextImport = True
                        DoImport(DVImportDefs, i, 0, "", True, blCompleteDelete)
                    ElseIf intfrequency = 2 Then
                        tod = Now
                        If ((tod.Hour * 60) + Now.Minute) > 630 Then
                            DoNextImport = True
                            DoImport(DVImportDefs, i, 0, "", True, blCompleteDelete)

                        End If
                    End If

                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Runs the stored query of one import definition against its remote data destination through
    ''' ADODB and copies the rows into a DataSet. It removes duplicate keys, maps rows to existing
    ''' jobs and saves the set to the web as workgroup_ImportName.xml. When MustImport is set, it
    ''' also creates a NEW job for every unmapped row from the definition's field mapping. Any error
    ''' is logged and the recordset is closed.
    ''' </summary>
    Private Sub DoImport(ByRef DVPassed As DataView, ByVal RowNo As Integer, ByVal ProjectNumber As Integer, _
        ByVal ActivityCode As String, ByVal MustImport As Boolean, ByVal MustDelete As Boolean)
        Dim DataDestNo, zz, res, ExportNumber As Integer
        Dim strName, strColName, strDMname, strContext As String
        Dim DSremote, dsImportMapping As DataSet
        Dim DTremote As DataTable
        Dim RSremote As New ADODB.Recordset
        Dim AreaIDField As Integer = -1
        Dim NewAreaID As String
        Dim SearchField As String = ""
        Dim strQuery As String
        Dim DVmapping As DataView
        Dim ActiveHeader, HeaderID, CancelledJobs As Integer
        Dim lblResult As String
        Dim DataOf As Type
        Dim AssessmentTaskTypeID As Integer
        Dim DSjobs, DSimports As DataSet
        Dim i As Integer

        If ProjectNumber > 0 Then
            gActivity = "Project Measurement: Project " & ProjectNumber.ToString
        ElseIf MustImport Then
            gActivity = "Scheduled Import"
        Else
            gActivity = "Snapshot Import"
        End If
        Try
            BtnImport.Checked = True

            ' Selects the remote connection for this definition's data destination before the
            ' query is opened on ConRemote.
            DataDestNo = DVPassed(RowNo)("DataDestNo")
            OpenConRemote(DataDestNo)
            lblImport.Text = DVPassed(RowNo)("ImportName")

            strName = gGroupname & "_" & DVPassed(RowNo)("ImportName") & ".xml"
            Application.DoEvents()
            strQuery = DVPassed(RowNo)("Query")
            DSremote = New DataSet
            Grid1.Columns.Clear()

            ' A forward-only, read-only recordset is enough because it is read once from start to
            ' end.
            RSremote.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            RSremote.LockType = ADODB.LockTypeEnum.adLockReadOnly
            RSremote.Open(strQuery, ConRemote)
            DTremote = New DataTable("RemoteSet")
            For zz = 0 To RSremote.Fields.Count - 1
                ' Each column name is prefixed with its position, for example "0_Street", so names
                ' stay unique and the mapping's SetColNo can index columns by position.
                strColName = zz.ToString & "_" & RSremote.Fields(zz).Name
                DataOf = ToSystemType(RSremote.Fields(zz).Type)
                DTremote.Columns.Add(strColName, DataOf)
            Next
            ' An extra last column for the existing job a row maps to. It is left null here.
            strColName = "Mapped_JobNo"
            DataOf = ToSystemType(ADODB.DataTypeEnum.adInteger)
            DTremote.Columns.Add(strColName, DataOf)
            DSremote.Tables.Add(DTremote)
            ' Null fields are not assigned, so they remain DBNull in the new row.
            While RSremote.EOF = False
                Dim drSource As DataRow = DSremote.Tables(0).NewRow
                For zz = 0 To RSremote.Fields.Count - 1
                    If Not IsDBNull(RSremote.Fields(zz).Value) Then
                        drSource(zz) = RSremote.Fields(zz).Value
                    End If
                Next
                DSremote.Tables(0).Rows.Add(drSource)
                RSremote.MoveNext()
            End While

            RSremote.Close()
            Dim DVremote As New DataView(DSremote.Tables(0), "", "", DataViewRowState.CurrentRows)
            Grid1.DataSource = DVremote
            strQuery = "SELECT ImportDefNo, FieldNo, JobsFieldName, SetColNo, Formula FROM ImportDefFields WHERE (ImportDefNo = " _
            & DVPassed(RowNo)("ImportDefNo").ToString & ");"
            dsImportMapping = New DataSet
            dsImportMapping = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, strQuery)

            DVmapping = New DataView(dsImportMapping.Tables(0), "", "", DataViewRowState.CurrentRows)

            ' The mapping for PremiseID gives the key column that is used to remove duplicates and
            ' to match existing jobs.
            For zz = 0 To DVmapping.Count - 1
                If DVmapping(zz)("JobsFieldName") = "PremiseID" Then
                    AreaIDField = DVmapping(zz)("SetColNo")
                    SearchField = DSremote.Tables(0).Columns(AreaIDField).ColumnName
                    Exit For
                End If
            Next
            ' The mapping for JobTypeID either names a source column or, when SetColNo is
            ' negative, holds a fixed type number in Formula, read with Val.
            Dim JobTypeIDcol As Integer = -1
            For zz = 0 To DVmapping.Count - 1
                If DVmapping(zz)("JobsFieldName") = "JobTypeID" Then
                    JobTypeIDcol = DVmapping(zz)("SetColNo")
                    If JobTypeIDcol < 0 Then
                        AssessmentTaskTypeID = Val(DVmapping(zz)("Formula"))
                    End If
                    Exit For
                End If
            Next

            ' Sorting by the key puts equal keys next to each other. A deleted row leaves the
            ' view, so the index does not advance after a delete. For keys A, A, B, the second A
            ' is removed and the first one is kept.
            DVremote.Sort = SearchField
            'remove duplicate rows from import set
            zz = 1
            While zz < DVremote.Count
                If DVremote(zz)(AreaIDField) = DVremote(zz - 1)(AreaIDField) Then
                    DVremote(zz).Delete()
                Else
                    zz = zz + 1
                End If
            End While
            ' The returned count is reported below as existing jobs cancelled. The ImportDefNo,
            ' delete flag, project and activity are passed on to the mapping step.
            CancelledJobs = MapExistingJobs(DSremote, AreaIDField, DVPassed(RowNo)("ImportDefNo"), MustDelete, ProjectNumber, ActivityCode)
            If MustDelete Then ExportNumber = ExportCancelled()


            If ProjectNumber > 0 Then
                gActivity = "Project Measurement: Project " & ProjectNumber.ToString
            ElseIf MustImport Then
                gActivity = "Scheduled Import"
            Else
                gActivity = "Snapshot Import"
            End If

            ' The reply is treated as success if it contains "OK". Only a failure is written to
            ' the log.
            strQuery = gXMLdbservice.SaveDataset(strName, DSremote)
            If strQuery.Contains("OK") Then
                strQuery = strName & " saved to the web."

            Else
                strQuery = strQuery & ". " & strName & " failed to save to the web"
                AddToLog(strQuery)
            End If

            If MustImport Then
                Dim drTarget As DataRow
                Dim blIsNew As Boolean

                Dim strJobInfo As String
                Dim strFieldName, formula As String
                'load all templates
                DSimports = New DataSet
                ' All template headers, used by GetHeaderID to turn a header name into a HeaderID
                ' for the row's job type.
                strQuery = "Select JobTypeID, HeaderID, InfoHeader FROM JobTemplates;"
                DSimports = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, strQuery)

                'load all jobs
                DSjobs = New DataSet
                ' Gives an empty table with the Jobs columns. This select text is also what is
                ' passed to UpdateData when the new rows are saved.
                strQuery = "Select * from Jobs Where (JobNo = 0);"
                DSjobs = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, strQuery)
                DSjobs.Tables(0).Rows.Clear()

                For i = 0 To DSremote.Tables(0).Rows.Count - 1
                    blIsNew = False
                    NewAreaID = DSremote.Tables(0).Rows(i)(AreaIDField).ToString


                    ' A row counts as new when its Mapped_JobNo is null or 0, that is, when no
                    ' existing job was mapped to it.
                    If IsDBNull(DSremote.Tables(0).Rows(i)("Mapped_JobNo")) Then
                        blIsNew = True
                    Else
                        If (DSremote.Tables(0).Rows(i)("Mapped_JobNo") = 0) Then blIsNew = True
                    End If

                    If blIsNew Then
                        drTarget = DSjobs.Tables(0).NewRow()
                        strJobInfo = ""

                        For zz = 0 To DVmapping.Count - 1
                            strFieldName = DVmapping(zz)("JobsFieldName")
                            ActiveHeader = DVmapping(zz)("SetColNo")

                            If IsDBNull(DVmapping(zz)("Formula")) Then
                                formula = ""
                            Else
                                formula = DVmapping(zz)("Formula")
                            End If

                            ' Fields whose name starts with "ih_id" go into JobInfo as
                            ' "HeaderID=value|" entries, the format ReceivedDone splits. The
                            ' header name is the text from the eighth character on, trimmed.
                            If strFieldName.StartsWith("ih_id") Then
                                strDMname = Trim(Mid(strFieldName, 8))
                                ' The job type used to look up headers comes from the row when a
                                ' JobTypeID column is mapped. Otherwise it is the fixed type read
                                ' from Formula.
                                If JobTypeIDcol >= 0 Then AssessmentTaskTypeID = DSremote.Tables(0).Rows(i)(JobTypeIDcol)
                                HeaderID = GetHeaderID(DSimports, AssessmentTaskTypeID, strDMname)
                                strJobInfo = strJobInfo & HeaderID.ToString & "="
                                ' A SetColNo of 0 or more copies that column's value. A negative
                                ' one uses Formula: NOW or TODAY in any case, text containing "("
                                ' is evaluated by GetDerivedFunction, and anything else is used as
                                ' a literal.
                                If ActiveHeader >= 0 Then
                                    strContext = DSremote.Tables(0).Rows(i)(ActiveHeader).ToString
                                Else
                                    If UCase(formula) = "NOW" Then
                                        strContext = Now.ToString
                                    ElseIf UCase(formula) = "TODAY" Then
                                        strContext = Today.ToShortDateString
                                    ElseIf formula.Contains("(") Then
                                        strContext = GetDerivedFunction(formula, DSremote.Tables(0).Rows(i))
                                    Else
                                        strContext = formula
                                    End If

                                End If
                                strJobInfo = strJobInfo & strContext & "|"

                            Else
                                ' Same choice of source as for JobInfo entries, but the value is
                                ' written straight into the named Jobs column.
                                If ActiveHeader >= 0 Then
                                    drTarget(strFieldName) = DSremote.Tables(0).Rows(i)(ActiveHeader)
                                Else
                                    If UCase(formula) = "NOW" Then
                                        drTarget(strFieldName) = Now
                                    ElseIf UCase(formula) = "TODAY" Then
                                        drTarget(strFieldName) = Today
                                    ElseIf formula.Contains("(") Then
                                        drTarget(strFieldName) = GetDerivedFunction(formula, DSremote.Tables(0).Rows(i))
                                    Else
                                        drTarget(strFieldName) = formula
                                    End If
                                End If


                            End If
                        Next
                        ' Set after the mapping loop, so these values replace anything a mapping
                        ' wrote to the same fields.
                        drTarget("JobInfo") = strJobInfo
                        drTarget("ProjectNumber") = ProjectNumber
                        drTarget("ActivityCode") = ActivityCode

                        drTarget("ImportDefNo") = DVPassed(RowNo)("ImportDefNo")
                        drTarget("Jobstatus") = "NEW"
                        DSjobs.Tables(0).Rows.Add(drTarget)


                    End If
                Next
                If DSjobs.Tables(0).Rows.Count > 0 Then
                    ' New rows are geocoded before they are saved in one UpdateData call. Its
                    ' return value is reported as the number of jobs created.
                    Call GeoCode(DSjobs)
                    res = gXMLdbservice.UpdateData(gGroupname, gUserName, gPassword, strQuery, DSjobs)
                Else
                    res = 0
                End If
                lblResult = DVPassed(RowNo)("ImportName") & ": "
                lblResult = lblResult & CancelledJobs.ToString & " existing jobs cancelled. "
                lblResult = lblResult & res.ToString & " new jobs created."
                LblMsg.Text = lblResult
                If CancelledJobs > 0 Or res > 0 Then
                    AddToLog(lblResult)
                End If
                ' Only scheduled imports stamp LastDate. Project imports pass their own view,
                ' where RowNo does not index DVImportDefs.
                If ProjectNumber = 0 Then
                    DVImportDefs(RowNo)("LastDate") = Now
                End If
            End If
        Catch ex As Exception
            AddToLog(ex.Message)
            ' Closes the recordset if the error left it open, so a later import can reuse the
            ' connection.
            If RSremote.State = ADODB.ObjectStateEnum.adStateOpen Then RSremote.Close()
        End Try


    End Sub
    ''' <summary>
    ''' Unchecks every step indicator. This is used when the engine stops.
    ''' </summary>
    Private Sub ResetRadioButtons()

        BtnIdle1.Checked = False
        BtnIdle2.Checked = False
        BtnImport.Checked = False
        BtnAllocate.Checked = False
        btnBrules.Checked = False
        BtnArchive.Checked = False

    End Sub



    ''' <summary>
    ''' Stopping only clears MustRun, so a tick already running completes and then leaves the timer
    ''' off. Starting also re-arms the timer itself.
    ''' </summary>
    Private Sub CmdStartStop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmdStartStop.Click
        If MustRun = True Then
            MustRun = False
            CmdStartStop.Text = "Start Engine"
            AddToLog("Engine Stopped")
        Else
            MustRun = True
            CmdStartStop.Text = "Stop Engine"
            MainLoop.Enabled = True
            AddToLog("Engine Started")
        End If
    End Sub

    ''' <summary>
    ''' Shows a clicked definition's name, its Frequency and the meaning of each frequency value.
    ''' The row is looked up by ImportDefNo because the view's filter can change between ticks. If
    ''' no row matches, the grid's row index is used as it is.
    ''' </summary>
    Private Sub GridDefs_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles GridDefs.CellContentClick
        Dim ImportDefno, n As Integer
        Dim Msg As String
        Dim Index As Integer
        gActivity = "Importt Definitions"
        Try
            If e.RowIndex < 0 Then Exit Sub
            Index = e.RowIndex
            ImportDefno = GridDefs.Rows(e.RowIndex).Cells(0).Value
            For n = 0 To DVImportDefs.Count - 1
                If DVImportDefs(n)("ImportDefNo") = ImportDefno Then
                    Index = n
                    Exit For
                End If
            Next
            Msg = DVImportDefs(Index)("ImportName")
            ' The text lists frequencies 0 to 4. Values of 100 or more, which skip deletion, are
            ' not listed.
            Msg = Msg & "Frequency = " & DVImportDefs(Index)("Frequency").ToString & vbCrLf
            Msg = Msg & vbCrLf & "0 = Not automatic"
            Msg = Msg & vbCrLf & "1 = Daily at midnight"
            Msg = Msg & vbCrLf & "2 = Daily at 10:30 AM"
            Msg = Msg & vbCrLf & "3 = Hourly"
            Msg = Msg & vbCrLf & "4 = Every minute"

            MsgBox(Msg)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub cmdRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRefresh.Click
        ' The next tick retests the web service and reloads the import definitions.
        WebTestedOK = False
    End Sub

    ''' <summary>
    ''' Pauses the engine while the settings dialog is open. On OK it reloads the settings and
    ''' forces a new web service test. Either way it then restarts the engine and the timer.
    ''' </summary>
    Private Sub cmdSetWorkGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSetWorkGroup.Click
        MustRun = False
        Dim res As DialogResult = DialogSettings.ShowDialog
        If res = Windows.Forms.DialogResult.OK Then
            gGroupname = My.Settings.WorkGroup
            gUserName = My.Settings.UserName
            gPassword = My.Settings.Password
            gReportsPath = My.Settings.ReportsPath
            WorkGroupBox.Text = gGroupname
            WebTestedOK = False
        End If
        MustRun = True
        CmdStartStop.Text = "Stop Engine"
        MainLoop.Enabled = True

    End Sub
End Class
