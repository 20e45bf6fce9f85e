Imports System.Text.RegularExpressions

' The XMLFlow stand-in's data: one SQLite database per workgroup (<group>.db in DataPath, made from
' the workgroup schema), its archive (<group>_Archive.db), and the folder of saved data sets. The
' program's SQL is Access SQL: Translate makes SQLite run it. Dates are stored as day numbers (OLE
' Automation dates, columns declared OADATE) and travel in the data sets as DateTime.
Module Workgroups
    Public DataPath As String = "xmlflow-data"
    Public SchemaFile As String = "Workgroup.sql"

    Private Function DbFile(ByVal Group As String) As String
        Return Path.Combine(DataPath, Path.GetFileName(Group) & ".db")
    End Function

    Private Function Open(ByVal File As String) As SqliteConnection
        Dim Con As New SqliteConnection("Data Source=" & File)
        Con.Open()
        Return Con
    End Function

    Private Function OpenGroup(ByVal Group As String) As SqliteConnection
        If Not IO.File.Exists(DbFile(Group)) Then Throw New ArgumentException(Check(Group))
        Return Open(DbFile(Group))
    End Function

    Private Sub Execute(ByVal Con As SqliteConnection, ByVal SQL As String)
        Using Cmd As New SqliteCommand(SQL, Con)
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Makes the database file from the schema when it is not there yet.
    Public Sub Create(ByVal Group As String, Optional ByVal File As String = Nothing)
        If File Is Nothing Then File = DbFile(Group)
        If IO.File.Exists(File) Then Exit Sub
        Using Con As SqliteConnection = Open(File)
            Execute(Con, IO.File.ReadAllText(SchemaFile))
        End Using
    End Sub

    Public Function Check(ByVal Group As String) As String
        If File.Exists(DbFile(Group)) Then Return "OK"
        Return "The database of workgroup " & Group & " does not exist."
    End Function

    ' Access SQL to SQLite: Now() as a day number, "Delete * From", and UPDATE ... INNER JOIN ... SET.
    Public Function Translate(ByVal SQL As String) As String
        SQL = Regex.Replace(SQL, "\bNow\(\)", "(julianday('now','localtime') - 2415018.5)", RegexOptions.IgnoreCase)
        SQL = Regex.Replace(SQL, "\bDelete\s+\*\s+From\b", "DELETE FROM", RegexOptions.IgnoreCase)
        Dim M As Match = Regex.Match(SQL, "^\s*UPDATE\s+(\w+)\s+AS\s+(\w+)\s+INNER\s+JOIN\s+(\w+)\s+ON\s+(.+?)\s+SET\s+\w+\.(\w+)\s*=\s*(.+?)\s+WHERE\s+(.+?);?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If M.Success Then
            SQL = "UPDATE " & M.Groups(3).Value & " SET " & M.Groups(5).Value & " = " & M.Groups(6).Value & _
                " FROM " & M.Groups(1).Value & " AS " & M.Groups(2).Value & " WHERE (" & M.Groups(4).Value & ") AND " & M.Groups(7).Value
        End If
        Return SQL
    End Function

    Private Function ToDate(ByVal Value As Object) As Object
        If IsDBNull(Value) Then Return Value
        Return DateTime.FromOADate(Convert.ToDouble(Value))
    End Function

    ' A DateTime is stored as its day number, a Boolean as 0 or 1.
    Private Function ToDb(ByVal Value As Object) As Object
        If TypeOf Value Is DateTime Then Return CType(Value, DateTime).ToOADate()
        If TypeOf Value Is Boolean Then Return If(CBool(Value), 1, 0)
        Return Value
    End Function

    Public Function SelectQuery(ByVal Group As String, ByVal SQL As String) As DataSet
        Dim DateAliases As New List(Of String)
        For Each M As Match In Regex.Matches(SQL, "\bNow\(\)\s+AS\s+(\w+)", RegexOptions.IgnoreCase)
            DateAliases.Add(M.Groups(1).Value.ToUpper)
        Next
        Dim DS As New DataSet("NewDataSet")
        Dim Table As New DataTable("Table")
        DS.Tables.Add(Table)
        Using Con As SqliteConnection = OpenGroup(Group), Cmd As New SqliteCommand(Translate(SQL), Con), Reader As SqliteDataReader = Cmd.ExecuteReader()
            Dim Rows As New List(Of Object())
            While Reader.Read()
                Dim Values(Reader.FieldCount - 1) As Object
                Reader.GetValues(Values)
                Rows.Add(Values)
            End While
            For i As Integer = 0 To Reader.FieldCount - 1
                Dim Declared As String = Reader.GetDataTypeName(i).ToUpper
                Dim ColType As Type = GetType(String)
                If Declared = "OADATE" Or DateAliases.Contains(Reader.GetName(i).ToUpper) Then
                    ColType = GetType(DateTime)
                ElseIf Declared.Contains("INT") Then
                    ColType = GetType(Integer)
                ElseIf Declared.Contains("DOUB") Or Declared.Contains("REAL") Or Declared.Contains("FLOA") Then
                    ColType = GetType(Double)
                ElseIf Declared = "" Then
                    ' An expression's type is taken from its first value.
                    For Each Values() As Object In Rows
                        If TypeOf Values(i) Is Long Then ColType = GetType(Integer) : Exit For
                        If TypeOf Values(i) Is Double Then ColType = GetType(Double) : Exit For
                        If Not IsDBNull(Values(i)) Then Exit For
                    Next
                End If
                Dim Name As String = Reader.GetName(i)
                While Table.Columns.Contains(Name)
                    Name &= "1"
                End While
                Table.Columns.Add(Name, ColType)
            Next
            For Each Values() As Object In Rows
                For i As Integer = 0 To Values.Length - 1
                    If Table.Columns(i).DataType Is GetType(DateTime) Then Values(i) = ToDate(Values(i))
                Next
                Table.Rows.Add(Values)
            Next
        End Using
        DS.AcceptChanges()
        Return DS
    End Function

    ' Writes the data set's added, changed and deleted rows to the table that SQL selects from, by
    ' that table's key, and answers the number of rows written.
    Public Function UpdateData(ByVal Group As String, ByVal SQL As String, ByVal DS As DataSet) As Integer
        Dim TableName As String = Regex.Match(SQL, "\bFROM\s+\[?(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
        Dim Written As Integer = 0
        Using Con As SqliteConnection = OpenGroup(Group)
            Dim Columns As New List(Of String), Keys As New List(Of String)
            Using Cmd As New SqliteCommand("PRAGMA table_info([" & TableName & "])", Con), Reader As SqliteDataReader = Cmd.ExecuteReader()
                While Reader.Read()
                    Columns.Add(Reader("name").ToString.ToUpper)
                    If Convert.ToInt32(Reader("pk")) > 0 Then Keys.Add(Reader("name").ToString)
                End While
            End Using
            If Keys.Count = 0 Then Throw New ArgumentException("Table " & TableName & " has no key to update by.")
            Using Tx As SqliteTransaction = Con.BeginTransaction()
                For Each Row As DataRow In DS.Tables(0).Rows
                    Dim Cmd As New SqliteCommand("", Con, Tx)
                    Dim Names As New List(Of String), Where As New List(Of String)
                    If Row.RowState <> DataRowState.Added And Row.RowState <> DataRowState.Unchanged Then
                        For Each Key As String In Keys
                            Where.Add("[" & Key & "] = @k_" & Key)
                            Cmd.Parameters.AddWithValue("@k_" & Key, ToDb(Row(Key, DataRowVersion.Original)))
                        Next
                    End If
                    If Row.RowState = DataRowState.Added Or Row.RowState = DataRowState.Modified Then
                        For Each Col As DataColumn In DS.Tables(0).Columns
                            If Columns.Contains(Col.ColumnName.ToUpper) And Not (Row.RowState = DataRowState.Added And IsDBNull(Row(Col))) Then
                                Names.Add(Col.ColumnName)
                                Cmd.Parameters.AddWithValue("@p" & Names.Count, ToDb(Row(Col)))
                            End If
                        Next
                    End If
                    Select Case Row.RowState
                        Case DataRowState.Added
                            Dim Params As New List(Of String)
                            For i As Integer = 1 To Names.Count
                                Params.Add("@p" & i)
                            Next
                            Cmd.CommandText = "INSERT INTO [" & TableName & "] ([" & String.Join("], [", Names) & "]) VALUES (" & String.Join(", ", Params) & ")"
                        Case DataRowState.Modified
                            Dim Sets As New List(Of String)
                            For i As Integer = 1 To Names.Count
                                Sets.Add("[" & Names(i - 1) & "] = @p" & i)
                            Next
                            Cmd.CommandText = "UPDATE [" & TableName & "] SET " & String.Join(", ", Sets) & " WHERE " & String.Join(" AND ", Where)
                        Case DataRowState.Deleted
                            Cmd.CommandText = "DELETE FROM [" & TableName & "] WHERE " & String.Join(" AND ", Where)
                        Case Else
                            Continue For
                    End Select
                    Written += Cmd.ExecuteNonQuery()
                Next
                Tx.Commit()
            End Using
        End Using
        Return Written
    End Function

    Public Function ExecuteQuery(ByVal Group As String, ByVal SQL As String) As String
        Using Con As SqliteConnection = OpenGroup(Group), Cmd As New SqliteCommand(Translate(SQL), Con)
            Return Cmd.ExecuteNonQuery().ToString & " rows affected."
        End Using
    End Function

    Public Function SaveDataset(ByVal FileName As String, ByVal DS As DataSet) As String
        Dim Folder As String = Path.Combine(DataPath, "saved")
        Directory.CreateDirectory(Folder)
        DS.WriteXml(Path.Combine(Folder, Path.GetFileName(FileName)), XmlWriteMode.WriteSchema)
        Return "OK: " & FileName & " saved."
    End Function

    ' Moves the workgroup's jobs completed before the first day of this month into its archive.
    Public Function CreateArchive(ByVal Group As String) As String
        Dim ArchiveFile As String = Path.Combine(DataPath, Path.GetFileName(Group) & "_Archive.db")
        Create(Group, ArchiveFile)
        Dim FirstDay As Double = DateSerial(Today.Year, Today.Month, 1).ToOADate()
        Using Con As SqliteConnection = OpenGroup(Group)
            Dim Cmd As New SqliteCommand("ATTACH DATABASE @file AS Archive", Con)
            Cmd.Parameters.AddWithValue("@file", ArchiveFile)
            Cmd.ExecuteNonQuery()
            Dim Filter As String = " FROM Jobs WHERE (CompleteDate > 0) AND (CompleteDate < " & FirstDay.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
            Dim Count As Integer
            Using Tx As SqliteTransaction = Con.BeginTransaction()
                Call New SqliteCommand("INSERT OR REPLACE INTO Archive.Jobs SELECT *" & Filter, Con, Tx).ExecuteNonQuery()
                Count = New SqliteCommand("DELETE" & Filter, Con, Tx).ExecuteNonQuery()
                Tx.Commit()
            End Using
            Return Count.ToString & " jobs archived for workgroup " & Group & "."
        End Using
    End Function
End Module
