' Stand-in for the DSWS data web service: answers GetToken, GetData (Snapshot and TimeSeries) and the
' series picker pages from the data in its Store.
Imports System.Text.RegularExpressions

Public Class Service

    Public Structure Answer
        Public Status As String
        Public ContentType As String
        Public Body As String
    End Structure

    Private Const Ns As String = "http://dsws.datastream.com/client/V1/"
    Private Const InvalidCode As String = "$$""ER"", E100, INVALID CODE OR EXPRESSION ENTERED"
    Private Const NoData As String = "$$""ER"", 0904, NO DATA AVAILABLE"
    Private ReadOnly store As Store

    Public Sub New(store As Store)
        Me.store = store
    End Sub

    Public Function Handle(method As String, address As Uri, body As String) As Answer
        Select Case address.AbsolutePath.ToLowerInvariant()
            Case "/dswsclient/v1/dsservice.svc/rest/gettoken"
                Return GetToken(XDocument.Parse(body))
            Case "/dswsclient/v1/dsservice.svc/rest/getdata"
                Return GetData(XDocument.Parse(body))
            Case "/dswsclient/serieslookuphost.aspx"
                Return Picker(Query(address))
            Case "/dswsclient/mnemoniclist.aspx"
                Return Page("200 OK", "Series selected", "<p>" & WebUtility.HtmlEncode(Query(address)("mnemonicList")) & "</p>")
        End Select
        Return New Answer With {.Status = "404 Not Found", .ContentType = "text/plain", .Body = "Not found"}
    End Function

    Private Function GetToken(request As XDocument) As Answer
        Dim user As String = Text(request, "UserName")
        If Not store.Accounts.ContainsKey(user) Then Return Fault("ACF01004: the user " & user & " is not recognised")
        If store.Accounts(user) <> Text(request, "Password") Then Return Fault("ACF01012: the password does not match the user " & user)
        Dim expiry As Date = Date.UtcNow.AddHours(24)
        Dim token As String = Sign(user, expiry.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture))
        Return Xml(E("DSGetTokenResponse", E("Properties"), E("TokenExpiry", expiry.ToString("yyyy-MM-ddTHH:mm:ssZ")), E("TokenValue", token)))
    End Function

    ''' <summary>
    ''' A token carries its user and expiry, signed with the user's password, so that it stays good
    ''' until its expiry across restarts and in every copy of the stand-in reading the same accounts.
    ''' </summary>
    Private Function Sign(user As String, expiry As String) As String
        Dim signature As Byte()
        Using sha As SHA256 = SHA256.Create()
            signature = sha.ComputeHash(Encoding.UTF8.GetBytes(user & "." & expiry & "." & store.Accounts(user)))
        End Using
        Return user & "." & expiry & "." & BitConverter.ToString(signature).Replace("-", "")
    End Function

    Private Function Issued(token As String) As Boolean
        Dim parts As String() = token.Split("."c)
        Dim expiry As Date
        Return parts.Length = 3 AndAlso store.Accounts.ContainsKey(parts(0)) AndAlso
            Date.TryParseExact(parts(1), "yyyyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, expiry) AndAlso
            expiry > Date.UtcNow AndAlso token = Sign(parts(0), parts(1))
    End Function

    Private Function GetData(request As XDocument) As Answer
        If Not Issued(Text(request, "TokenValue")) Then Return Fault("The token is not valid or has expired")
        Dim dataRequest As XElement = Child(request.Root, "DataRequest")
        Dim dates As XElement = Child(dataRequest, "Date")
        Dim instrument As String = Child(Child(dataRequest, "Instrument"), "Value").Value
        Dim datatypes As String() = Child(dataRequest, "DataTypes").Elements().Select(Function(d) Child(d, "Value").Value).ToArray()
        ' The commas inside an expression's parentheses stay in that expression.
        If Child(dates, "Kind").Value = "Snapshot" Then Return Snapshot(Regex.Split(instrument, ",(?![^(]*\))"), datatypes)
        Return TimeSeries(instrument, datatypes(0), Child(dates, "Start").Value, Child(dates, "End").Value, Child(dates, "Frequency").Value)
    End Function

    ''' <summary>Each datatype's value for each instrument, in the order asked.</summary>
    Private Function Snapshot(instruments As String(), datatypes As String()) As Answer
        Dim values = datatypes.Select(Function(datatype) E("DSDataTypeResponseValue", E("DataType", datatype), E("SymbolValues",
            instruments.Select(Function(code)
                                   Dim series As Series = store.Find(code)
                                   If series Is Nothing Then Return Symbol(code, "", "Error", InvalidCode)
                                   Dim value As String = series.Field(datatype)
                                   If Regex.IsMatch(value, "^\d{4}-\d\d-\d\d$") Then Return Symbol(code, "", "DateTime", value & "T00:00:00")
                                   Return Symbol(code, "", "String", value)
                               End Function))))
        Return Xml(Response(E("AdditionalResponses"), E("DataTypeValues", values), E("Dates", E("dateTime", Date.Today.ToString("yyyy-MM-dd") & "T00:00:00"))))
    End Function

    ''' <summary>
    ''' The series' dates from start to end at the frequency (its own when empty), each with the last
    ''' observation on or before it.
    ''' </summary>
    Private Function TimeSeries(code As String, datatype As String, startText As String, endText As String, frequency As String) As Answer
        Dim series As Series = store.Find(code)
        ' Only an empty datatype is served and any other gives INVALID CODE, and GetData passes on
        ' only the first datatype, whereas the real service returns a series for each datatype
        ' requested.
        If series Is Nothing OrElse datatype <> "" Then Return SeriesError(code, frequency, InvalidCode)
        If frequency = "" Then frequency = series.Field("FREQ")
        Dim first, last As Date
        If Not Resolve(startText, series, first) OrElse Not Resolve(endText, series, last) Then
            Return SeriesError(code, frequency, "$$""ER"", E100, INVALID DATE ENTERED")
        End If
        Dim periods As New List(Of Date)
        If frequency = "D" Then
            For offset As Integer = 0 To (last - first).Days
                Dim day As Date = first.AddDays(offset)
                If day.DayOfWeek <> DayOfWeek.Saturday AndAlso day.DayOfWeek <> DayOfWeek.Sunday Then periods.Add(day)
            Next
        Else
            Dim day As Date = first
            While day <= last
                periods.Add(day)
                day = Shift(first, periods.Count, frequency)
            End While
        End If
        If Not series.Dates.Exists(Function(d) d >= first AndAlso d <= last) Then Return SeriesError(code, frequency, NoData)
        Dim cells As IEnumerable(Of XElement)
        If series.IsText Then
            cells = periods.Select(Function(d) E("anyType", If(series.ValueOn(d), "")))
        Else
            cells = periods.Select(Function(d) E("double", If(series.ValueOn(d), "NaN")))
        End If
        Return Xml(Response(FrequencyUsed(frequency),
            E("DataTypeValues", E("DSDataTypeResponseValue", E("DataType", datatype), E("SymbolValues",
                Symbol(code, series.Field("DS.CURR"), If(series.IsText, "ObjectArray", "DoubleArray"), cells)))),
            E("Dates", periods.Select(Function(d) E("dateTime", d.ToString("yyyy-MM-dd") & "T00:00:00"))),
            E("SymbolNames", E("DSStringKVPair", E("Key", code), E("Value", series.Field("NAME"))))))
    End Function

    ''' <summary>yyyy-MM-dd, BDATE, LATESTDATE, or a count of D, W, M, Q or Y from the latest date.</summary>
    Private Shared Function Resolve(text As String, series As Series, ByRef day As Date) As Boolean
        Dim upper As String = text.ToUpperInvariant()
        Dim relative As Match = Regex.Match(upper, "^([+-]?\d+)([DWMQY])$")
        If upper = "BDATE" Then
            day = series.Dates.First()
        ElseIf upper = "LATESTDATE" Then
            day = series.Dates.Last()
        ElseIf relative.Success Then
            day = Shift(series.Dates.Last(), CInt(relative.Groups(1).Value), relative.Groups(2).Value)
        Else
            Return Date.TryParseExact(text, {"yyyy-MM-dd", "yyyy-M-d"}, CultureInfo.InvariantCulture, DateTimeStyles.None, day)
        End If
        Return True
    End Function

    Private Shared Function Shift(day As Date, count As Integer, frequency As String) As Date
        Select Case frequency
            Case "D" : Return day.AddDays(count)
            Case "W" : Return day.AddDays(7 * count)
            Case "M" : Return day.AddMonths(count)
            Case "Q" : Return day.AddMonths(3 * count)
        End Select
        Return day.AddYears(count)
    End Function

    Private Function SeriesError(code As String, frequency As String, message As String) As Answer
        Return Xml(Response(FrequencyUsed(frequency), E("DataTypeValues", E("DSDataTypeResponseValue", E("DataType", ""),
            E("SymbolValues", Symbol(code, "", "Error", message)))), E("Dates")))
    End Function

    ''' <summary>The picker: the series of a category as links that end on mnemoniclist.aspx.</summary>
    Private Function Picker(query As Dictionary(Of String, String)) As Answer
        Dim token As String = If(query.ContainsKey("token"), query("token"), "")
        If Not Issued(token) Then Return Page("403 Forbidden", "Sign-in required", "<p>The token is not valid or has expired.</p>")
        Dim category As Integer = If(query.ContainsKey("nav_category"), CInt(query("nav_category")), 0)
        Dim members As List(Of Series) = store.Series.FindAll(Function(s) s.Category = category)
        Dim links As New List(Of String)
        For Each series As Series In members
            links.Add(Link(Selection({series}), series.Code & " - " & series.Field("NAME")))
        Next
        If members.Count > 1 Then links.Add(Link(Selection(members), "All series"))
        For Each other As KeyValuePair(Of Integer, String) In store.Categories
            If other.Key <> category Then links.Add(Link("SeriesLookupHost.aspx?token=" & token & "&returnUrl=%22_blank%22&nav_category=" & other.Key, other.Value))
        Next
        Dim name As String = If(store.Categories.ContainsKey(category), store.Categories(category), "Category " & category)
        Return Page("200 OK", "Series lookup - " & name, "<ul>" & String.Concat(links) & "</ul>")
    End Function

    ''' <summary>Constituent lists (category 1) are not allowed and go to disallowedItems.</summary>
    Private Shared Function Selection(picked As IEnumerable(Of Series)) As String
        Dim allowed = picked.Where(Function(s) s.Category <> 1)
        Return "mnemoniclist.aspx?mnemonicList=" & Uri.EscapeDataString(String.Join(",", allowed.Select(Function(s) s.Code))) &
            "&categoryList=" & Uri.EscapeDataString(String.Join(",", allowed.Select(Function(s) s.Category))) &
            "&disallowedItems=" & Uri.EscapeDataString(String.Join(",", picked.Where(Function(s) s.Category = 1).Select(Function(s) s.Code)))
    End Function

    Private Shared Function Link(href As String, label As String) As String
        Return "<li><a href=""" & WebUtility.HtmlEncode(href) & """>" & WebUtility.HtmlEncode(label) & "</a></li>"
    End Function

    Private Shared Function Page(status As String, title As String, body As String) As Answer
        Return New Answer With {.Status = status, .ContentType = "text/html",
            .Body = "<html><head><title>" & WebUtility.HtmlEncode(title) & "</title></head><body><h1>" & WebUtility.HtmlEncode(title) & "</h1>" & body & "</body></html>"}
    End Function

    Private Shared Function Query(address As Uri) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair As String In address.Query.TrimStart("?"c).Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts As String() = pair.Split({"="c}, 2)
            values(Uri.UnescapeDataString(parts(0))) = If(parts.Length > 1, Uri.UnescapeDataString(parts(1).Replace("+", " ")), "")
        Next
        Return values
    End Function

    Private Shared Function FrequencyUsed(frequency As String) As XElement
        Return E("AdditionalResponses", E("DSStringObjectKVPair", E("Key", "Frequency"), E("Value", frequency)))
    End Function

    Private Shared Function Symbol(code As String, currency As String, type As String, value As Object) As XElement
        Return E("DSSymbolResponseValue", E("Currency", currency), E("Symbol", code), E("Type", type), E("Value", value))
    End Function

    Private Shared Function Response(ParamArray parts As XElement()) As XElement
        Return E("DSGetDataResponse", E("DataResponse", parts, E("Tag")), E("Properties"))
    End Function

    Private Shared Function Fault(message As String) As Answer
        Dim answer As Answer = Xml(E("DSFault", E("Code", "DSFault"), E("Message", message)))
        answer.Status = "400 Bad Request"
        Return answer
    End Function

    Private Shared Function Xml(root As XElement) As Answer
        Return New Answer With {.Status = "200 OK", .ContentType = "application/xml", .Body = root.ToString(SaveOptions.DisableFormatting)}
    End Function

    Private Shared Function E(name As String, ParamArray content As Object()) As XElement
        Return New XElement(XName.Get(name, Ns), content)
    End Function

    Private Shared Function Child(parent As XContainer, name As String) As XElement
        Return parent.Elements().First(Function(x) x.Name.LocalName = name)
    End Function

    Private Shared Function Text(document As XDocument, name As String) As String
        Return document.Descendants().First(Function(x) x.Name.LocalName = name).Value
    End Function

End Class
