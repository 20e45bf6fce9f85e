Imports ADODB
Imports System.Data.SqlClient
Module Module1
    ''' <summary>
    ''' gGroupname, gUserName and gPassword travel together as the credentials on every SelectQuery
    ''' and UpdateData call made to gXMLdbservice in this module.
    ''' </summary>
    Public gGroupname As String
    Public gUserName As String
    Public gPassword As String
    ''' <summary>
    ''' Each routine sets gActivity when it starts. AddToLog copies the current value into the
    ''' Activity column of every log row, so each entry names the routine that was running when it
    ''' was written.
    ''' </summary>
    Public gActivity As String
    ''' <summary>
    ''' Every database read here goes through SelectQuery, and only the first table of the returned
    ''' DataSet is used. Writes go through UpdateData, which is given the SQL that produced the
    ''' DataSet together with the changed DataSet.
    ''' </summary>
    Public gXMLdbservice As dbWewService.Service1
    Public XMLFilepath As String
    Public gReportsPath As String
    ''' <summary>
    ''' GeoCode filters gDVgeoCodes to find cached addresses and appends new lookups to
    ''' gDSgeoCodes.Tables(0). For those new rows to be found by later lookups, the view has to sit
    ''' over that table.
    ''' </summary>
    Public gDSgeoCodes As DataSet
    Public gDVgeoCodes As DataView
    ''' <summary>
    ''' OpenConRemote treats this as the key of the destination already in use and skips
    ''' reconnecting when asked for the same number.
    ''' </summary>
    Public gDataDestNo As Integer              'ID of remote data dest being used
    Public gDataDestIsFile As Boolean          'Data dest is an Access or Excel file
    Public gDataDestPath As String             'Path to data dest if file
    ''' <summary>
    ''' OpenConRemote replaces or reopens this connection, and RemoteCommand binds every command to
    ''' it, so OpenConRemote must run before a remote function is executed.
    ''' </summary>
    Public ConRemote As Connection             'Connection object to remote datasource
    ''' <summary>
    ''' GeoCode assigns this proxy to its WebClient and reads its Credentials, so it must be set
    ''' before GeoCode runs.
    ''' </summary>
    Public LocalProxy As System.Net.WebProxy   ' proxy server i.e. internet gate object
    Public gLastWebCheck As Date
    Public gLastAllocate As DateTime
    Public gLastArcCheck As DateTime
    Public gLastProjectImport As Date
    Public LastImportSaved As Date

    ''' <summary>
    ''' Holds one zone's bounding box in longitude (X) and latitude (Y) and its vertex count.
    ''' StartIndex..EndIndex is the inclusive range of that zone's edges in PolyLines.
    ''' </summary>
    Structure PolygonExtremes
        Public PoligonID As Integer
        Public VerticeCount As Integer
        Public Xmin As Double
        Public Ymin As Double
        Public Xmax As Double
        Public Ymax As Double
        Public StartIndex As Integer
        Public EndIndex As Integer
    End Structure
    ''' <summary>
    ''' One polygon edge from (X1,Y1) to (X2,Y2). m and c are the slope and intercept of y = mx + c;
    ''' for a vertical edge (X1 = X2) both are left at 0.
    ''' </summary>
    Structure PolyLine
        Public PoligonID As Long
        Public X1 As Double
        Public Y1 As Double
        Public X2 As Double
        Public Y2 As Double
        Public m As Double
        Public c As Double
    End Structure
    ''' <summary>
    ''' Polygons holds one element past the last zone, so UBound(Polygons) equals the zone count and
    ''' loops stop at UBound - 1. GetZoneNo tests the UBound of both arrays to decide whether they
    ''' still need loading.
    ''' </summary>
    Public Polygons() As PolygonExtremes
    Public PolyLines() As PolyLine
    Public ZoneNumbers() As Integer
    ''' <summary>
    ''' AddToLog appends to DSlog.Tables(0) and TrimLog deletes through DVlog, so DVlog must view
    ''' that same table. The table needs EventDate, Activity and LogEvent columns.
    ''' </summary>
    Public DSlog As DataSet
    Public DVlog As DataView
    Structure JobInfoField
        Public HeaderID As Integer
        Public InfoValue As String
    End Structure
    ''' <summary>
    ''' Rebuilds Polygons from one grouped query: one entry per ZoneID, in ascending ZoneID order,
    ''' holding the vertex count and the minimum and maximum longitude and latitude. It also resets
    ''' PolyLines to a single element, so LoadPolyLines has to run after it to fill the edges and
    ''' each zone's StartIndex and EndIndex.
    ''' </summary>
    Sub GetPolygonExtremes()
        Dim DS As DataSet, DV As DataView
        Dim i As Integer
        Dim c As Integer = 0
        ' One-element arrays are what GetZoneNo's UBound tests read as "not loaded".
        ReDim Polygons(0)
        ReDim PolyLines(0)
        gActivity = "Get Polygon Extremes"
        Dim SQL = "SELECT ZoneID, COUNT(PointNo) AS Vcount, MIN(Longitude) AS Xmin, MAX(Longitude) AS Xmax, MIN(Latitude) AS Ymin, MAX(Latitude) AS Ymax"
        SQL &= " From ZonePoints GROUP BY ZoneID;"
        DS = New DataSet
        DS = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL)
        ' The ZoneID sort must match the order used in LoadPolyLines, because edge ranges are
        ' assigned by walking both lists in step.
        DV = New DataView(DS.Tables(0), "", "ZoneID", DataViewRowState.CurrentRows)
        If DV.Count > 0 Then
            For i = 0 To DV.Count - 1
                c += 1
                ' Growing to c fills index c - 1 and leaves index c spare. With 3 zones, Polygons
                ' ends with 4 elements (UBound 3), and entries 0 to 2 hold data.
                ReDim Preserve Polygons(c)
                Polygons(c - 1).PoligonID = DV(i)("ZoneID")
                Polygons(c - 1).VerticeCount = DV(i)("Vcount")
                Polygons(c - 1).Xmin = DV(i)("Xmin")
                Polygons(c - 1).Xmax = DV(i)("Xmax")
                Polygons(c - 1).Ymin = DV(i)("Ymin")
                Polygons(c - 1).Ymax = DV(i)("Ymax")
            Next
        End If
    End Sub
    ''' <summary>
    ''' Turns the ZonePoints vertices into closed rings of edges in PolyLines and computes each
    ''' edge's slope and intercept. It then gives each Polygons entry its StartIndex..EndIndex
    ''' range. It reads the vertex counts from Polygons, so GetPolygonExtremes must have filled it
    ''' first.
    ''' </summary>
    Sub LoadPolyLines()
        Dim J As Integer
        Dim DS As DataSet, DV As DataView
        Dim i As Integer, X1 As Double, Y1 As Double
        Dim LnCount As Integer = 0
        gActivity = "Load Polylines"
        ' Total vertices over all zones. One edge is made per vertex, so this is also the number
        ' of edges.
        For J = 0 To UBound(Polygons) - 1
            LnCount += Polygons(J).VerticeCount
        Next

        ReDim PolyLines(LnCount + 1)

        DS = New DataSet
        Dim SQL = "Select * FROM zonepoints;"
        DS = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL)
        ' Vertices are walked in ZoneID, then PointNo order. This order defines each polygon's
        ' ring and keeps each zone's edges next to each other.
        DV = New DataView(DS.Tables(0), "", "ZoneID, PointNo", DataViewRowState.CurrentRows)
        Dim LastpolyID As Long = -1
        j = 0
        Dim iLastStartIdx As Integer = -1

        If DV.Count > 0 Then
            For i = 0 To DV.Count - 1
                ' Each edge runs from the previous vertex (X1,Y1) to the current one. For a zone's
                ' first vertex, the previous vertex belongs to the prior zone (or is 0,0 at the
                ' very start); this is repaired below.
                PolyLines(j).PoligonID = DV(i)("ZoneID")
                PolyLines(j).X1 = X1
                PolyLines(j).Y1 = Y1
                PolyLines(j).X2 = DV(i)("longitude")
                PolyLines(j).Y2 = DV(i)("latitude")
                ' When a new zone begins, the previous zone's first edge gets that zone's last
                ' vertex as its start, closing the ring. Example: points A, B, C of one zone give
                ' edges ?→A, A→B, B→C, and ?→A becomes C→A.
                If DV(i)("ZoneID") <> LastpolyID Then
                    If iLastStartIdx >= 0 Then
                        PolyLines(iLastStartIdx).X1 = X1
                        PolyLines(iLastStartIdx).Y1 = Y1
                    End If
                    iLastStartIdx = j
                End If
                X1 = DV(i)("longitude")
                Y1 = DV(i)("latitude")
                LastpolyID = DV(i)("ZoneID")
                j = j + 1
            Next
            ' Closes the ring of the final zone, which no later change of zone would reach.
            PolyLines(iLastStartIdx).X1 = X1
            PolyLines(iLastStartIdx).Y1 = Y1
        End If
        ' Spare slots past the data hold zeros, so they take the vertical branch below.
        For j = 0 To UBound(PolyLines) - 1
            If PolyLines(j).X1 = PolyLines(j).X2 Then
                PolyLines(j).m = 0
                PolyLines(j).c = 0
            Else
                ' Example: the edge (0,0) to (10,5) gives m = 5/10 = 0.5 and c = 5 - 0.5*10 = 0.
                PolyLines(j).m = (PolyLines(j).Y2 - PolyLines(j).Y1) / (PolyLines(j).X2 - PolyLines(j).X1)
                PolyLines(j).c = PolyLines(j).Y2 - PolyLines(j).m * PolyLines(j).X2
            End If
        Next
        ' Ranges come from cumulative vertex counts. With counts 4 and 3, zone 0 gets edges 0..3
        ' and zone 1 gets 4..6. This matches the edge layout only while each zone's Vcount equals
        ' the number of its rows read above.
        Dim PntCount As Integer = 0
        For i = 0 To UBound(Polygons) - 1
            Polygons(i).StartIndex = PntCount
            Polygons(i).EndIndex = PntCount + Polygons(i).VerticeCount - 1
            PntCount += Polygons(i).VerticeCount
        Next
    End Sub
    ''' <summary>
    ''' Queues one SMS for the person a job is assigned to. The phone number is the trimmed text
    ''' after the first "=" in that person's Name in Persons; for example, "X = 0123456789" gives
    ''' "0123456789". A result of 8 characters or fewer sends nothing. SMScon must already be open
    ''' (see OpenSMScon). Errors, including a job number with no Jobs row, are written to the log
    ''' rather than raised.
    ''' </summary>
    Public Sub AddSMS(ByRef SMScon As SqlClient.SqlConnection, ByRef DVrow As DataRowView, ByRef FromEmail As String)
        Try
            gActivity = "Add SMS"
            Dim CellNo As String = ""
            Dim NameIs As String = ""
            Dim UserName As String = DVrow("AssignedTo")
            Dim JobNo As Integer = DVrow("JobNo")
            Dim JobTypeID As Integer = DVrow("JobTypeID")
            Dim SQL As String = "Select [Name] From Persons Where (UserName = '" & UserName.Replace("'", "''") & "');"
            Dim DS As DataSet = New DataSet
            DS = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL)
            If DS.Tables(0).Rows.Count > 0 Then
                NameIs = DS.Tables(0).Rows(0)(0)
            End If
            If NameIs <> "" Then
                Dim idx As Integer = InStr(1, NameIs, "=", CompareMethod.Text)
                ' idx > 1 requires at least one character before the "=".
                If idx > 1 Then
                    CellNo = Trim(Mid(NameIs, idx + 1))
                End If
            End If
            If Len(CellNo) > 8 Then
                Dim TheMsg As String
                Dim cmd As SqlCommand
                Dim i As Integer
                TheMsg = ""
                SQL = "SELECT JobTypes.JobType, Jobs.JobNo, Jobs.Stand, Jobs.UnitNo, Jobs.Building, Jobs.StreetNo, Jobs.Street, Jobs.Suburb, Jobs.AccountNo, Jobs.ClientName"
                SQL &= " FROM Jobs INNER JOIN JobTypes ON Jobs.JobTypeID = JobTypes.JobTypeID"
                SQL &= " WHERE (Jobs.JobNo=" & JobNo.ToString & ");"
                DS = New DataSet
                DS = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL)
                ' The message is the ten selected job columns in query order, starting with the
                ' job type, with each non-null value followed by a space.
                For i = 0 To 9
                    If Not IsDBNull(DS.Tables(0).Rows(0)(i)) Then
                        TheMsg &= DS.Tables(0).Rows(0)(i).ToString & " "
                    End If
                Next
                cmd = New SqlCommand
                ' The stored procedure receives the number, the text and the sender address that
                ' OpenSMScon read from the destination row.
                cmd.CommandText = "sp_AddOneSMS"
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Connection = SMScon
                cmd.Parameters.Add(New SqlParameter("@ToCellNo", CellNo))
                cmd.Parameters.Add(New SqlParameter("@TheMsg", TheMsg))
                cmd.Parameters.Add(New SqlParameter("@FromEmail", FromEmail))
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                TheMsg = "SMS to " & NameIs & " : " & TheMsg
                AddToLog(TheMsg)
            End If
        Catch ex As Exception
            AddToLog(ex.Message)
        End Try
        ' This runs after the Try block whether or not an error was logged, leaving gActivity at
        ' "Allocate" for whatever logs next.
        gActivity = "Allocate"
    End Sub
    ''' <summary>
    ''' Opens a SQL Server connection to the first DataDestinations row whose name starts with
    ''' "SMS", building the connection string from its server, database, user and password columns.
    ''' It returns True only when the connection reaches the Open state, and only then sets
    ''' FromEmail from that row's Filepath column. No matching row, or any error (which is logged),
    ''' returns False.
    ''' </summary>
    Public Function OpenSMScon(ByRef SMScon As SqlClient.SqlConnection, ByRef FromEmail As String) As Boolean
        gActivity = "Open connection to SMS server"
        Try
            Dim SQL As String
            Dim DS As DataSet
            SQL = "SELECT DataDestNo, DataDestName, DataDestTypeID, Filepath, Servername, Databasename, Username, Password FROM DataDestinations"
            SQL &= " WHERE (DataDestName Like 'SMS%');"
            DS = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL)
            If DS.Tables(0).Rows.Count > 0 Then
                Dim ConStr As String
                ConStr = "Data Source=" & DS.Tables(0).Rows(0)("Servername")
                ConStr &= ";Initial Catalog=" & DS.Tables(0).Rows(0)("DatabaseName")
                ConStr &= ";User ID=" & DS.Tables(0).Rows(0)("UserName")
                ConStr &= ";Password=" & DS.Tables(0).Rows(0)("Password")
                SMScon = New SqlClient.SqlConnection(ConStr)
                SMScon.Open()
                If SMScon.State = ConnectionState.Open Then
                    OpenSMScon = True
                    FromEmail = DS.Tables(0).Rows(0)("Filepath")
                End If
            End If
        Catch ex As Exception
            AddToLog(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Points either ConRemote (for a database) or gDataDestPath (for a folder) at the destination
    ''' numbered DataDestNo, showing progress in frmMain's labels. Asking again for the current
    ''' gDataDestNo does nothing, without checking that the connection is still open. gDataDestNo
    ''' only changes on success, so after a failure the same number is tried again on the next call.
    ''' </summary>
    Public Sub OpenConRemote(ByVal DataDestNo As Integer)
        Dim OK As Boolean = False
        gActivity = "Connecting to data desination"
        Try
            If gDataDestNo = DataDestNo Then
                OK = True
            Else
                Dim SQL As String
                Dim DS As DataSet
                SQL = "SELECT DataDestNo, DataDestName, DataDestTypeID, Filepath, Servername, Databasename, Username, Password FROM DataDestinations;"
                DS = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL)

                Dim FILTER As String = "DataDestNo = " & DataDestNo.ToString
                ' The whole destination table is fetched, then filtered locally to the requested
                ' number.
                Dim DV As New DataView(DS.Tables(0), FILTER, "", DataViewRowState.CurrentRows)
                Dim ConStr As String
                Dim ReturnStr As String
                Dim ConnType As Integer
                Dim LogEvent As String, DBname As String, UserName As String, Password As String, ServerName As String
                If DV.Count > 0 Then
                    ConnType = DV(0)("DataDestTypeID")
                    ' DataDestTypeID values above zero are databases: 1 is SQL Server through
                    ' SQLOLEDB, 2 is an Access file through Jet, and 3 is MySQL over ODBC. Zero or
                    ' less means a folder path.
                    If ConnType > 0 Then            'Not a file
                        frmMain.LblMsg.Text = "Attempting to open database... Please wait"
                        ' DoEvents lets the label repaint before a connection attempt that can
                        ' block for up to the 10-second timeout.
                        Application.DoEvents()
                        ServerName = DV(0)("ServerName")
                        DBname = DV(0)("Databasename")
                        UserName = DV(0)("Username")
                        Password = DV(0)("Password")
                        LogEvent = "Attempting to open database " & DBname & "  at " & ServerName
                        AddToLog(LogEvent)
                        gDataDestIsFile = False
                        ' An open connection is closed and replaced. A connection object that
                        ' exists but is not open is reused as it is.
                        If ConRemote Is Nothing Then
                            ConRemote = New ConnectionClass
                        ElseIf ConRemote.State = ObjectStateEnum.adStateOpen Then
                            ConRemote.Close()
                            ConRemote = New ConnectionClass
                        End If
                        Select Case ConnType
                            Case 1
                                ConStr = "Provider=SQLOLEDB;SERVER=" & ServerName & ";DATABASE=" & DBname & ";UID=" & _
                                    UserName & ";pwd=" & Password & ";"
                                With ConRemote
                                    .ConnectionString = ConStr
                                    .ConnectionTimeout = 10
                                    .Open()
                                End With
                            Case 2
                                With ConRemote
                                    .Provider = "Microsoft.Jet.OLEDB.4.0"
                                    ' For Jet, the Databasename column holds the file path passed
                                    ' to Open; the server and credentials are not used.
                                    .Open(DBname)
                                End With
                            Case 3
                                ConStr = "DRIVER={MySQL ODBC 3.51 Driver};SERVER=" & ServerName & ";DATABASE=" & DBname & ";UID=" & _
                                  UserName & ";PWD=" & Password & "; OPTION=3"

                                With ConRemote
                                    .ConnectionString = ConStr
                                    .ConnectionTimeout = 10
                                    .Open()
                                End With
                        End Select
                        ' A type outside 1 to 3 leaves ConRemote unopened, so OK stays False.
                        If ConRemote.State = ObjectStateEnum.adStateOpen Then
                            frmMain.LblMsg.Text = DBname & " opened."
                            AddToLog(frmMain.LblMsg.Text)
                            frmMain.StatusBoxDB.Text = DBname
                            OK = True
                        End If

                    Else
                        frmMain.LblMsg.Text = "Attempting to find path... Please wait"
                        Application.DoEvents()
                        ' Only the Filepath column matters for a folder destination, and it must
                        ' name an existing directory.
                        Dim path As String = DV(0)("Filepath")
                        If System.IO.Directory.Exists(path) Then
                            OK = True
                            ReturnStr = path & " found OK."
                            gDataDestIsFile = True
                            ' A trailing backslash is removed, so "D:\Data\" is stored as
                            ' "D:\Data". A path without one is stored unchanged.
                            If path.EndsWith("\") = True Then
                                gDataDestPath = Mid(path, 1, Len(path) - 1)
                            Else
                                gDataDestPath = path
                            End If
                            frmMain.StatusBoxDB.Text = gDataDestPath
                        Else
                            ReturnStr = path & " NOT found."
                            AddToLog(ReturnStr)
                        End If
                        frmMain.LblMsg.Text = ReturnStr
                    End If
                Else
                    ReturnStr = "Data destination " & DataDestNo.ToString & " does not exist."
                    frmMain.LblMsg.Text = ReturnStr
                    AddToLog(frmMain.LblMsg.Text)
                End If
            End If
        Catch ex As Exception
            AddToLog(ex.Message)
        End Try
        If OK Then
            gDataDestNo = DataDestNo
        End If
    End Sub
    ''' <summary>
    ''' Returns the ZoneID of the first zone, in ZoneID order, that contains the point, or 0 when
    ''' none does; zone data is loaded on first use. Note that latitude (Ypos) comes first. A zone
    ''' passes only if its bounding box holds the point and two ray-crossing tests give odd counts
    ''' on both sides. The tests use the horizontal line through the point (crossings left and right
    ''' of Xpos) and the vertical line (crossings below and above Ypos).
    ''' </summary>
    Function GetZoneNo(ByVal Ypos As Double, ByVal Xpos As Double) As Integer
        gActivity = "Get Zone"
        ' UBound(Polygons) below 1 means no zones are loaded. PolyLines with UBound below 2 has
        ' never been filled, since LoadPolyLines allocates at least two elements.
        If UBound(Polygons) < 1 Then
            GetPolygonExtremes()
        End If
        If UBound(PolyLines) < 2 Then
            LoadPolyLines()
        End If
        Dim ZoneID As Integer = 0
        Dim PolyID As Integer
        Dim pointInn2 As Integer, pointsOut2 As Integer  'used to count intersections
        Dim intersectX As Double  'intersecition point
        For i = 0 To UBound(Polygons) - 1
            PolyID = Polygons(i).PoligonID
            If Xpos >= Polygons(i).Xmin Then
                If Xpos <= Polygons(i).Xmax Then
                    If Ypos >= Polygons(i).Ymin Then
                        If Ypos <= Polygons(i).Ymax Then
                            pointInn2 = 0
                            pointsOut2 = 0
                            ' First pass: counts edges whose Y range [lower, upper) holds Ypos.
                            ' The half-open test counts a vertex lying exactly at Ypos once, not
                            ' twice, and it leaves out horizontal edges.
                            For p = Polygons(i).StartIndex To Polygons(i).EndIndex
                                Dim IsOK As Boolean = False
                                If PolyLines(p).Y2 > PolyLines(p).Y1 Then
                                    If Ypos >= PolyLines(p).Y1 And Ypos < PolyLines(p).Y2 Then
                                        IsOK = True
                                    End If
                                Else
                                    If Ypos >= PolyLines(p).Y2 And Ypos < PolyLines(p).Y1 Then
                                        IsOK = True
                                    End If
                                End If
                                If IsOK Then 'Ypos=Y1.Y then Line segment is parallel to X axes
                                    'check to see if ray from point-in intersects with the line
                                    If PolyLines(p).X1 = PolyLines(p).X2 Then 'line is perperdicular to X asis
                                        intersectX = PolyLines(p).X1
                                    Else
                                        If PolyLines(p).m = 0 Then
                                            intersectX = Xpos
                                        Else
                                            'y = mx + c
                                            'x = (y - c)/m
                                            intersectX = (Ypos - PolyLines(p).c) / PolyLines(p).m
                                        End If
                                    End If
                                    ' Crossings left of Xpos go to pointInn2, the rest to
                                    ' pointsOut2. Example: for the square
                                    ' (0,0),(10,0),(10,10),(0,10) and the point (5,5), the edge at
                                    ' X=0 lies left and the edge at X=10 lies right. That gives
                                    ' one each, so both counts are odd.
                                    If intersectX < Xpos Then
                                        pointInn2 += 1
                                    Else
                                        pointsOut2 += 1
                                    End If
                                End If
                            Next
                            ' An even count on either side rejects the zone, so the point must
                            ' test inside from both directions.
                            If pointInn2 Mod 2 = 0 Then 'no remainder - even no of intersections - out
                                GoTo NextPoly
                            End If
                            If pointsOut2 Mod 2 = 0 Then 'no remainder - even no of intersections - out
                                GoTo NextPoly
                            End If

                            'Check now against horizontal line - if point intersect with the line then the X values are the same, 
                            '   line crosses line going both ways, else if it crosses going one way crosses back
                            'y = mx + c
                            'x = (y - c)/m
                            pointInn2 = 0
                            pointsOut2 = 0
                            ' Second pass: counts edges whose X range [lower, upper) holds Xpos,
                            ' with the crossing height computed as m * Xpos + c. A vertical edge
                            ' has an empty X range and so never passes this test.
                            For p = Polygons(i).StartIndex To Polygons(i).EndIndex
                                Dim IsOK As Boolean = False
                                If PolyLines(p).X2 > PolyLines(p).X1 Then
                                    If Xpos >= PolyLines(p).X1 And Xpos < PolyLines(p).X2 Then
                                        IsOK = True
                                    End If
                                Else
                                    If Xpos >= PolyLines(p).X2 And Xpos < PolyLines(p).X1 Then
                                        IsOK = True
                                    End If
                                End If
                                If IsOK Then 'Ypos=Y1.Y then Line segment is parallel to X axes
                                    ' check to see if ray from point-in intersects with the line
                                    ' y = mx + c
                                    ' Yband = m.Xpos + c
                                    If PolyLines(p).X1 = PolyLines(p).X2 Then
                                        GoTo NextPoly
                                    Else
                                        Dim Yband As Double = PolyLines(p).m * Xpos + PolyLines(p).c
                                        ' For the square example, the bottom edge gives Yband 0
                                        ' (below Ypos 5) and the top edge gives 10 (above). Both
                                        ' counts are 1, so the square's ZoneID is returned.
                                        If Yband < Ypos Then
                                            pointInn2 += 1
                                        Else
                                            pointsOut2 += 1
                                        End If
                                    End If
                                End If
                            Next
                            If pointInn2 Mod 2 = 0 Then 'no remainder - even no of intersections - out
                                GoTo NextPoly
                            End If
                            If pointsOut2 Mod 2 = 0 Then 'no remainder - even no of intersections - out
                                GoTo NextPoly
                            End If
                            ' Exit For keeps the first matching zone when zones overlap.
                            ZoneID = PolyID
                            Exit For
                        End If
                    End If
                End If
            End If
NextPoly:
        Next
        Return ZoneID
    End Function
    ''' <summary>
    ''' Returns False when the given project activity has any prerequisite
    ''' (ActivityPrerequisites.MilestoneCode) whose own ProjectActivities row in the same project
    ''' has Status below 2. Otherwise it returns True, including when the activity has no
    ''' prerequisites. A failing query is not caught here.
    ''' </summary>
    Public Function CheckPreRequisites(ByVal ProjectNumber As Integer, ByVal ActivityCode As String) As Boolean
        CheckPreRequisites = True 'assume prequisites have been met
        Dim DS As New DataSet
        Dim SQL As String

        gActivity = "Check Prerequisites"
        '    'Check any prerequisites in the Project
        SQL = "SELECT ProjectActivities_1.ActivityCode, ProjectActivities_1.Status"
        SQL &= " FROM (ProjectActivities INNER JOIN ActivityPrerequisites ON ProjectActivities.ActivityCode = ActivityPrerequisites.ActivityCode) INNER JOIN ProjectActivities AS ProjectActivities_1 ON (ProjectActivities.ProjectNumber = ProjectActivities_1.ProjectNumber) AND (ActivityPrerequisites.MilestoneCode = ProjectActivities_1.ActivityCode)"
        SQL &= " WHERE (((ProjectActivities.ProjectNumber)=" & ProjectNumber.ToString & ")"
        SQL &= "  AND ((ProjectActivities.ActivityCode)='" & Replace(ActivityCode, "'", "''") & "') AND ((ProjectActivities_1.Status)<2));"
        DS = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL)
        If DS.Tables(0).Rows.Count > 0 Then
            '    'This activity is dependent on other(s) being completed
            CheckPreRequisites = False
        End If
    End Function
    ''' <summary>
    ''' Links measured rows to existing open jobs. It selects jobs of the import definition with no
    ''' NextJobNo, and when ProjectNumber &gt; 0 also of that project and activity. Each job is
    ''' looked up by PremiseID in DSMeasured's premise column, and a hit writes its JobNo into that
    ''' row's Mapped_JobNo column. With CancelExisting, jobs whose premise is absent are marked
    ''' Cancelled at the current time and saved, and the UpdateData result is returned; otherwise
    ''' the result is 0.
    ''' </summary>
    Public Function MapExistingJobs(ByRef DSMeasured As DataSet, ByVal PremiseColNo As Integer, ByVal ImportDefNo As Integer, ByVal CancelExisting As Boolean, ByVal ProjectNumber As Integer, ByVal ActivityCode As String) As Integer
        Dim DS As DataSet, DV As DataView
        Dim idx As Integer, i As Integer
        Dim SortStr As String, PremID As String
        Dim SQL As String
        gActivity = "Map existing jobs"
        Try
            'Get all New/Assigned existing Jobs
            DS = New DataSet
            SQL = "SELECT JobNo, PremiseID, JobStatus, CompleteDate, NextJobNo FROM Jobs "
            SQL &= " WHERE (ImportDefNo=" & ImportDefNo.ToString & ") AND (NextJobNo Is Null)"
            If ProjectNumber > 0 Then
                SQL &= " AND (ProjectNumber = " & ProjectNumber.ToString & ") AND (ActivityCode = '" & Replace(ActivityCode, "'", "''") & "')"
            Else
                SQL &= ";"
            End If
            DS = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL)

            'Fill a dataview with the measured premises
            SortStr = DSMeasured.Tables(0).Columns(PremiseColNo).ColumnName
            ' DV.Find needs the view sorted on the searched column. It returns the index of one
            ' row matching PremID, or -1.
            DV = New DataView(DSMeasured.Tables(0), "", SortStr, DataViewRowState.CurrentRows)
            DV.Sort = SortStr

            For i = 0 To DS.Tables(0).Rows.Count - 1
                PremID = DS.Tables(0).Rows(i)("PremiseID")
                idx = DV.Find(PremID)
                If idx >= 0 Then
                    DV(idx)("Mapped_JobNo") = DS.Tables(0).Rows(i)("Jobno")
                Else
                    If CancelExisting Then
                        DS.Tables(0).Rows(i)("JobStatus") = "Cancelled"
                        DS.Tables(0).Rows(i)("CompleteDate") = Now()
                    End If
                End If
            Next
            If CancelExisting Then
                ' UpdateData gets the SELECT that produced DS together with the changed job rows.
                MapExistingJobs = gXMLdbservice.UpdateData(gGroupname, gUserName, gPassword, SQL, DS)
            End If
        Catch ex As Exception
            AddToLog(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Handles cancelled jobs not yet exported: NextJobNo is null and CompleteDate is above 2. For
    ''' each, it runs the job type's export rules with negative ExportRuleNo, from -1 downward. Each
    ''' rule whose condition holds builds a comma-separated value list and passes it to
    ''' ExecuteExternal with the rule's FunctionName. Every processed job then gets NextJobNo = 0,
    ''' which keeps it out of this query next time, and all rows are saved in one UpdateData.
    ''' Returns the number of rules executed.
    ''' </summary>
    Public Function ExportCancelled() As Integer
        Dim DS As DataSet
        Dim i As Integer
        Dim c As Integer = 0
        gActivity = "Export Cancelled"
        Try
            Dim SQL = "Select JobNo, JobTypeID, NextJobNo, JobInfo FROM Jobs Where (CompleteDate > 2) AND (NextJobNo is Null) AND (JobStatus = 'Cancelled');"
            DS = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL)

            If DS.Tables(0).Rows.Count > 0 Then
                Dim DS2 As New DataSet
                Dim DV2 As New DataView
                Dim SQL2 As String
                Dim JobNo As Integer, JobTypeID As Integer, JobInfo As String
                Dim FunctionName As String, ParameterList As String = ""
                Dim o As Integer, m As Integer
                Dim HeaderID As Integer
                Dim InfoValue As String, Method As String, InfoVal As String
                Dim DoIt As Boolean
                For i = 0 To DS.Tables(0).Rows.Count - 1
                    JobNo = DS.Tables(0).Rows(i)("JobNo")
                    JobTypeID = DS.Tables(0).Rows(i)("JobTypeID")
                    If IsDBNull(DS.Tables(0).Rows(i)("JobInfo")) Then
                        JobInfo = ""
                    Else
                        JobInfo = DS.Tables(0).Rows(i)("JobInfo")
                    End If
                    SQL2 = "SELECT ExportRuleNo, FunctionName, ParameterList, HeaderID, InfoValue, Method"
                    SQL2 &= " FROM ExportRules WHERE (JobTypeID = " & JobTypeID.ToString & ") and (ExportRuleNo < 0)"
                    SQL2 &= " ORDER BY ExportRuleNo DESC;"
                    DS2 = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL2)
                    ' Sorting "ExportRuleNo DESC" on negative numbers runs -1, then -2, then -3.
                    DV2 = New DataView(DS2.Tables(0), "", "ExportRuleNo DESC", DataViewRowState.CurrentRows)
                    If DV2.Count > 0 Then
                        For m = 0 To DV2.Count - 1
                            DoIt = False
                            FunctionName = DV2(m)("FunctionName")
                            ParameterList = DV2(m)("ParameterList")
                            ' A rule missing any of HeaderID, InfoValue or Method applies
                            ' unconditionally. Only a rule with all three set is tested against
                            ' the job's JobInfo through GetInfoVal and RuleMatch.
                            If IsDBNull(DV2(m)("HeaderID")) Then
                                HeaderID = 0
                                DoIt = True
                            Else
                                HeaderID = DV2(m)("HeaderID")
                            End If
                            If IsDBNull(DV2(m)("InfoValue")) Then
                                InfoValue = ""
                                DoIt = True
                            Else
                                InfoValue = DV2(m)("InfoValue")
                            End If
                            If IsDBNull(DV2(m)("Method")) Then
                                Method = ""
                                DoIt = True
                            Else
                                Method = DV2(m)("Method")
                            End If
                            If Not DoIt Then
                                InfoVal = GetInfoVal(JobInfo, HeaderID)
                                DoIt = RuleMatch(InfoVal, InfoValue, Method)
                            End If
                            If DoIt Then
                                If Trim(ParameterList) = "" Then
                                    InfoVal = ""
                                Else
                                    ' Each item is either a literal in parentheses, taken without
                                    ' them, or a field name resolved by GetFieldValue. Example:
                                    ' "AccountNo, (Closed)" gives the job's AccountNo, then a
                                    ' comma, then Closed. RemoteCommand splits on commas again, so
                                    ' a value that itself contains a comma becomes two parameters.
                                    Dim Parts() As String = Split(ParameterList, ",")
                                    Dim Values(UBound(Parts)) As String
                                    For o = 0 To UBound(Parts)
                                        Parts(o) = Trim(Parts(o))
                                        If Parts(o).StartsWith("(") Then
                                            Values(o) = Mid(Parts(o), 2, Len(Parts(o)) - 2)
                                        Else
                                            Values(o) = GetFieldValue(JobNo, Parts(o))
                                        End If
                                    Next
                                    InfoVal = Values(0)
                                    For o = 1 To UBound(Parts)
                                        InfoVal &= "," & Values(o)
                                    Next
                                End If
                                ExecuteExternal(FunctionName, InfoVal)
                                c += 1
                            End If
                        Next
                    End If
                    ' NextJobNo is set even when no rule ran, so every selected job counts as
                    ' handled.
                    DS.Tables(0).Rows(i)("NextJobNo") = 0
                Next
                m = gXMLdbservice.UpdateData(gGroupname, gUserName, gPassword, SQL, DS)
            End If
        Catch ex As Exception
            AddToLog(ex.Message)
        End Try
        Return c
    End Function
    ''' <summary>
    ''' Fills latitude and longitude for rows of DSnew that had none. Rows with a null latitude are
    ''' set to 0,0 and flagged SyncFlag = 1; all others get SyncFlag = 0. Each flagged row is first
    ''' looked up in the gDVgeoCodes cache by exact StreetNo, Street and Suburb. On a miss, the
    ''' address is sent to the web geocoder at My.Settings.GeoCodeURL, and the answer, success or
    ''' failure, is added to the cache. Rows not resolved keep 0,0. Any error stops the remaining
    ''' lookups and is logged.
    ''' </summary>
    Public Sub GeoCode(ByRef DSnew As DataSet)
        Dim SQL As String
        Dim DR As DataRow
        Dim DV As DataView
        Dim i As Integer
        Dim Filt As String
        Dim xmlSt As String
        Dim lat As Double
        Dim lng As Double
        Dim url As String
        Dim FindStr As String
        Dim idx As Integer
        Dim idx2 As Integer
        Dim Errors As Integer = 0
        Dim JobsFixed As Integer = 0
        Dim j As Integer
        gActivity = "Geocode"

        For i = 0 To DSnew.Tables(0).Rows.Count - 1
            If IsDBNull(DSnew.Tables(0).Rows(i)("latitude")) Then
                DSnew.Tables(0).Rows(i)("latitude") = 0
                DSnew.Tables(0).Rows(i)("longitude") = 0
                DSnew.Tables(0).Rows(i)("SyncFlag") = 1
            Else
                DSnew.Tables(0).Rows(i)("SyncFlag") = 0
            End If
        Next
        ' The view keeps the flagged rows even after their coordinates change, because SyncFlag is
        ' not touched in the loop.
        DV = New DataView(DSnew.Tables(0), "SyncFlag=1", "", DataViewRowState.CurrentRows)
        Try
            If DV.Count < 1 Then Exit Sub
            url = My.Settings.GeoCodeURL & "?address="
            Dim webClient As New System.Net.WebClient
            Application.DoEvents()
            webClient.Proxy = LocalProxy
            ' LocalProxy must be set: reading Credentials from Nothing throws, and the error is
            ' logged before any lookup is made.
            webClient.Credentials = LocalProxy.Credentials
            For j = 0 To DV.Count - 1
                SQL = ""
                Filt = ""
                Dim street As String = ""
                Dim strStreetNo As String = ""
                Dim strStreet As String = ""
                Dim strSuburb As String = ""
                ' Example: StreetNo "12", Street "Main Rd" and Suburb "Town" give the filter
                ' (StreetNo = '12') AND (Street = 'Main Rd') AND (Suburb = 'Town') and the address
                ' text "12+Main Rd,+Town".
                If Not IsDBNull(DV(j)("StreetNo")) Then
                    If Trim(DV(j)("StreetNo")) <> "" Then
                        strStreetNo = Trim(DV(j)("StreetNo"))
                        Filt = "(StreetNo = '" & Trim(DV(j)("StreetNo")).Replace("'", "''") & "')"
                        street = Trim(DV(j)("StreetNo"))
                    End If
                End If
                If Not IsDBNull(DV(j)("Street")) Then
                    If Trim(DV(j)("Street")) <> "" Then
                        strStreet = Trim(DV(j)("Street"))
                        If Filt = "" Then
                            street = Trim(DV(j)("Street")) & ","
                            Filt = "(Street = '" & Trim(DV(j)("Street")).Replace("'", "''") & "')"
                        Else
                            street &= "+" & Trim(DV(j)("Street")) & ","
                            Filt &= " AND (Street = '" & Trim(DV(j)("Street")).Replace("'", "''") & "')"
                        End If
                    End If
                End If
                If Not IsDBNull(DV(j)("Suburb")) Then
                    If Trim(DV(j)("Suburb")) <> "" Then
                        strSuburb = Trim(DV(j)("Suburb"))
                        If Filt = "" Then
                            street = Trim(DV(j)("Suburb"))
                            Filt = "(Suburb = '" & Trim(DV(j)("Suburb")).Replace("'", "''") & "')"
                        Else
                            street &= "+" & Trim(DV(j)("Suburb"))
                            Filt &= " AND (Suburb = '" & Trim(DV(j)("Suburb")).Replace("'", "''") & "')"
                        End If
                    End If
                End If

                ' A job with no address is left without coordinates: an empty filter would match
                ' every cached address.
                If Filt = "" Then Continue For
                gDVgeoCodes.RowFilter = Filt
                If gDVgeoCodes.Count > 0 Then
                    DV(j)("latitude") = gDVgeoCodes(0)("latitude")
                    DV(j)("longitude") = gDVgeoCodes(0)("longitude")
                    ' A cached latitude of 0 records an earlier failed lookup; it is counted as an
                    ' error and not tried again.
                    If gDVgeoCodes(0)("latitude") = 0 Then
                        Errors += 1
                    Else
                        JobsFixed += 1
                    End If
                Else
                    DR = gDSgeoCodes.Tables(0).NewRow
                    DR("StreetNo") = strStreetNo
                    DR("Street") = strStreet
                    DR("Suburb") = strSuburb
                    ' Continuing the example, once the country reference is appended and spaces
                    ' become "+", the address reads "12+Main+Rd,+Town,+" followed by the
                    ' CountryRef text.
                    street &= ",+" & My.Settings.CountryRef
                    street = street.Replace(" ", "+")
                    street = street.Replace("++", "+")
                    SQL = url & street & "&sensor=false"
                    xmlSt = webClient.DownloadString(SQL)
                    If xmlSt <> "" Then
                        ' The response is searched as text, not parsed. The number starts 7
                        ' characters after the match, just past the colon, and ends at the next
                        ' comma, so "lat" : -26.5, yields -26.5 through Val. Only the first "lat"
                        ' in the response is read.
                        FindStr = """lat"" :"
                        lat = 0
                        idx = InStr(1, xmlSt, FindStr, CompareMethod.Text)
                        If idx > 1 Then
                            idx2 = InStr(idx, xmlSt, ",", CompareMethod.Text)
                            If idx2 > 0 Then
                                lat = Val(Mid(xmlSt, idx + 7, idx2 - (idx + 7)))
                            End If
                        End If
                        If Not lat = 0 Then
                            FindStr = """lng"" :"
                            ' The lng search starts from the comma that ended the lat value, so
                            ' the longitude read is the one after that latitude.
                            idx = InStr(idx2, xmlSt, FindStr, CompareMethod.Text)
                            If idx > 1 Then
                                idx2 = InStr(idx, xmlSt, ",", CompareMethod.Text)
                                If idx2 > 0 Then
                                    lng = Val(Mid(xmlSt, idx + 7, idx2 - (idx + 7)))
                                End If
                            End If
                        End If
                        ' A coordinate of exactly 0 counts as not found, so both must be non-zero
                        ' for a hit.
                        If Not lat = 0 And Not lng = 0 Then 'Success !!
                            '        'enter string and coordinates into geocodes db table
                            DR("latitude") = lat
                            DR("longitude") = lng
                            DV(j)("latitude") = lat
                            DV(j)("longitude") = lng
                            JobsFixed += 1
                        Else
                            DR("latitude") = 0
                            DR("longitude") = 0
                            Errors += 1
                        End If
                    End If
                    ' The cache row is added whatever the outcome, so a failed address is not
                    ' queried again while gDSgeoCodes is kept. When the response was empty, no
                    ' coordinates are assigned to it.
                    gDSgeoCodes.Tables(0).Rows.Add(DR)
                End If
                Application.DoEvents()
            Next
        Catch ex As Exception
            AddToLog(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the HeaderID of the template row with the given job type and InfoHeader text, or -1
    ''' when there is none. With several matches, the first in the table's order wins.
    ''' </summary>
    Public Function GetHeaderID(ByRef DSTemplates As DataSet, ByVal JobTypeID As Integer, ByVal InfoHeader As String) As Integer
        Dim FILTER As String = "(JobTypeID = " & JobTypeID.ToString & ") AND (InfoHeader = '" & Replace(InfoHeader, "'", "''") & "')"
        GetHeaderID = -1
        Dim DV As New DataView(DSTemplates.Tables(0), FILTER, "", DataViewRowState.CurrentRows)
        If DV.Count > 0 Then
            GetHeaderID = DV(0)("HeaderID")
        End If
    End Function
    ''' <summary>
    ''' Maps an ADO field type to a .NET type. Only the listed date, numeric, boolean and binary
    ''' types are mapped; any other ADO type, including the string and GUID types, falls back to
    ''' System.String.
    ''' </summary>
    Function ToSystemType(ByVal AdodbType As ADODB.DataTypeEnum) As System.Type
        Select Case AdodbType
            Case ADODB.DataTypeEnum.adDate
                Return System.Type.GetType("System.DateTime")

            Case ADODB.DataTypeEnum.adDBDate
                Return System.Type.GetType("System.DateTime")

            Case ADODB.DataTypeEnum.adDBTime
                Return System.Type.GetType("System.DateTime")

            Case ADODB.DataTypeEnum.adDBTimeStamp
                Return System.Type.GetType("System.DateTime")

            Case ADODB.DataTypeEnum.adDecimal
                Return System.Type.GetType("System.Decimal")

            Case ADODB.DataTypeEnum.adCurrency
                Return System.Type.GetType("System.Decimal")

            Case ADODB.DataTypeEnum.adInteger
                Return System.Type.GetType("System.Int32")

            Case ADODB.DataTypeEnum.adBinary
                Return System.Type.GetType("System.Byte[]")

            Case ADODB.DataTypeEnum.adBoolean
                Return System.Type.GetType("System.Boolean")

            Case ADODB.DataTypeEnum.adDouble
                Return System.Type.GetType("System.Double")

            Case ADODB.DataTypeEnum.adNumeric
                Return System.Type.GetType("System.Decimal")

            Case ADODB.DataTypeEnum.adSingle
                Return System.Type.GetType("System.Single")

            Case ADODB.DataTypeEnum.adTinyInt
                Return System.Type.GetType("System.Byte")

            Case Else
                Return System.Type.GetType("System.String")

        End Select

    End Function
    ''' <summary>
    ''' Finds the value for HeaderID in a JobInfo string of "id=value|" entries. Example:
    ''' "3=Red|7=Big|" with HeaderID 7 returns "Big". The id part goes through Val, so "07" also
    ''' matches 7, and the value is everything after the first "=". No match returns "".
    ''' </summary>
    Function GetInfoVal(ByRef JobInfo As String, ByRef HeaderID As Integer) As String
        Dim idx As Integer, HeadVal As Integer, ans As Integer, parts() As String
        GetInfoVal = ""
        parts = Split(JobInfo, "|")
        ' The loop stops before the last piece, which is empty when JobInfo ends with "|". An
        ' entry not followed by "|" is therefore never read.
        For idx = 0 To UBound(parts) - 1
            ans = InStr(1, parts(idx), "=", CompareMethod.Text)
            If ans > 1 Then
                HeadVal = Val(Mid(parts(idx), 1, ans - 1))
                If HeadVal = HeaderID Then
                    GetInfoVal = Mid(parts(idx), ans + 1)
                    Exit For
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' Returns one value of a job as text. FieldName is first matched, ignoring case, against the
    ''' columns of the job's Jobs row: a null gives "", a date gives its whole OLE Automation day
    ''' number, and anything else gives its value. If no column matches, the name is looked up as an
    ''' InfoHeader in the job type's JobTemplates and its value read from JobInfo; "ERR_NOT FOUND"
    ''' is returned when the template lacks it. A job number with no row returns "".
    ''' </summary>
    Function GetFieldValue(ByVal JobNo As Integer, ByVal FieldName As String) As String
        Dim DV As New DataView
        Dim DS As DataSet
        Dim SQL As String
        Dim idx As Integer
        Dim NotJobInfo As Boolean
        GetFieldValue = ""
        NotJobInfo = False

        idx = 0
        SQL = "Select * From Jobs Where (JobNo = " & JobNo.ToString & ");"
        DS = New DataSet
        DS = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL)
        DV = New DataView(DS.Tables(0), "", "", DataViewRowState.CurrentRows)
        If DV.Count > 0 Then
            Try
                Dim HeaderUpper As String = UCase(FieldName)
                ' When no column matches, idx ends one past the last column and Columns(idx)
                ' throws. The empty Catch then leaves NotJobInfo False, which sends the lookup to
                ' JobInfo.
                For idx = 0 To DV.Table.Columns.Count - 1
                    If UCase(DV.Table.Columns.Item(idx).ColumnName) = HeaderUpper Then Exit For
                Next
                Dim sType As String = DV.Table.Columns(idx).DataType.ToString
                If IsDBNull(DV(0)(FieldName)) Then
                    GetFieldValue = ""
                ElseIf sType.Contains("Date") Then
                    Dim d1 As Date = DV(0)(FieldName)
                    ' Fix drops the time of day, so noon on a date gives the same number as
                    ' midnight on that date.
                    Dim d2 As Integer = Fix(d1.ToOADate)
                    GetFieldValue = d2.ToString
                Else
                    GetFieldValue = DV(0)(FieldName)
                End If
                NotJobInfo = True
            Catch

            End Try
            If Not NotJobInfo Then
                Dim DVja As New DataView
                Dim Typ As Integer = DV(0)("JobTypeID")
                Dim JobInfo As String = DV(0)("JobInfo").ToString
                Dim DSja As DataSet
                Dim ans As Integer
                SQL = "SELECT HeaderID FROM JobTemplates"
                SQL &= " WHERE (JobTypeID=" & Typ.ToString & ")"
                SQL &= "  AND (InfoHeader='" & Replace(FieldName, "'", "''") & "');"
                DSja = New DataSet
                DSja = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL)
                DVja = New DataView(DSja.Tables(0), "", "", DataViewRowState.CurrentRows)
                If DVja.Count > 0 Then
                    ans = DVja(0)(0)
                    GetFieldValue = GetInfoVal(JobInfo, ans)
                Else
                    ans = -1
                    GetFieldValue = "ERR_NOT FOUND"
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Builds the JobInfo for a job of type NextJobTypeID from one of type FromJobTypeID, keeping
    ''' only entries whose source header is a label (InputboxType "L"); other entries are dropped.
    ''' Each label is matched by its InfoHeader text to a label header of the next type. If none
    ''' exists, one is added to that type's template with the next free HeaderID and page and rank
    ''' 0, and the template is saved. Example: "4=Note|9=5|", where 4 is a label matching header 12,
    ''' gives "12=Note|".
    ''' </summary>
    Function TransferLabels(ByVal FromJobTypeID As Integer, ByVal NextJobTypeID As Integer, ByVal JobInfo As String) As String
        Dim SQL As String
        Dim DS1 As DataSet
        Dim DS2 As DataSet
        Dim FILTER As String
        Dim DR As DataRow
        Dim DV1 As DataView
        Dim DV2 As DataView
        Dim InfoHeader As String
        Dim JobInfoArray() As String
        Dim idx As Integer
        Dim HeaderIDfrom As Integer
        Dim NewHeaderID As Integer
        Dim MaxHeaderID As Integer = 0
        Dim InfoValue As String = ""
        Dim doAdd As Boolean = False
        Dim NextJobInfo As String = ""
        Dim i As Integer

        SQL = "SELECT JobTypeID, HeaderID, InfoHeader, PageNo, RankNo, InputboxType"
        SQL &= " FROM JobTemplates WHERE (JobTypeID=" & FromJobTypeID.ToString & ");"
        DS1 = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL)
        DV1 = New DataView(DS1.Tables(0), "", "HeaderID", DataViewRowState.CurrentRows)

        SQL = "SELECT JobTypeID, HeaderID, InfoHeader, PageNo, RankNo, InputboxType"
        SQL &= " FROM JobTemplates WHERE (JobTypeID=" & NextJobTypeID.ToString & ");"
        DS2 = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL)
        DV2 = New DataView(DS2.Tables(0), "", "HeaderID", DataViewRowState.CurrentRows)

        If DV2.Count > 0 Then
            ' DV2 is sorted by HeaderID, so its last row holds the highest id, and new label
            ' headers count up from there.
            MaxHeaderID = DV2(DV2.Count - 1)("HeaderID")
        End If

        ' As in GetInfoVal, the final piece after the last "|" is skipped.
        JobInfoArray = Split(JobInfo, "|")
        For idx = 0 To UBound(JobInfoArray) - 1
            i = InStr(1, JobInfoArray(idx), "=", CompareMethod.Text)
            If i > 1 Then
                HeaderIDfrom = Val(Mid(JobInfoArray(idx), 1, i - 1))
                InfoValue = Mid(JobInfoArray(idx), i + 1)
                FILTER = "HeaderID = " & HeaderIDfrom.ToString
                DV1.RowFilter = FILTER
                If DV1.Count > 0 Then
                    If DV1(0)("InputboxType") = "L" Then 'Is a label - so copy to next Job
                        InfoHeader = DV1(0)("InfoHeader")
                        FILTER = "(InfoHeader = '" & InfoHeader.Replace("'", "''") & "') AND (InputboxType = 'L')"
                        ' Each RowFilter replaces the previous one, and newly added rows pass it
                        ' too, so a label repeated in JobInfo is added to the template only once.
                        DV2.RowFilter = FILTER
                        If DV2.Count < 1 Then
                            MaxHeaderID += 1
                            DR = DS2.Tables(0).NewRow
                            DR("JobTypeID") = NextJobTypeID
                            DR("HeaderID") = MaxHeaderID
                            DR("InfoHeader") = InfoHeader
                            DR("PageNo") = 0
                            DR("RankNo") = 0
                            DR("InputboxType") = "L"
                            DS2.Tables(0).Rows.Add(DR)
                            NewHeaderID = MaxHeaderID
                            doAdd = True
                        Else
                            NewHeaderID = DV2(0)("HeaderID")
                        End If
                        NextJobInfo &= NewHeaderID.ToString & "=" & InfoValue & "|"
                    End If
                End If
            End If
        Next
        If doAdd Then
            ' SQL still holds the query for the next type's templates, which UpdateData pairs with
            ' DS2.
            i = gXMLdbservice.UpdateData(gGroupname, gUserName, gPassword, SQL, DS2)
        End If
        Return NextJobInfo
    End Function
    ''' <summary>
    ''' Evaluates a formula of the form Name(i,j,...), where each argument is a column index into
    ''' DR. Example: "Total(2,5)" calls GetExternalFunction("Total", DR(2) &amp; "," &amp; DR(5),
    ''' ""). A formula without "(", or written as "Name()", calls the function with no parameters.
    ''' </summary>
    Function GetDerivedFunction(ByVal Formula As String, ByVal DR As DataRow) As String
        Dim i As Integer, parts As String, FunctionName As String
        Dim idx As Integer
        Dim ParamList As String = ""
        Dim Params() As String
        i = InStr(1, Formula, "(", CompareMethod.Binary)
        If i > 0 Then
            FunctionName = Trim(Mid(Formula, 1, i - 1))
            parts = Trim(Mid(Formula, i + 1))
            If Len(parts) > 1 Then
                ' The last character is dropped as the closing ")".
                parts = Mid(parts, 1, Len(parts) - 1)   'Remove last ")"
                Params = Split(parts, ",")
                ' Val reads the leading number, so " 5" and "5" both select column 5, and a
                ' non-numeric argument selects column 0.
                idx = Val(Params(0))
                ParamList = DR(idx).ToString
                For i = 1 To UBound(Params)
                    idx = Val(Params(i))
                    ParamList &= "," & DR(idx).ToString
                Next
            End If
        Else
            FunctionName = Trim(Formula)
        End If
        GetDerivedFunction = GetExternalFunction(FunctionName, ParamList, "")
    End Function
    ''' <summary>
    ''' Runs a named query from FunctionNames on that function's data destination and returns the
    ''' first row as text. A single column is formatted with FormatHow; several columns are joined
    ''' as "Name=value, Name=value". No rows gives "". An unknown function name leaves the SQL empty
    ''' and the destination number 0.
    ''' </summary>
    Function GetExternalFunction(ByVal FunctionName As String, ByVal ParameterList As String, ByVal FormatHow As String) As String
        GetExternalFunction = ""
        Dim SQL As String, DS As DataSet, DV As New DataView
        Dim DestNo As Integer
        Dim RS As New ADODB.Recordset
        Dim funCom As String, i As Integer
        funCom = ""
        Try
            SQL = "Select SQLstring, DataDestNo From FunctionNames Where (FunctionName = '" & Replace(FunctionName, "'", "''") & "');"
            DS = New DataSet
            DS = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL)
            DV = New DataView(DS.Tables(0), "", "", DataViewRowState.CurrentRows)
            If DV.Count > 0 Then
                funCom = DV(0).Item(0)
                DestNo = DV(0).Item(1)
            End If
            OpenConRemote(DestNo)

            SQL = funCom

            With RS
                .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                .LockType = ADODB.LockTypeEnum.adLockReadOnly
                ' The recordset is forward-only and read-only, which is all that reading the first
                ' row needs.
                .Open(RemoteCommand(SQL, ParameterList))
                If Not .BOF Then
                    If .Fields.Count < 2 Then
                        GetExternalFunction = Format(.Fields.Item(0).Value, FormatHow)
                    Else
                        GetExternalFunction = .Fields.Item(0).Name & "=" & .Fields.Item(0).Value.ToString
                        For i = 1 To .Fields.Count - 1
                            GetExternalFunction &= ", " & .Fields.Item(i).Name & "=" & .Fields.Item(i).Value.ToString
                        Next
                    End If
                End If
                .Close()
            End With
        Catch ex As Exception
            AddToLog(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Looks up a named statement in FunctionNames, opens its data destination, and executes it
    ''' with ParameterList bound by RemoteCommand. Statements that begin with SELECT are passed over
    ''' without running; only other statements are executed. Errors are logged, not raised.
    ''' </summary>
    Sub ExecuteExternal(ByVal FunctionName As String, ByVal ParameterList As String)
        Dim SQL As String, DS As DataSet, DV As New DataView
        Dim DestNo As Integer
        Dim funCom As String
        funCom = ""
        Try
            SQL = "Select SQLstring, DataDestNo From FunctionNames Where (FunctionName = '" & Replace(FunctionName, "'", "''") & "');"
            DS = New DataSet
            DS = gXMLdbservice.SelectQuery(gGroupname, gUserName, gPassword, SQL)
            DV = New DataView(DS.Tables(0), "", "", DataViewRowState.CurrentRows)
            If DV.Count > 0 Then
                funCom = DV(0).Item(0)
                DestNo = DV(0).Item(1)
            End If
            OpenConRemote(DestNo)

            SQL = funCom
            ' UCase makes the SELECT test case-insensitive, but leading spaces keep it from
            ' matching.
            If UCase(SQL).StartsWith("SELECT") Then
            Else
                RemoteCommand(SQL, ParameterList).Execute()
            End If
        Catch ex As Exception
            AddToLog(ex.Message)
        End Try
    End Sub
    ' A command on ConRemote for a function's SQL. Each @ParameterN, with the quotes around it,
    ' becomes an ODBC marker (?), and the Nth value of ParameterList is added for it, in the order the
    ' markers stand. A bare @Parameter takes the first value; a marker with no value, or every marker
    ' when ParameterList is empty, stays as it is.
    Function RemoteCommand(ByVal SQL As String, ByVal ParameterList As String) As ADODB.Command
        Dim Cmd As New ADODB.Command
        ' An empty ParameterList still splits into one empty element, but the Trim test below
        ' skips substitution entirely.
        Dim parr() As String = Split(ParameterList, ",")
        If Trim(ParameterList) <> "" Then
            ' The quoted form comes first in the pattern, so a marker written as '@Parameter1'
            ' loses its quotes along with it.
            SQL = System.Text.RegularExpressions.Regex.Replace(SQL, "'@Parameter(\d*)'|@Parameter(\d*)", _
                Function(Found As System.Text.RegularExpressions.Match)
                    ' Only one of the two groups matches, so joining them yields the digits; no
                    ' digits gives Val 0, which is raised to 1. Example: "'@Parameter2'" with the
                    ' list "a,b" gives n = 2 and binds "b".
                    Dim n As Integer = Math.Max(Val(Found.Groups(1).Value & Found.Groups(2).Value), 1)
                    If n > parr.Length Then Return Found.Value
                    ' Parameters are appended in the order the markers are met, matching the
                    ' positional "?" markers, with a size of the value's length plus one.
                    Cmd.Parameters.Append(Cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Len(parr(n - 1)) + 1, parr(n - 1)))
                    Return "?"
                End Function)
        End If
        ' The command binds to whatever ConRemote holds at this moment, so OpenConRemote must have
        ' chosen the destination first.
        Cmd.ActiveConnection = ConRemote
        Cmd.CommandText = SQL
        Return Cmd
    End Function
    ''' <summary>
    ''' Tests a job's info value against a rule value using the named Method. Contains, StartsWith
    ''' and EndsWith are case-sensitive. LessThan and MoreThan compare leading numbers through Val,
    ''' so "12abc" counts as 12. ShorterThan and LongerThan compare the length of InfoValue with the
    ''' number in the rule value. An unknown or empty Method returns False. Example: LongerThan with
    ''' "ABCDE" and rule "3" is True.
    ''' </summary>
    Function RuleMatch(ByVal InfoValue As String, ByVal RuleInfoValue As String, ByVal Method As String) As Boolean
        RuleMatch = False
        Select Case Method
            Case "Always"
                RuleMatch = True
            Case "Equals"
                If InfoValue = RuleInfoValue Then RuleMatch = True
            Case "Contains"
                If InfoValue.Contains(RuleInfoValue) Then RuleMatch = True
            Case "StartsWith"
                If InfoValue.StartsWith(RuleInfoValue) Then RuleMatch = True
            Case "EndsWith"
                If InfoValue.EndsWith(RuleInfoValue) Then RuleMatch = True
            Case "NotEquals"
                If Not InfoValue = RuleInfoValue Then RuleMatch = True
            Case "LessThan"
                Dim v1 As Double = Val(InfoValue), v2 As Double = Val(RuleInfoValue)
                If v1 < v2 Then RuleMatch = True
            Case "MoreThan"
                Dim v1 As Double = Val(InfoValue), v2 As Double = Val(RuleInfoValue)
                If v1 > v2 Then RuleMatch = True
            Case "ShorterThan"
                Dim v1 As Integer = Len(InfoValue), v2 As Integer = Val(RuleInfoValue)
                If v1 < v2 Then RuleMatch = True
            Case "LongerThan"
                Dim v1 As Integer = Len(InfoValue), v2 As Integer = Val(RuleInfoValue)
                If v1 > v2 Then RuleMatch = True
        End Select
    End Function
    ''' <summary>
    ''' Returns False for the thirteen job columns listed: identity, type, assignment, status,
    ''' dates, GPS, sync flag, links to other jobs and JobInfo. Any other name returns True.
    ''' </summary>
    Public Function IsTransferField(ByVal FieldName As String) As Boolean
        Dim FND As Boolean = True
        Select Case FieldName
            Case "JobNo"
                FND = False
            Case "JobTypeID"
                FND = False
            Case "AssignedTo"
                FND = False
            Case "AssignedDate"
                FND = False
            Case "JobStatus"
                FND = False
            Case "Doneby"
                FND = False
            Case "StartDate"
                FND = False
            Case "CompleteDate"
                FND = False
            Case "MobileGPS"
                FND = False
            Case "SyncFlag"
                FND = False
            Case "NextJobNo"
                FND = False
            Case "PrevJobNo"
                FND = False
            Case "JobInfo"
                FND = False
            Case Else
                FND = True
        End Select
        IsTransferField = FND
    End Function
    ''' <summary>
    ''' Appends a row with the current time, gActivity and the message to DSlog. It then rewrites
    ''' the whole DataSet to a file in gReportsPath named "Log" plus today's yyyyMM and ".xml", and
    ''' calls TrimLog to drop rows from earlier months. Nothing here is caught, and AddToLog is
    ''' itself called from the Catch blocks throughout this module.
    ''' </summary>
    Public Sub AddToLog(ByVal LogEvent As String)
        Dim DataRow As DataRow
        DataRow = DSlog.Tables(0).NewRow
        DataRow("EventDate") = Now
        DataRow("Activity") = gActivity
        DataRow("LogEvent") = LogEvent
        DSlog.Tables(0).Rows.Add(DataRow)
        DSlog.Tables(0).AcceptChanges()
        Dim FileName As String = gReportsPath & "\Log" & Format(Today, "yyyyMM") & ".xml"
        DSlog.WriteXml(FileName)
        TrimLog()
        ' DoEvents lets the form keep responding while routines log during long runs.
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Deletes log rows oldest first until it reaches a row from the current month; sorting DVlog
    ''' by EventDate puts earlier months first. The loop condition always leaves at least one row.
    ''' Since i is never increased, it relies on each Delete taking the row out of DVlog so that
    ''' index 0 moves to the next-oldest row.
    ''' </summary>
    Private Sub TrimLog()
        Dim i As Integer = 0
        DVlog.Sort = "EventDate"
        While i < DVlog.Count - 1
            Dim d1 As Date = DVlog(i)("EventDate")
            If d1.Year = Today.Year And d1.Month = Today.Month Then
                Exit Sub
            End If
            DVlog(i).Delete()
        End While
    End Sub
End Module
