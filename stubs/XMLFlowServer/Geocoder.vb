' Stand-in for the geocoding service that FlowEngine's GeoCode asks (setting GeoCodeURL): GET
' ...?address=<no>+<street>,+<suburb>,+<country>&sensor=false, answered in that service's JSON
' layout from a gazetteer file of street and suburb names ("name;latitude;longitude" a line). The
' first part of the address that the gazetteer knows (a street before its suburb) gives the
' coordinates; an address it does not know gets a result without coordinates.
Module Geocoder
    Public GazetteerFile As String = "Gazetteer.txt"
    Private Places As Dictionary(Of String, String())

    Public Function Answer(ByVal Address As String) As String
        ' The gazetteer is read on the first request.
        If Places Is Nothing Then
            Places = New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
            For Each Line As String In File.ReadAllLines(GazetteerFile)
                Dim Parts() As String = Line.Split(";"c)
                If Parts.Length = 3 Then Places(Parts(0).Trim) = Parts
            Next
        End If
        For Each Part As String In Address.Split(","c)
            ' A leading house number is not part of the street's name.
            Dim Name As String = Text.RegularExpressions.Regex.Replace(Part.Trim, "^\d+\w?\s+", "")
            If Places.ContainsKey(Name) Then
                Return "{" & vbLf & "   ""results"" : [" & vbLf & "      {" & vbLf & "         ""geometry"" : {" & vbLf & _
                    "            ""location"" : {" & vbLf & "               ""lat"" : " & Places(Name)(1).Trim & "," & vbLf & _
                    "               ""lng"" : " & Places(Name)(2).Trim & vbLf & "            }" & vbLf & "         }" & vbLf & _
                    "      }" & vbLf & "   ]," & vbLf & "   ""status"" : ""OK""" & vbLf & "}" & vbLf
            End If
        Next
        Return "{" & vbLf & "   ""results"" : []," & vbLf & "   ""status"" : ""ZERO_RESULTS""" & vbLf & "}" & vbLf
    End Function
End Module
