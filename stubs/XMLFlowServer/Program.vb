' Stand-in for the XMLFlow web service, the outside server that holds FlowEngine's workgroup data.
' It answers the SOAP 1.1 calls of FlowEngine's proxy (dbWewService.Service1) on 127.0.0.1, with one
' SQLite database per workgroup (Workgroups.vb). Sign-in is not rebuilt: user name and password
' are not checked. On the same port it stands in for the geocoding service (Geocoder.vb), and on
' a port of its own for the SMS gateway (SmsGateway.vb).
' Start: mono XMLFlowServer.exe --port N --data DIR --schema Workgroup.sql --gazetteer Gazetteer.txt
'        --sms-port N --sms-file FILE --group NAME [--group NAME]
Module Program
    Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Const ServiceNs As String = "http://tempuri.org/"

    Sub Main(ByVal Args() As String)
        Dim Port As Integer = 8731
        Dim Groups As New List(Of String)
        For i As Integer = 0 To Args.Length - 2 Step 2
            Select Case Args(i)
                Case "--port" : Port = CInt(Args(i + 1))
                Case "--data" : Workgroups.DataPath = Args(i + 1)
                Case "--schema" : Workgroups.SchemaFile = Args(i + 1)
                Case "--group" : Groups.Add(Args(i + 1))
                Case "--gazetteer" : Geocoder.GazetteerFile = Args(i + 1)
                Case "--sms-port" : SmsGateway.Start(CInt(Args(i + 1)))
                Case "--sms-file" : SmsGateway.SmsFile = Args(i + 1)
            End Select
        Next
        Directory.CreateDirectory(Workgroups.DataPath)
        For Each Group As String In Groups
            Workgroups.Create(Group)
        Next
        Dim Listener As New Net.HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        Console.WriteLine("XMLFlow stand-in listening on http://127.0.0.1:" & Port & "/")
        Do
            Dim Context As Net.HttpListenerContext = Listener.GetContext()
            Try
                Answer(Context)
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        Loop
    End Sub

    Private Sub Answer(ByVal Context As Net.HttpListenerContext)
        If Context.Request.HttpMethod = "GET" Then
            Dim Json() As Byte = Text.Encoding.UTF8.GetBytes(Geocoder.Answer(Context.Request.QueryString("address")))
            Context.Response.ContentType = "application/json; charset=utf-8"
            Context.Response.OutputStream.Write(Json, 0, Json.Length)
            Context.Response.Close()
            Exit Sub
        End If
        Dim Request As New XmlDocument
        Request.Load(Context.Request.InputStream)
        Dim Body As XmlElement = Nothing
        For Each Node As XmlNode In Request.GetElementsByTagName("Body", SoapNs)(0).ChildNodes
            If TypeOf Node Is XmlElement Then Body = Node : Exit For
        Next
        Dim Method As String = Body.LocalName
        Dim Result As Object
        Dim Status As Integer = 200
        Try
            Result = Invoke(Method, Body)
        Catch ex As Exception
            Console.WriteLine(Method & ": " & ex.Message)
            Result = ex
            Status = 500
        End Try
        Context.Response.StatusCode = Status
        Context.Response.ContentType = "text/xml; charset=utf-8"
        Using Writer As XmlWriter = XmlWriter.Create(Context.Response.OutputStream, New XmlWriterSettings With {.Encoding = New Text.UTF8Encoding(False)})
            Writer.WriteStartElement("soap", "Envelope", SoapNs)
            Writer.WriteStartElement("Body", SoapNs)
            If Status = 200 Then
                Writer.WriteStartElement(Method & "Response", ServiceNs)
                Writer.WriteStartElement(Method & "Result", ServiceNs)
                If TypeOf Result Is DataSet Then
                    CType(Result, Serialization.IXmlSerializable).WriteXml(Writer)
                Else
                    Writer.WriteString(Convert.ToString(Result, Globalization.CultureInfo.InvariantCulture))
                End If
                Writer.WriteEndElement()
                Writer.WriteEndElement()
            Else
                Writer.WriteStartElement("Fault", SoapNs)
                Writer.WriteElementString("faultcode", "soap:Server")
                Writer.WriteElementString("faultstring", CType(Result, Exception).Message)
                Writer.WriteEndElement()
            End If
            Writer.WriteEndElement()
            Writer.WriteEndElement()
        End Using
        Context.Response.Close()
    End Sub

    Private Function Param(ByVal Body As XmlElement, ByVal Name As String) As XmlElement
        Return Body.Item(Name, ServiceNs)
    End Function

    Private Function ParamDataSet(ByVal Body As XmlElement, ByVal Name As String) As DataSet
        Dim DS As New DataSet
        Dim Reader As New XmlNodeReader(Param(Body, Name))
        Reader.MoveToContent()
        CType(DS, Serialization.IXmlSerializable).ReadXml(Reader)
        Return DS
    End Function

    Private Function Invoke(ByVal Method As String, ByVal Body As XmlElement) As Object
        Select Case Method
            Case "CheckWorkgroupDB"
                Return Workgroups.Check(Param(Body, "Groupname").InnerText)
            Case "SelectQuery"
                Return Workgroups.SelectQuery(Param(Body, "Groupname").InnerText, Param(Body, "SQL").InnerText)
            Case "UpdateData"
                Return Workgroups.UpdateData(Param(Body, "Groupname").InnerText, Param(Body, "SQL").InnerText, ParamDataSet(Body, "DS"))
            Case "ExecuteQuery"
                Return Workgroups.ExecuteQuery(Param(Body, "Groupname").InnerText, Param(Body, "SQL").InnerText)
            Case "SaveDataset"
                Return Workgroups.SaveDataset(Param(Body, "FileName").InnerText, ParamDataSet(Body, "DS"))
            Case "CreateArchive"
                Return Workgroups.CreateArchive(Param(Body, "Groupname").InnerText)
        End Select
        Throw New NotSupportedException("The XMLFlow stand-in has no method " & Method)
    End Function
End Module
