' Stand-in for ADO (ADODB), the Windows COM data library that FlowEngine opens its data
' destinations with. ADO cannot be had here: this library keeps only the members that FlowEngine
' calls, and hands the work on to System.Data.Odbc. An ODBC connection string is used as it is.
Namespace ADODB

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Enum CursorTypeEnum
        adOpenForwardOnly = 0
    End Enum

    Public Enum LockTypeEnum
        adLockReadOnly = 1
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    Public Enum DataTypeEnum
        adSmallInt = 2
        adInteger = 3
        adSingle = 4
        adDouble = 5
        adCurrency = 6
        adDate = 7
        adBoolean = 11
        adDecimal = 14
        adTinyInt = 16
        adBigInt = 20
        adBinary = 128
        adNumeric = 131
        adDBDate = 133
        adDBTime = 134
        adDBTimeStamp = 135
        adVarWChar = 202
    End Enum

    Public Class Connection
        Public ConnectionString As String = ""
        Public ConnectionTimeout As Integer = 15
        Public Provider As String = ""
        Friend Odbc As OdbcConnection

        Public ReadOnly Property State() As ObjectStateEnum
            Get
                If Odbc IsNot Nothing AndAlso Odbc.State = ConnectionState.Open Then Return ObjectStateEnum.adStateOpen
                Return ObjectStateEnum.adStateClosed
            End Get
        End Property

        Public Sub Open(Optional ByVal Source As String = "")
            If Source <> "" And Provider = "" Then ConnectionString = Source
            Dim OleDbProvider As String = Provider
            For Each Part As String In ConnectionString.Split(";"c)
                If Part.Trim.StartsWith("Provider=", StringComparison.OrdinalIgnoreCase) Then OleDbProvider = Part.Trim.Substring(9)
            Next
            If OleDbProvider <> "" Then
                Throw New NotSupportedException("The OLE DB provider " & OleDbProvider & " is not available here: only ODBC data destinations open.")
            End If
            Odbc = New OdbcConnection(ConnectionString)
            Odbc.ConnectionTimeout = ConnectionTimeout
            Odbc.Open()
        End Sub

        Public Sub Execute(ByVal CommandText As String)
            Using Cmd As New OdbcCommand(CommandText, Odbc)
                Cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Close()
            If Odbc IsNot Nothing Then Odbc.Close()
        End Sub
    End Class

    Public Class ConnectionClass
        Inherits Connection
    End Class

    Public Class Field
        Private ReadOnly Reader As IDataRecord
        Private ReadOnly Index As Integer

        Friend Sub New(ByVal Reader As IDataRecord, ByVal Index As Integer)
            Me.Reader = Reader
            Me.Index = Index
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return Reader.GetName(Index)
            End Get
        End Property

        Public ReadOnly Property Value() As Object
            Get
                Return Reader.GetValue(Index)
            End Get
        End Property

        Public ReadOnly Property Type() As DataTypeEnum
            Get
                Select Case System.Type.GetTypeCode(Reader.GetFieldType(Index))
                    Case TypeCode.Boolean : Return DataTypeEnum.adBoolean
                    Case TypeCode.Byte : Return DataTypeEnum.adTinyInt
                    Case TypeCode.Int16 : Return DataTypeEnum.adSmallInt
                    Case TypeCode.Int32 : Return DataTypeEnum.adInteger
                    Case TypeCode.Int64 : Return DataTypeEnum.adBigInt
                    Case TypeCode.Single : Return DataTypeEnum.adSingle
                    Case TypeCode.Double : Return DataTypeEnum.adDouble
                    ' ADO reports an ODBC decimal column as adNumeric.
                    Case TypeCode.Decimal : Return DataTypeEnum.adNumeric
                    Case TypeCode.DateTime : Return DataTypeEnum.adDBTimeStamp
                    Case Else : Return DataTypeEnum.adVarWChar
                End Select
            End Get
        End Property
    End Class

    Public Class Fields
        Private ReadOnly Reader As IDataRecord

        Friend Sub New(ByVal Reader As IDataRecord)
            Me.Reader = Reader
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return Reader.FieldCount
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Field
            Get
                Return New Field(Reader, Index)
            End Get
        End Property
    End Class

    Public Class Parameter
        Friend ReadOnly Value As Object

        Friend Sub New(ByVal Value As Object)
            Me.Value = Value
        End Sub
    End Class

    Public Class Parameters
        Friend ReadOnly Items As New List(Of Parameter)

        Public Sub Append(ByVal Item As Parameter)
            Items.Add(Item)
        End Sub
    End Class

    ' A command whose parameters are bound, in order, to the ODBC markers (?) in its text.
    Public Class Command
        Public ActiveConnection As Connection
        Public CommandText As String = ""
        Public ReadOnly Parameters As New Parameters

        Public Function CreateParameter(ByVal Name As String, ByVal Type As DataTypeEnum, ByVal Direction As ParameterDirectionEnum, _
                                        ByVal Size As Integer, ByVal Value As Object) As Parameter
            Return New Parameter(Value)
        End Function

        Friend Function ToOdbc() As OdbcCommand
            If ActiveConnection.State <> ObjectStateEnum.adStateOpen Then Throw New InvalidOperationException("The connection is not open.")
            Dim Cmd As New OdbcCommand(CommandText, ActiveConnection.Odbc)
            For Each Item As Parameter In Parameters.Items
                Cmd.Parameters.AddWithValue("?", Item.Value)
            Next
            Return Cmd
        End Function

        Public Sub Execute()
            Using Cmd As OdbcCommand = ToOdbc()
                Cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class

    Public Class Recordset
        Public CursorType As CursorTypeEnum
        Public LockType As LockTypeEnum
        Private Reader As OdbcDataReader
        Private AtEnd As Boolean
        Private HasRows As Boolean

        ' Source is the SQL text run on ActiveConnection, or a Command that holds its own.
        Public Sub Open(ByVal Source As Object, Optional ByVal ActiveConnection As Connection = Nothing)
            If Not TypeOf Source Is Command Then Source = New Command With {.ActiveConnection = ActiveConnection, .CommandText = Source}
            Reader = DirectCast(Source, Command).ToOdbc().ExecuteReader()
            HasRows = Reader.Read()
            AtEnd = Not HasRows
        End Sub

        Public ReadOnly Property State() As ObjectStateEnum
            Get
                If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then Return ObjectStateEnum.adStateOpen
                Return ObjectStateEnum.adStateClosed
            End Get
        End Property

        ' As in ADO, BOF is True after Open only when there is no row.
        Public ReadOnly Property BOF() As Boolean
            Get
                Return Not HasRows
            End Get
        End Property

        Public ReadOnly Property EOF() As Boolean
            Get
                Return AtEnd
            End Get
        End Property

        Public ReadOnly Property Fields() As Fields
            Get
                Return New Fields(Reader)
            End Get
        End Property

        Public Sub MoveNext()
            AtEnd = Not Reader.Read()
        End Sub

        Public Sub Close()
            If Reader IsNot Nothing Then Reader.Close()
        End Sub
    End Class
End Namespace
