''' <summary>Projects (job 6) and the monthly archive (job 11).</summary>
Module ProjectTests
    ''' <summary>
    ''' This is the OLE date number of the first day of this month, so MonthNumber - 3 falls late in
    ''' last month.
    ''' </summary>
    Private ReadOnly MonthNumber As Integer = CInt(DateSerial(Today.Year, Today.Month, 1).ToOADate())

    <Test()>
    Public Sub FinishedActivityLetsTheNextStartAndImportItsMeasurement()
        ' Frequency 0 keeps the schedule from creating jobs, so the only new jobs come from the
        ' project's activity.
        MeasurementsToImport(0, 3)
        ' {1} is filled with the project's text 'Gardens', which selects P1 twice and P2. The
        ' duplicate is dropped, leaving two jobs.
        Sql("UPDATE ImportDefs SET Query = 'SELECT premise, street, suburb, reading FROM meters WHERE suburb = ''{1}''';")
        Sql("INSERT INTO Projects VALUES (1, 0, " & TodayNumber & ", 'Gardens', NULL, NULL);")
        ' The checks read Status 0 as waiting, 1 as running and 2 as finished. A1 starts out
        ' running.
        Sql("INSERT INTO ProjectActivities VALUES (1, 'A1', 1), (1, 'B0', 0), (1, 'C1', 0), (1, 'D1', 0);")
        ' Each pair is (activity, prerequisite): B0 needs C1, and C1 and D1 both need A1.
        Sql("INSERT INTO ActivityPrerequisites VALUES ('B0', 'C1'), ('C1', 'A1'), ('D1', 'A1');")
        ' C1 is tied to import definition 1. D1 has no definition and so imports nothing.
        Sql("INSERT INTO ActivityNames VALUES ('C1', 1);")
        Sql("INSERT INTO PersonJobTypes VALUES ('dan', 7, 0, 1);")
        ' Both of A1's jobs are complete, so A1 finishes on this tick.
        Sql("INSERT INTO Jobs (JobTypeID, ProjectNumber, ActivityCode, CompleteDate, NextJobNo) VALUES (7, 1, 'A1', " & TodayNumber & ", 0), (7, 1, 'A1', " & TodayNumber & ", 0);")
        StartForm()
        Tick()
        Dim Status As DataTable = Query("SELECT ActivityCode, Status FROM ProjectActivities ORDER BY ActivityCode;")
        CheckEqual(2, Status.Rows(0)("Status"), "A1, whose jobs are complete")
        ' B0 waits, because its prerequisite C1 has only started.
        CheckEqual(0, Status.Rows(1)("Status"), "B0, whose prerequisite runs")
        CheckEqual(1, Status.Rows(2)("Status"), "C1, whose prerequisite finished")
        CheckEqual(1, Status.Rows(3)("Status"), "D1, which starts in the same pass")
        Dim Jobs As DataTable = Query("SELECT PremiseID, AssignedTo FROM Jobs WHERE (ProjectNumber = 1) AND (ActivityCode = 'C1') ORDER BY PremiseID;")
        CheckEqual(2, Jobs.Rows.Count, "C1's measurement imported for its project's suburb")
        CheckEqual("P2", Jobs.Rows(1)("PremiseID"), "C1's second job")
        ' Dan takes type 7 in zone 0, so the imported jobs are assigned without coordinates or
        ' zones.
        CheckEqual("dan", Jobs.Rows(0)("AssignedTo"), "allocated in the same tick, with D1 running and no import definition for it")
    End Sub

    <Test()>
    Public Sub ArchiveCompletesFinishedProjectsAndMovesLastMonthsJobs()
        NewWorkgroup()
        ' Both projects started 20 days before this month began.
        Sql("INSERT INTO Projects VALUES (10, 0, " & (MonthNumber - 20) & ", '', '', ''), (11, 0, " & (MonthNumber - 20) & ", '', '', '');")
        Sql("INSERT INTO ProjectActivities VALUES (10, 'X', 2), (11, 'Y', 2);")
        ' The first job is of project 10 and completed last month. The second has no project and
        ' also completed last month. Project 11's job is unfinished.
        Sql("INSERT INTO Jobs (JobTypeID, ProjectNumber, ActivityCode, CompleteDate, NextJobNo) VALUES (7, 10, 'X', " & (MonthNumber - 10) & ", 0), " & _
            "(7, 0, '', " & (MonthNumber - 3) & ", 0), (7, 11, 'Y', NULL, NULL);")
        Dim Form As frmMain = StartForm()
        Tick()
        ' The two jobs completed last month are archived, leaving project 11's open job.
        Check(Form.LblMsg.Text.StartsWith("2 jobs archived"), "the archive's answer shown, not " & Form.LblMsg.Text)
        CheckEqual(1, Query("SELECT JobNo FROM Jobs;").Rows.Count, "jobs left")
        Dim Projects As DataTable = Query("SELECT ProjectNumber, IsComplete FROM Projects;")
        CheckEqual(1, Projects.Rows.Count, "projects left")
        ' Project 10 has no jobs left and is removed with its activity. Project 11 keeps its
        ' unfinished job.
        CheckEqual(11, Projects.Rows(0)("ProjectNumber"), "the project with an unfinished job")
        CheckEqual(0, Projects.Rows(0)("IsComplete"), "its IsComplete")
        CheckEqual(1, Query("SELECT ProjectNumber FROM ProjectActivities;").Rows.Count, "activities left")
        ' A job completed last month, added after the archive has run.
        Sql("INSERT INTO Jobs (JobTypeID, CompleteDate, NextJobNo) VALUES (7, " & (MonthNumber - 3) & ", 0);")
        Tick()
        ' The second tick on the same day archives nothing, so both jobs remain.
        CheckEqual(2, Query("SELECT JobNo FROM Jobs;").Rows.Count, "jobs after a second tick the same day")
    End Sub
End Module
