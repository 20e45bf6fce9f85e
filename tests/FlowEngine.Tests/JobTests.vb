Imports System.IO

''' <summary>Completed jobs (job 7), auto-complete (job 8), allocation (job 9) and the SMS (job 10).</summary>
Module JobTests

    <Test()>
    Public Sub CompletedJobsGetTheirFollowUpAndExports()
        NewWorkgroup()
        ' Each export writes two parameters, a street and a note.
        Customer("DROP TABLE IF EXISTS exported", "CREATE TABLE exported (street VARCHAR(40), note VARCHAR(10))")
        Sql("INSERT INTO DataDestinations VALUES (1, 'Customer', 3, '', 'localhost', 'flowtest', 'flow', 'flow');")
        Sql("INSERT INTO JobTemplates VALUES (7, 1, 'Reading', 1, 1, 'T'), (7, 2, 'Account', 1, 2, 'L'), (8, 1, 'Notes', 1, 1, 'T');")
        ' Rule 1 makes a type 8 follow-up for a type 7 job whose header 1 (Reading) is more than
        ' 100, due in 3 days. Rule 2 always makes one for type 9, with no delay.
        Sql("INSERT INTO Brules VALUES (1, 7, 8, 1, '100', 'MoreThan', 3), (2, 9, 8, 1, '', 'Always', 0);")
        Sql("INSERT INTO FunctionNames VALUES ('Exported', 'INSERT INTO exported VALUES (''@Parameter1'', ''@Parameter2'')', 1);")
        ' Rule 0 exports every type 7 job with its Street and the literal "(done)". Rule 1 exports
        ' only when Reading is more than 100 and names a field that does not exist. Rule 2 exports
        ' type 9 jobs.
        Sql("INSERT INTO ExportRules VALUES (0, 7, 'Exported', 'Street, (done)', NULL, NULL, NULL), (1, 7, 'Exported', 'NoSuchField, (x)', 1, '100', 'MoreThan'), " & _
            "(2, 9, 'Exported', 'NoSuchField, Suburb', NULL, NULL, NULL);")
        ' There are three jobs done today: job 1 with reading 120, job 2 with reading 50 and a
        ' quoted street, and job 3 of type 9 with no JobInfo.
        Sql("INSERT INTO Jobs (JobNo, JobTypeID, PremiseID, Street, JobInfo, JobStatus, CompleteDate) VALUES " & _
            "(1, 7, 'P1', 'Main Street', '1=120|2=ACC-1|', 'Done', " & TodayNumber & "), (2, 7, 'P2', 'D''Urban Road', '1=50|2=ACC-2|', 'Done', " & TodayNumber & "), " & _
            "(3, 9, 'P3', 'Short Street', NULL, 'Done', " & TodayNumber & ");")
        StartForm()
        ' Moving gLastWebCheck two minutes back makes the work gated on it due on this tick.
        gLastWebCheck = Now.AddMinutes(-2)
        Tick()
        Dim Jobs As DataTable = Query("SELECT * FROM Jobs ORDER BY JobNo;")
        ' The three done jobs plus follow-ups for job 1 (120 > 100) and job 3 (Always) make five.
        CheckEqual(5, Jobs.Rows.Count, "jobs")
        ' Ordered by JobNo, Rows(3) is the first new job, the follow-up of job 1.
        Dim FollowUp As DataRow = Jobs.Rows(3)
        CheckEqual(8, FollowUp("JobTypeID"), "the follow-up's type")
        CheckEqual("NEW", FollowUp("JobStatus"), "the follow-up's status")
        CheckEqual(1, FollowUp("PrevJobNo"), "the follow-up's parent")
        CheckEqual("P1", FollowUp("PremiseID"), "a transfer field copied")
        CheckEqual(Today.AddDays(3), FollowUp("ReqDate"), "due DelayDays from today")
        ' Only the label header (type 'L') Account is carried over, keeping its number 2. Reading
        ' is type 'T' and is dropped.
        CheckEqual("2=ACC-1|", FollowUp("JobInfo"), "the label carried over")
        CheckEqual(FollowUp("JobNo"), Jobs.Rows(0)("NextJobNo"), "the parent linked")
        ' Reading 50 is not more than 100, so job 2 gets no follow-up and keeps NextJobNo 0.
        CheckEqual(0, Jobs.Rows(1)("NextJobNo"), "a job that no rule matches")
        CheckEqual(3, Jobs.Rows(4)("PrevJobNo"), "the follow-up of a job with no JobInfo")
        ' Type 8 gets the carried label as template header 2, with its type 'L', next to its own
        ' Notes header.
        CheckEqual("Account", Query("SELECT InfoHeader FROM JobTemplates WHERE (JobTypeID = 8) AND (HeaderID = 2) AND (InputboxType = 'L');").Rows(0)(0), "the label added to the new type's templates")
        Dim Exported As DataTable = CustomerRows("SELECT street, note FROM exported ORDER BY street")
        ' There are four exports: rule 0 for jobs 1 and 2, rule 1 for job 1, and rule 2 for job 3.
        CheckEqual(4, Exported.Rows.Count, "exports run on the destination")
        Dim Done() As DataRow = Exported.Select("note = 'done'", "street")
        ' The parentheses mark a literal: "(done)" is passed on as "done".
        CheckEqual(2, Done.Length, "the unconditional export of both jobs, with a literal parameter")
        CheckEqual("D'Urban Road", Done(0)("street"), "job 2's field parameter, with a quote")
        Check(LogText.Contains("Cannot find a value for field 'NoSuchField' In job 1"), "a parameter that names no field logged")
        ' A parameter naming no field is logged and passed on as "ERR_NOT FOUND".
        CheckEqual("ERR_NOT FOUND", Exported.Select("note = 'x'")(0)("street"), "its value passed on")
        ' Job 3 has no JobInfo, and its Suburb, which is not set, arrives as an empty note.
        CheckEqual("ERR_NOT FOUND", Exported.Select("note = ''")(0)("street"), "job 3's field with no JobInfo, and its empty Suburb")
    End Sub

    <Test()>
    Public Sub OverdueLabelOnlyJobsAutoComplete()
        NewWorkgroup()
        ' Type 9's templates are all labels ('L'). Type 7 also has the input header Reading ('T').
        Sql("INSERT INTO JobTemplates VALUES (7, 1, 'Reading', 1, 1, 'T'), (7, 2, 'Account', 1, 2, 'L'), (9, 1, 'Account', 1, 1, 'L'), (9, 2, 'Street', 1, 2, 'L');")
        ' Job 1 is type 9 and was due yesterday, job 2 is type 7 and was due yesterday, and job 3
        ' is type 9 and due tomorrow.
        Sql("INSERT INTO Jobs (JobNo, JobTypeID, ReqDate, JobStatus) VALUES (1, 9, " & (TodayNumber - 1) & ", 'NEW'), (2, 7, " & (TodayNumber - 1) & ", 'NEW'), " & _
            "(3, 9, " & (TodayNumber + 1) & ", 'NEW');")
        StartForm()
        Tick()
        Dim Jobs As DataTable = Query("SELECT JobStatus, CompleteDate FROM Jobs ORDER BY JobNo;")
        ' Only job 1 is both label-only and overdue.
        CheckEqual("Auto Complete", Jobs.Rows(0)("JobStatus"), "the overdue label-only job")
        Check(Not IsDBNull(Jobs.Rows(0)("CompleteDate")), "its CompleteDate")
        CheckEqual("NEW", Jobs.Rows(1)("JobStatus"), "a job with an input")
        CheckEqual("NEW", Jobs.Rows(2)("JobStatus"), "a job not due yet")
    End Sub

    <Test()>
    Public Sub OpenJobsGoToTheFirstRankedPersonInTheirZoneNotOnLeaveWithAnSms()
        NewWorkgroup()
        Dim SmsFile As String = Path.Combine(DataPath, "sms.txt")
        ' Deleting the file leaves only this tick's SMS lines in it.
        File.Delete(SmsFile)
        ' Zone 1 around Gardens, zone 2 around Sea Point, and a gap between them.
        Sql("INSERT INTO ZonePoints VALUES (1, 1, 18.40, -33.95), (1, 2, 18.43, -33.95), (1, 3, 18.43, -33.91), (1, 4, 18.40, -33.91), " & _
            "(2, 1, 18.37, -33.93), (2, 2, 18.39, -33.93), (2, 3, 18.39, -33.90), (2, 4, 18.37, -33.90);")
        ' The text after "=" is the phone number. Cat has none.
        Sql("INSERT INTO Persons VALUES ('ann', 'Ann =0821110001'), ('bob', 'Bob =0821110002'), ('cat', 'Cat');")
        ' Each row is person, job type, zone and rank. In zone 1, ann ranks 1 and bob ranks 2 for
        ' type 7. Cat takes zone 2.
        Sql("INSERT INTO PersonJobTypes VALUES ('ann', 7, 1, 1), ('bob', 7, 1, 2), ('cat', 7, 2, 1), ('ann', 8, 1, 1);")
        Sql("INSERT INTO PersonHolidays VALUES ('ann', " & TodayNumber & ");")
        Sql("INSERT INTO JobTypes VALUES (7, 'Meter reading');")
        Sql("INSERT INTO DataDestinations VALUES (2, 'SMS gateway', 1, 'flow@example.com', '127.0.0.1,18733', 'SMS', 'sms', 'sms');")
        ' Job 1 (18.415) lies in zone 1, job 2 (18.38) in zone 2, and job 3 (18.395) in the gap.
        ' Job 4 is held by ann and lies in zone 1.
        Sql("INSERT INTO Jobs (JobNo, JobTypeID, ReqDate, AssignedTo, latitude, longitude, Street) VALUES " & _
            "(1, 7, " & TodayNumber & ", NULL, -33.93, 18.415, 'Main Street'), (2, 7, " & TodayNumber & ", NULL, -33.915, 18.38, 'Beach Road'), " & _
            "(3, 7, " & TodayNumber & ", NULL, -33.92, 18.395, 'Gap Road'), (4, 7, " & TodayNumber & ", 'ann', -33.92, 18.42, 'Long Street');")
        Dim Form As frmMain = StartForm()
        ' Moving gLastAllocate three minutes back makes allocation due on this tick.
        gLastAllocate = Now.AddMinutes(-3)
        Tick()
        Dim Jobs As DataTable = Query("SELECT JobNo, AssignedTo FROM Jobs ORDER BY JobNo;")
        ' Ann ranks first in zone 1 but is on leave today, so the job goes to bob.
        CheckEqual("bob", Jobs.Rows(0)("AssignedTo"), "zone 1's job while ann is on leave")
        CheckEqual("cat", Jobs.Rows(1)("AssignedTo"), "zone 2's job")
        Check(IsDBNull(Jobs.Rows(2)("AssignedTo")) OrElse Jobs.Rows(2)("AssignedTo") = "", "the job between the zones stays open")
        ' Ann's job is moved to bob because she is on leave.
        CheckEqual("bob", Jobs.Rows(3)("AssignedTo"), "the job of a person on leave")
        Check(Form.LblMsg.Text.StartsWith("Cannot allocate Job 3 JobTypeID 7"), "the job nobody can take shown, not " & Form.LblMsg.Text)
        Check(LogText.Contains("allocated to bob"), "allocations logged")
        Dim Sms() As String = File.ReadAllLines(SmsFile)
        ' Two lines for three allocations match bob's two jobs. Cat's entry has no number.
        CheckEqual(2, Sms.Length, "SMS sent")
        ' A line is the number, a tab, the job type's name with the job number, and then the
        ' sender after the last tab.
        Check(Sms(0).StartsWith("0821110002" & vbTab & "Meter reading 1 ") And Sms(0).EndsWith(vbTab & "flow@example.com"), "bob's SMS, not " & Sms(0))
        Check(LogText.Contains("SMS to Bob =0821110002 : Meter reading 1 "), "the SMS logged")
    End Sub

    <Test()>
    Public Sub WithoutZonesAJobWithCoordinatesGoesToZoneNought()
        NewWorkgroup()
        ' Zone 0 for dan, while NewWorkgroup has left ZonePoints empty.
        Sql("INSERT INTO PersonJobTypes VALUES ('dan', 7, 0, 1);")
        Sql("INSERT INTO Jobs (JobNo, JobTypeID, ReqDate, latitude, longitude) VALUES (1, 7, " & TodayNumber & ", -33.93, 18.415);")
        StartForm()
        gLastAllocate = Now.AddMinutes(-3)
        Tick()
        CheckEqual("dan", Query("SELECT AssignedTo FROM Jobs;").Rows(0)(0), "the job's assignee")
    End Sub

    <Test()>
    Public Sub BusinessRuleMethodsInfoValuesAndTransferFields()
        ' RuleMatch takes the value, the rule's target and the method. Always ignores the target.
        Check(RuleMatch("x", "", "Always") And RuleMatch("AB", "AB", "Equals") And Not RuleMatch("AB", "A", "Equals"), "Always, Equals")
        Check(RuleMatch("XABX", "AB", "Contains") And RuleMatch("ABX", "AB", "StartsWith") And RuleMatch("XAB", "AB", "EndsWith"), "Contains, StartsWith, EndsWith")
        Check(RuleMatch("A", "B", "NotEquals") And Not RuleMatch("A", "A", "NotEquals"), "NotEquals")
        ' LessThan and MoreThan compare numbers: as text "9" would sort after "10", but 9 < 10
        ' holds.
        Check(RuleMatch("9", "10", "LessThan") And RuleMatch("11", "10", "MoreThan") And Not RuleMatch("10", "10", "MoreThan"), "LessThan, MoreThan as numbers")
        ' "ab" has length 2, below 3, and "abcd" has length 4, above it. An unknown method never
        ' matches.
        Check(RuleMatch("ab", "3", "ShorterThan") And RuleMatch("abcd", "3", "LongerThan") And Not RuleMatch("x", "", "Unknown"), "ShorterThan, LongerThan, an unknown method")
        ' JobInfo is a run of "header=value|". Header 15 gives "B", and a header that is absent
        ' gives "".
        CheckEqual("B", GetInfoVal("12=A|15=B|", 15), "a header's value")
        CheckEqual("", GetInfoVal("12=A|15=B|", 3), "a header that is not there")
        Check(IsTransferField("Street") And Not IsTransferField("JobNo") And Not IsTransferField("JobInfo") And Not IsTransferField("AssignedTo"), "transfer fields")
    End Sub
End Module
