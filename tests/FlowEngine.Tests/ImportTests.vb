Imports System.IO

''' <summary>Scheduled imports (job 3), snapshot imports (job 4) and geocoding (job 5).</summary>
Module ImportTests

    ''' <summary>A customer's table of measurements, with one duplicate and one with no address, and its import definition.</summary>
    Public Sub MeasurementsToImport(ByVal Frequency As Integer, ByVal DestinationType As Integer)
        ' NewWorkgroup empties every workgroup table and this month's log, so the rows inserted
        ' below are the only data the engine sees on its tick.
        NewWorkgroup()
        ' The meters table holds five rows: P1 twice as an exact duplicate, P2, P3 whose street
        ' contains a quote, and P4 with an empty street and suburb. The cancelled table receives
        ' whatever the cancel export writes.
        Customer("DROP TABLE IF EXISTS meters", "CREATE TABLE meters (premise VARCHAR(10), street VARCHAR(40), suburb VARCHAR(40), reading DECIMAL(6,1))", _
            "INSERT INTO meters VALUES ('P1', 'Main Street', 'Gardens', 120.5), ('P1', 'Main Street', 'Gardens', 120.5), " & _
            "('P2', 'Long Street', 'Gardens', 7), ('P3', 'Nobody''s Lane', 'Atlantis', 44), ('P4', '', '', 1)", _
            "DROP TABLE IF EXISTS cancelled", "CREATE TABLE cancelled (premise VARCHAR(10))")
        ' Destination 3 reaches the customer's database. DestinationType picks how it is opened:
        ' with 3 the imports succeed, and with 1 the engine logs that the SQLOLEDB provider is not
        ' available.
        Sql("INSERT INTO DataDestinations VALUES (3, 'Customer', " & DestinationType & ", '', 'localhost', 'flowtest', 'flow', 'flow');")
        ' Frequency is the schedule that the tests vary. With 1 the import runs on the first tick,
        ' with 0 the data is only saved, and with 104 the import runs without cancelling jobs.
        Sql("INSERT INTO ImportDefs VALUES (1, 'Meters', 3, 'SELECT premise, street, suburb, reading FROM meters', " & Frequency & ");")
        ' A field either takes a source column by index (0 to 3) or, with -1, a literal or
        ' expression such as '7', TODAY, NOW or AccountOf(1). Each "ih_id: " field lands in
        ' JobInfo under the matching header of job type 7.
        Sql("INSERT INTO ImportDefFields VALUES (1, 1, 'PremiseID', 0, NULL), (1, 2, 'JobTypeID', -1, '7'), (1, 3, 'Street', 1, NULL), " & _
            "(1, 4, 'Suburb', 2, NULL), (1, 5, 'ih_id: Reading', 3, NULL), (1, 6, 'ih_id: Imported', -1, 'TODAY'), " & _
            "(1, 7, 'ih_id: Source', -1, 'meter file'), (1, 8, 'ih_id: Account', -1, 'AccountOf(1)'), (1, 9, 'ReqDate', -1, 'NOW');")
        ' The HeaderIDs become JobInfo's keys. P1's reading 120.5 under Reading (header 1) gives
        ' "1=120.5|", and Account (header 4) gives "4=ACC-Main Street|".
        Sql("INSERT INTO JobTemplates VALUES (7, 1, 'Reading', 1, 1, 'T'), (7, 2, 'Imported', 1, 2, 'L'), (7, 3, 'Source', 1, 3, 'L'), (7, 4, 'Account', 1, 4, 'L');")
        ' @Parameter1 is replaced by the argument's value inside quotes. AccountOf(1) on P1 passes
        ' column 1, "Main Street", so the select returns "ACC-Main Street".
        Sql("INSERT INTO FunctionNames VALUES ('AccountOf', 'SELECT CONCAT(''ACC-'', ''@Parameter1'')', 3), " & _
            "('LogCancel', 'INSERT INTO cancelled VALUES (''@Parameter1'')', 3);")
        ' LogCancel is run on destination 3 with the job's PremiseID when a type 7 job is
        ' cancelled. Cancelling P9 is expected to write "P9" into the cancelled table.
        Sql("INSERT INTO ExportRules VALUES (-1, 7, 'LogCancel', 'PremiseID', NULL, NULL, NULL);")
        ' P2 has an open job already; P9 has one that the new measurement no longer holds.
        Sql("INSERT INTO Jobs (JobTypeID, PremiseID, ImportDefNo, JobStatus, ProjectNumber) VALUES (7, 'P2', 1, 'NEW', 0), (7, 'P9', 1, 'NEW', 0);")
    End Sub

    <Test()>
    Public Sub ScheduledImportMakesGeocodedJobsAndCancelsMissingOnes()
        MeasurementsToImport(1, 3)
        Dim Form As frmMain = StartForm()
        Tick()
        ' Five source rows less the duplicate P1 leave four rows.
        CheckEqual(4, Form.Grid1.Rows.Count, "measured rows shown, the duplicate dropped")
        ' P2 already has an open job, so only P1, P3 and P4 get new jobs (3). P9 does not appear
        ' in the source, so its job is cancelled (1).
        Check(LogText.Contains("Meters: 1 existing jobs cancelled. 3 new jobs created."), "the result logged")
        Dim Jobs As DataTable = Query("SELECT * FROM Jobs ORDER BY PremiseID;")
        ' Two existing jobs plus three new ones give five rows, ordered P1, P2, P3, P4, P9.
        CheckEqual(5, Jobs.Rows.Count, "jobs")
        Dim P1 As DataRow = Jobs.Rows(0)
        CheckEqual("P1", P1("PremiseID"), "new job's premise")
        CheckEqual("NEW", P1("JobStatus"), "new job's status")
        CheckEqual(7, P1("JobTypeID"), "new job's type")
        CheckEqual("Main Street", P1("Street"), "new job's street")
        CheckEqual("1=120.5|2=" & Today.ToShortDateString & "|3=meter file|4=ACC-Main Street|", P1("JobInfo"), "new job's JobInfo")
        ' Coordinates come from the geocoding service at the GeoCodeURL that StartForm sets.
        CheckEqual(-33.9249, P1("latitude"), "latitude from the geocoding service")
        CheckEqual(18.4241, P1("longitude"), "longitude")
        CheckEqual(Today, CDate(P1("ReqDate")).Date, "ReqDate from NOW")
        CheckEqual(DBNull.Value, Jobs.Rows(1)("JobInfo"), "the mapped job P2 left as it was")
        ' Rows(2) is P3, at Nobody's Lane in Atlantis.
        CheckEqual(0.0, Jobs.Rows(2)("latitude"), "an address the service does not know has no coordinates")
        ' The doubled quote in the customer's SQL arrives as a single quote, both in the
        ' function's argument and in its result.
        Check(Jobs.Rows(2)("JobInfo").EndsWith("|4=ACC-Nobody's Lane|"), "a function's parameter with a quote, not " & Jobs.Rows(2)("JobInfo"))
        CheckEqual(0.0, Jobs.Rows(3)("latitude"), "a job with no address has no coordinates")
        CheckEqual("Cancelled", Jobs.Rows(4)("JobStatus"), "the missing job P9")
        CheckEqual(0, Jobs.Rows(4)("NextJobNo"), "the cancelled job's exports done")
        ' The snapshot's name joins the workgroup and the import's name.
        Check(File.Exists(Path.Combine(DataPath, "saved", Group & "_Meters.xml")), "the snapshot saved")
        ' GridDefs column 2 holds LastDate, which must now lie after today's midnight.
        Check(CDate(Form.GridDefs.Rows(0).Cells(2).Value) > Today, "LastDate moved to now")
        Dim Cancelled As DataTable = CustomerRows("SELECT premise FROM cancelled")
        CheckEqual("P9", Cancelled.Rows(0)(0), "the cancel export run on the destination")
    End Sub

    <Test()>
    Public Sub FrequencyPlusHundredImportsWithoutCancelling()
        ' 104 is 100 plus a frequency of 4. The import still runs, but P9's job stays open, so
        ' there are no cancellations and five jobs.
        MeasurementsToImport(104, 3)
        StartForm()
        Tick()
        CheckEqual(0, Query("SELECT JobNo FROM Jobs WHERE JobStatus = 'Cancelled';").Rows.Count, "cancelled jobs")
        CheckEqual(5, Query("SELECT JobNo FROM Jobs;").Rows.Count, "jobs")
    End Sub

    <Test()>
    Public Sub SnapshotImportSavesTheDataSetOnly()
        MeasurementsToImport(0, 3)
        StartForm()
        ' Moving LastImportSaved back 181 minutes makes the snapshot due on this tick.
        LastImportSaved = Now.AddMinutes(-181)
        Tick()
        Check(File.Exists(Path.Combine(DataPath, "saved", Group & "_Meters.xml")), "the snapshot saved")
        ' Only the two jobs inserted by MeasurementsToImport remain, because frequency 0 saves the
        ' data and creates no jobs.
        CheckEqual(2, Query("SELECT JobNo FROM Jobs;").Rows.Count, "jobs")
    End Sub

    <Test()>
    Public Sub DestinationThatCannotOpenIsLoggedAndTheEngineGoesOn()
        MeasurementsToImport(1, 1)
        Dim Form As frmMain = StartForm()
        Tick()
        Check(LogText.Contains("OLE DB provider SQLOLEDB is not available"), "the failure logged")
        ' The timer must stay enabled after the failure, so one broken destination does not stop
        ' the engine.
        Check(Form.MainLoop.Enabled, "the engine goes on")
        CheckEqual(2, Query("SELECT JobNo FROM Jobs;").Rows.Count, "jobs")
    End Sub
End Module
