Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

''' <summary>
''' Read-only EDX database. Copy, delete, rename, write and attribute-setting calls return without
''' effect. Request and search state lives in shared globals that persist between calls.
''' </summary>
Public Class BrabeLorDatabase
    Implements EViewsEdx.IDatabase

    Private DBManager As BrabeLorDatabaseManager

    ''' <summary>
    ''' Credentials and server go into shared globals, so a later instance replaces them for every
    ''' instance.
    ''' </summary>
    Sub New(ByRef mgr As BrabeLorDatabaseManager, ByVal defaultDb As String, ByVal username As String, ByVal password As String, ByVal server As String)
        MyBase.new()
        DBManager = mgr
        gUID = username
        gPASS = password
        gSERVERADDRESS = server
        'This line of code is needed to avoid cryptic connection errors when trying to retrieve data from web
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
    End Sub

    Public Sub BeginWrite(ByVal label As String) Implements EViewsEdx.IDatabase.BeginWrite
        ' no support for multivector writes at present
    End Sub

    Public Sub Close() Implements EViewsEdx.IDatabase.Close
        GC.Collect()
    End Sub

    Public Sub CopyObject(ByVal srcObjectId As String, ByRef destObjectId As String, Optional ByVal overwrite As Boolean = False) Implements EViewsEdx.IDatabase.CopyObject
        ' read-only
    End Sub

    Public Sub DeleteObject(ByVal objectId As String) Implements EViewsEdx.IDatabase.DeleteObject
        ' read-only
    End Sub

    Public Function DoCommand(ByVal commandId As String, ByVal args As Object) As Object Implements EViewsEdx.IDatabase.DoCommand
        ' no commands at present
        Return Nothing
    End Function

    Public Sub EndWrite(ByVal reserved As Integer) Implements EViewsEdx.IDatabase.EndWrite
        ' no support for multivector writes at present
    End Sub

    Public Function GetAttributes() As Object Implements EViewsEdx.IDatabase.GetAttributes
        ' no attributes by default (series get attributes via ReadObjectAttributes, VersionInfo attributes get via DoCommand)
        LogToFile("getattributes", "DEBUG TRACE:  Rountine Called but not coded")
        Return Nothing
    End Function

    Public Function GetCommandIds() As Object Implements EViewsEdx.IDatabase.GetCommandIds
        ' no commands for now
        Return Nothing
    End Function

    Public Sub ListObjectAttributes(ByRef attributeList As String, ByVal delim As String, ByRef scanForCustom As Boolean) Implements EViewsEdx.IDatabase.ListObjectAttributes
        ' list of possible attributes as delimited list (scanForCustom=false), or delimited
        ' list of attributes currently stored in database (scanForCustom=true)
        ' don't bother with attributes for now
        LogToFile("listobjectAttributes", "DEBUG TRACE:  Rountine Called but not coded")
    End Sub

    Public Sub ReadObject(ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements EViewsEdx.IDatabase.ReadObject
        ' read the series attributes, data values, and data IDs
        ' must be allowed: ids=Nothing if IDs not specified

        Const ROUTINE As String = "readObject"
        LogToFile(ROUTINE, "Entry")
        LogToFile(ROUTINE, "INCOMING PARAMETERS: objectid: " & objectId & " destfreqinfo: " & destFreqInfo)

        Dim params() As String = {}  'Child object array used to store results of splitting the objectstring for exprs
        ' Outer parentheses are removed only while they enclose the whole id as one group.
        While Regex.IsMatch(objectId, "^\((?>[^()]+|\((?<depth>)|\)(?<-depth>))*(?(depth)(?!))\)$")
            objectId = Mid(objectId, 2, Len(objectId) - 2)
        End While

        Dim sRequestedFrequency As String = ""
        Dim sDWEFrequency As String = ""
        Dim sDWEStartDate As String = ""
        Dim sDWEEndDate As String = ""
        Dim sTimeSeriesDataRange As String = ""
        Dim expFrequencies() As String = New String() {"D", "W", "M", "Q", "Y"}
        'Used to test for use of formulae and modifier characters
        Dim expDateFormats() As String = New String() {"yyyy-MM-dd", "yyyy-M-dd", "yyyy-MM-d", "yyyy-m-d", "yyyy"}
        'Used to test for legit start and end dates

        ' check for mathematical operator
        Dim bDWEExpression As Boolean = objectId Like "*[/*+-]*"
        If bDWEExpression Then
            LogToFile(ROUTINE, "Objectid: " & objectId & " Possible Expression Detected - Maths operator")
        End If
        ' check for function/datatype markers
        bDWEExpression = objectId Like "*[()#]*"
        If bDWEExpression Then
            LogToFile(ROUTINE, "Objectid: " & objectId & " Possible Expression Detected - function/datatype")
        End If
        ' Each pattern test overwrites the flag, so only this tilde test decides whether overrides
        ' are parsed below; the two tests above only log.
        bDWEExpression = objectId Like "*[~]*"
        If bDWEExpression Then
            LogToFile(ROUTINE, "Objectid: " & objectId & " Possible DWE Format Expression Detected - Tilde")
            ' Do not remove brackets as some expressions will be dependant on them.
        End If

        ' Cleared so that the exception text below carries only this call's error.
        gErrorDetail = ""
        'Test to see if a range of values were requested within the object id and if so these are assumed to be an expression with a date range requested
        'Check if DWE expression first i.e contains ~ tilde character
        params = IIf(objectId.Contains("~~"), Split(objectId.Replace("~~", "^^"), "~", -1, CompareMethod.Binary), Split(objectId, "~", -1, CompareMethod.Binary))

        ' A doubled tilde was swapped for ^^ before splitting so it stays inside one part; it is
        ' turned back into a single tilde when params(0) becomes the object id. With exactly two
        ' parts, BDATE is tested first because it would also match the currency pattern. A match
        ' there clears the flag, so the whole id, suffix included, goes to the service and no
        ' overrides are parsed. For example, "X~USD" passes unchanged, and so does "X~M", since a
        ' single Y, M or Q matches the first alternative. "X~D" keeps the flag and becomes a
        ' frequency override.
        If params.Length = 2 Then
            If Trim(params(1).ToUpper) = "BDATE" Then
                LogToFile(ROUTINE, "Incoming ObjectID evaluated as expression plus BDATE Override: " & objectId)
            ElseIf Regex.IsMatch(params(1), "^[YMQ\£\%]{1}$|^[A-Za-z\$\£\%][[A-Za-z0\$\£\s][A-Za-z]{0,3}$") Then
                bDWEExpression = False
                LogToFile(ROUTINE, "Incoming ObjectID evaluated as expression plus currency conversion: " & objectId)
            End If
        End If

        'Get the data range requested in the query
        If destFreqInfo = "" Then
            'An object is still in the workfile but not in the query.  EViews sends a blank string to edxOpen for this object
            sTimeSeriesDataRange = "D BDATE LATESTDATE"
            ' This lookup compares the full incoming id, tilde suffix included. Columns 6, 2 and 3
            ' of the cached row supply the frequency letter, start and end.
            For ix As Integer = 0 To UBound(gInfoArray)
                If gInfoArray(ix, 0) = objectId Then
                    sTimeSeriesDataRange = Left(gInfoArray(ix, 6).ToUpper, 1) & " " & gInfoArray(ix, 2) & " " & gInfoArray(ix, 3)
                    Exit For
                End If
            Next
            gTimeSeriesDataRange = Split(sTimeSeriesDataRange, " ")
            LogToFile(ROUTINE, "Reverting to default time series date settings: " & sTimeSeriesDataRange)
        Else
            'We are requesting a specific range for one or more objects passed in the objectid and/ or destFreqInfo
            gTimeSeriesDataRange = Split(destFreqInfo, " ")
            'Trim any inline dat etime specified. Date format 'yyyy-MM-dd' is expected - will convert to DWE format.
            gTimeSeriesDataRange(1) = TrimDateTime(gTimeSeriesDataRange(1))
            ' destFreqInfo needs at least three space-separated parts. Fewer fail on these
            ' indexes.
            gTimeSeriesDataRange(2) = TrimDateTime(gTimeSeriesDataRange(2))
            LogToFile(ROUTINE, "Extracted incoming time series date settings: " & gTimeSeriesDataRange(0) & " " & gTimeSeriesDataRange(1) & " " & gTimeSeriesDataRange(2))
        End If
        Dim parsedDate As Date
        If bDWEExpression Then
            LogToFile(ROUTINE, "DWE format expression detected, parsing possible date and frequency overrides.")
            ' The loop also visits params(0), the series part, so it goes through the same tests.
            ' When a kind of override is repeated, the last one wins.
            For Each parameter As String In params
                parameter = parameter.Trim()
                ' A single-letter part counts only if it is D, W, M, Q or Y. The letter is stored
                ' as typed, not upper-cased.
                If parameter.Length = 1 Then
                    If expFrequencies.Contains(parameter.ToUpper) Then
                        sDWEFrequency = parameter
                    Else

                        'Illegal one letter parameter Discard it.
                    End If
                Else
                    If parameter.IndexOf("=") = 0 Or parameter.ToLower = "" Or parameter.ToLower = "rep" Or parameter.ToLower = "ohlcv" Or parameter.ToLower = "perf" Or parameter.ToLower = "perfli" Or parameter.ToLower = "xref" Or parameter.ToLower = "list" Or Mid(parameter.ToLower, 1, 2) = "aa" Or Mid(parameter.ToLower, 1, 3) = "na=" Then
                        LogToFile(ROUTINE, "Invalid DWE keyword/parameter detected, this criteria will be ignored: " & parameter)
                    ElseIf Trim(parameter.ToUpper) = "BDATE" Then
                        sDWEStartDate = "BDATE"
                    ElseIf parameter.IndexOf(":") = 0 Then
                        'Strip out the : character used to denote start date and end date when sent to DSWS
                        If expFrequencies.Contains(parameter(parameter.Length - 1).ToString.ToUpper) Then
                            ' The ':' value lands in the third range field (index 2), which is
                            ' also the value reported as "end" when no data comes back. ":5Y"
                            ' keeps "5Y", ":2010-03-01" is normalised, and ":2010" becomes
                            ' "2010-01-01".
                            sDWEEndDate = Mid(parameter, 2, parameter.Length - 1)
                        ElseIf parameter.Contains("-") Then
                            ' Convert.ToDateTime parses in the current culture and throws
                            ' FormatException on text it cannot read. Nothing here catches it, so
                            ' ReadObject fails.
                            Dim nDate As Date = Convert.ToDateTime(Mid(parameter, 2))
                            sDWEEndDate = nDate.ToString("yyyy-MM-dd")
                        Else
                            'We will assume fyyyy where this is all that is passed. If yyyy-MM-dd is passed we will manage this but convert to DSWS format.
                            sDWEEndDate = IIf(Mid(parameter, 2).Length = 4, Mid(parameter, 2) + "-01-01", Mid(parameter, 2))
                        End If
                    ElseIf parameter.IndexOf("@") = 0 Then
                        'Can be Date or Frequency which is used for all. Note this equals both EViews start date and end date.
                        If expFrequencies.Contains(parameter(parameter.Length - 1).ToString.ToUpper) Then
                            ' A date or frequency after '@' fills both range fields with the same
                            ' value.
                            sDWEStartDate = Mid(parameter, 2, parameter.Length - 1)
                        ElseIf parameter.Contains("-") Then
                            Dim nDate As Date = Convert.ToDateTime(Mid(parameter, 2))
                            sDWEStartDate = nDate.ToString("yyyy-MM-dd")
                        Else
                            'We will assume fyyyy where this is all that is passed. If yyyy-MM-dd is passed we will manage this but convert to DSWS format
                            sDWEStartDate = IIf(Mid(parameter, 2).Length = 4, Mid(parameter, 2) + "-01-01", Mid(parameter, 2))
                        End If
                        sDWEEndDate = sDWEStartDate
                    Else
                        'Check to see if this is a start or end date (for the whole expression) or a frequency plus date pairing

                        If expFrequencies.Contains(parameter(parameter.Length - 1).ToString.ToUpper) Then
                            'Check if a valid frequency then if so take it.
                            Dim nStringCheck = Mid(parameter, 1, parameter.Length - 1)
                            ' A frequency letter preceded by an integer, such as "5Y" or "-5Y", is
                            ' kept as the second range field. Anything else ending in a frequency
                            ' letter is dropped.
                            Dim nCheck As Integer = 0
                            If (Integer.TryParse(nStringCheck, nCheck)) Then
                                'Valid frequency so assign it else ignore unknown option
                                sDWEStartDate = parameter
                            End If
                        ElseIf Date.TryParseExact(parameter, expDateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then
                            ' Check if it's a date format without a frequency:  Assume OK if it parses.
                            If parameter.Contains("-") Then
                                ' The exact-format check only accepts the text. The stored value
                                ' is parsed again in the current culture. Only the "yyyy" format
                                ' has no dash, so "2015" becomes "2015-01-01".
                                Dim nDate As Date = Convert.ToDateTime(parameter)
                                sDWEStartDate = nDate.ToString("yyyy-MM-dd")
                            Else
                                sDWEStartDate = IIf(parameter.Length = 4, parameter + "-01-01", "")
                            End If
                        Else
                            'This is a duff parameter that is discarded.

                        End If
                    End If
                End If
            Next
            'Replace the object ID with the one we expect. Work out the frequency than overwrite what we have already if anything
            objectId = IIf(params(0) <> "", params(0).Replace("^^", "~"), objectId)
            LogToFile(ROUTINE, "Overwriting incoming objectID string with DWE expression: " & objectId)
            ' Overrides win field by field over the incoming range. For example, destFreqInfo "M
            ' 2000-01-01 2020-12-31" with "X~Q~:2015" gives "Q 2000-01-01 2015-01-01". No field
            ' may contain a space, or the split below shifts the indexes.
            sTimeSeriesDataRange = IIf(sDWEFrequency <> "", sDWEFrequency, gTimeSeriesDataRange(0)) & " " & IIf(sDWEStartDate <> "", sDWEStartDate, gTimeSeriesDataRange(1)) & " " & IIf(sDWEEndDate <> "", sDWEEndDate, gTimeSeriesDataRange(2))
            gTimeSeriesDataRange = Split(sTimeSeriesDataRange, " ")
            LogToFile(ROUTINE, "Applying incoming DWE override time series date settings: " & sTimeSeriesDataRange)
        End If

        'This is important as it sets the static series string to be the one to  be used in calls out to DSWS
        gStaticSeries = objectId
        'If nothing passed set as the object is frequency independant.
        sRequestedFrequency = gTimeSeriesDataRange(0)

        'Parse time series request to see which frequency is requested, if any so we can request appropriate freqs from DSWS
        Select Case Left(gTimeSeriesDataRange(0), 1).ToUpper
            ' Only the first letter is used, in either case, so "D5" becomes "D". Annual (A or Y)
            ' maps to "Y", and anything else sends no frequency. Daily is mapped back to "D5" for
            ' EViews in the attributes.
            Case "A", "Y"
                gTimeSeriesDataRange(0) = "Y"
            Case "D", "W", "M", "Q"
                gTimeSeriesDataRange(0) = Left(gTimeSeriesDataRange(0), 1).ToUpper
            Case Else
                gTimeSeriesDataRange(0) = ""
        End Select
        'Set the frequency to return for the expression globally
        gTimeSeriesReturnFrequency = gTimeSeriesDataRange(0)
        ' get the data
        LogToFile(ROUTINE, "Get time series.. ")

        'Set the values and dates to zero just to start with 
        vals = Nothing
        ' Cleared before the fetch so that a thrown failure leaves no values from an earlier call.
        attr = Nothing
        ids = Nothing

        If (Not GetDSWSTimeSeriesData()) Then
            LogToFile(ROUTINE, "Time series data request failed.  Exiting procedure")
            Throw New COMException(vbCr & vbCr & "Error retrieving data from BrabeLor:" & vbCr & gErrorDetail, -2147219387)
        End If

        ' set up attributes, dates, and values
        LogToFile(ROUTINE, "set up attributes, dates and values.. ")
        ' The last row of gTimeSeriesInfoArray is not copied. If UBound is 10, rows 0 to 9 give 10
        ' values. Column 0 holds dates and column 1 holds values. When the first date is the
        ' no-data marker, ids stays Nothing, which EViews accepts.
        ReDim vals(UBound(gTimeSeriesInfoArray, 1) - 1)
        If gTimeSeriesInfoArray(0, 0).ToLower <> gNODATA.ToLower Then
            ReDim ids(UBound(gTimeSeriesInfoArray, 1) - 1)
        End If
        For ix As Long = 0 To UBound(gTimeSeriesInfoArray, 1) - 1
            vals(ix) = gTimeSeriesInfoArray(ix, 1)
            If Not IsNothing(ids) Then ids(ix) = gTimeSeriesInfoArray(ix, 0)
        Next

        LogToFile(ROUTINE, "Number of values returned: " & vals.length)
        LogToFile(ROUTINE, IIf(gDEBUGNODATA, "[DATA RESPONSE SUPRESSED BY DEBUGNODATA]", "Value string: ||" & Join(vals, "|") & "||"))
        If Not IsNothing(ids) Then
            LogToFile(ROUTINE, "Number of dates returned: " & ids.length)
            LogToFile(ROUTINE, IIf(gDEBUGNODATA, "[DATA RESPONSE SUPRESSED BY DEBUGNODATA]", "Date string: ||" & Join(ids, "|") & "||"))
        Else
            LogToFile(ROUTINE, "Date string not returned:  No Data for the specified dates ")
        End If

        'Compose the attribute string from the information that has been extracted into a array that can be used by EViews
        'The format is
        'attr(0,0) attribute tag  
        'attr(0,1) value
        Dim attribs(8, 1)
        'Return the start and end dates - note that if there is no data then return the requested start and end dates
        attribs(0, 0) = "Start_date" : attribs(0, 1) = IIf(gTimeSeriesInfoArray(0, 0) = gNODATA, gTimeSeriesDataRange(1), gTimeSeriesInfoArray(0, 0))
        ' The end date comes from the last copied row, not the final array row.
        attribs(1, 0) = "end" : attribs(1, 1) = IIf(gTimeSeriesInfoArray(0, 0) = gNODATA, gTimeSeriesDataRange(2), gTimeSeriesInfoArray(UBound(gTimeSeriesInfoArray, 1) - 1, 0))
        attribs(2, 0) = "Freq" : attribs(2, 1) = IIf(gTimeSeriesReturnFrequency.ToUpper = "D", "D5", gTimeSeriesReturnFrequency.ToUpper)
        LogToFile(ROUTINE, "Preview Error Issue: Frequency requested= " & sRequestedFrequency & " Frequency Returned=" & attribs(2, 1).ToString)
        attribs(3, 0) = "obs" : attribs(3, 1) = vals.length
        attribs(4, 0) = "display_name" : attribs(4, 1) = objectId
        attribs(5, 0) = "description" : attribs(5, 1) = gTimeSeriesDescription
        attribs(6, 0) = "Last_update" : attribs(6, 1) = ""
        ' Here objectId is the series part after override parsing. A cached row replaces the
        ' description and uses column 3 as Last_update.
        For ix As Integer = 0 To UBound(gInfoArray)
            If gInfoArray(ix, 0) = objectId Then
                attribs(5, 1) = gInfoArray(ix, 1)
                attribs(6, 1) = gInfoArray(ix, 3)
                Exit For
            End If
        Next
        ' gTimeSeriesReturnFrequency and gTimeSeriesDataRange(0) were set equal before the fetch,
        ' so the base-frequency remark appears only if the fetch changed one of them.
        attribs(7, 0) = "remarks" : If gTimeSeriesInfoArray(0, 0).ToLower = gNODATA.ToLower Then
            attribs(7, 1) = "BrabeLor import responded: NO DATA AVAILABLE"
        ElseIf gTimeSeriesReturnFrequency.ToUpper = gTimeSeriesDataRange(0).ToUpper Then
            attribs(7, 1) = "Data Imported from BrabeLor on: " & Now.ToLongDateString & " at " & Now.ToShortTimeString
        Else
            attribs(7, 1) = "Data Imported at base frequency " & gTimeSeriesReturnFrequency.ToUpper & " from BrabeLor on: " & Now.ToLongDateString & " at " & Now.ToShortTimeString
        End If

        'Finally series type must be assigned per EViews documentation:
        'attr(0) = "type" value = "series" or "alpha"
        attribs(8, 0) = "type" : attribs(8, 1) = IIf(gReturnDataAsAlpha = True, "alpha", "series")
        attr = attribs
        LogToFile(ROUTINE, "Exit")
    End Sub

    Public Sub ReadObjectAttributes(ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object) Implements EViewsEdx.IDatabase.ReadObjectAttributes
        ' Try to read cached attributes first
        ' otherwise read the series attributes and all data attributes (e.g. dates), limited to those in destFreqInfo. 
        ' So, ReadObject will normally match this but with s/values/dates/IDs/.
        ' There is a risk that the ReadObject is limited and destFreqInfo is invalid which will conflict with ReadObject.
        ' The best precaution against this is to ensure that all times series metadata that is relevant to the fast operations is pre-cached.
        ' If readObject (given the full range) is the correct call for all attributes, there can be a major performance impact as this is done separately.
        Const ROUTINE As String = "ReadObjectAttributes"
        LogToFile(ROUTINE, "Entry")

        Dim astrInfo(,) As String
        Dim ix As Integer

Redo:
        For ix = 0 To UBound(gretCodes)
            If objectId.ToUpper = gretCodes(ix).ToUpper Then
                LogToFile(ROUTINE, "Building attributes for " & objectId)
                attr = BuildAttributeArray(ix)
                Exit For
            End If
        Next ix

        ' Check exit by for loop or exit for: 
        If ix > UBound(gretCodes) Then
            LogToFile(ROUTINE, "Cannot build attributes for " & objectId & " (NOT CACHED). Re-extract basic data")
            ' objectId is appended whole, commas included, to the cached code list (after an empty
            ' entry for gStaticSeries' leading comma when the list was empty), and the basic data
            ' is fetched again for all codes. gretCategories gets one trailing empty entry at the same position, which
            ' keeps it aligned with gretCodes.
            gStaticDatatypes = gBASICDATATYPES
            gStaticSeries = Join(gretCodes, ",") & "," & objectId
            gretCodes = If(gretCodes.Length = 0, {""}, gretCodes).Concat({objectId}).ToArray()
            gretCategories = (Join(gretCategories, ",") & ",").Split(","c)
            gExtendedOutput = False
            LogToFile(ROUTINE, "Re-extracting basic data for series: " & gStaticSeries)
            GetDSWSStaticData()
            LogToFile(ROUTINE, "Retry building attribues for " & objectId)
            GoTo Redo
        End If

        ' append extended output if an economic time series
        If InStr(gSeriesCategory.Where(Function(kvp As KeyValuePair(Of String, Integer)) kvp.Value = gretCategories(ix)).First.Key.ToLower, "economics") > 0 Then
            ' These writes replace the shared gStaticDatatypes and gStaticSeries, so later callers
            ' see the extended request, not the basic one.
            gStaticDatatypes = "EADJ;ECONV;ESRCE;ESFREQ;DISC;EPCLS;ESCLS;ESUNT"
            gStaticSeries = objectId
            gExtendedOutput = True
            gExtendedElement = 0
            LogToFile(ROUTINE, "Extracting extended attributes for " & objectId)
            GetDSWSStaticData()
            If gExtendedArray.Length > 0 Then
                LogToFile(ROUTINE, "Merging extended attributes for " & objectId)
                ' create two-dimmensional array to hold attributes and extendeds
                ReDim astrInfo(attr.GetLength(0) + gExtendedArray.GetLength(0) - 1, 1)

                Array.Copy(attr, astrInfo, attr.Length)         ' copy attributes
                Array.Copy(gExtendedArray, 0, astrInfo, attr.Length, gExtendedArray.Length)  ' copy extendeds

                ' Return results
                attr = astrInfo

            End If
        End If


        LogToFile(ROUTINE, "Exit")


    End Sub

    Public Sub ReadObjects(ByVal objectIds As Object, ByVal destFreqInfo As Object, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements EViewsEdx.IDatabase.ReadObjects
        LogToFile("ReadObjects", "DEBUG TRACE: objectIDs: " & objectIds.ToString & " ... " & destFreqInfo & " ... " & attr)
    End Sub

    Public Sub RenameObject(ByVal srcObjectId As String, ByVal destObjectId As String) Implements EViewsEdx.IDatabase.RenameObject
    End Sub

    Public Sub SearchAbort() Implements EViewsEdx.IDatabase.SearchAbort
        ' stop perpetual search
    End Sub

    Public Sub SearchByAttributes(ByVal searchExpression As String, ByVal attrNames As String) Implements EViewsEdx.IDatabase.SearchByAttributes
        ' not supported 
        LogToFile("SearchByAttributes", "DEBUG TRACE: " & searchExpression & " ... " & attrNames)
    End Sub

    Public Function SearchByBrowser(ByVal browserArgs As Object, ByRef attrNames As String) As Object Implements EViewsEdx.IDatabase.SearchByBrowser
        ' No support for searching by category for time series.  Set the gSeriesCodes array to be the search results
        ' so that it can be subsequently iterated transparently by subsequent SearchNext property-limited calls.
        ' Note attrnames is the return value - the list of attributes to follow the series names in the browser

        Const ROUTINE As String = "Search By Browser"
        LogToFile(ROUTINE, "Entry")
        gUpper = -1
        gIndex = -1
        attrNames = ""
        If ObtainLoginToken() = "FAIL" Then
            LogToFile(ROUTINE, "Token check failure.")
        Else
            ' The previous code list is kept so that basic data is fetched again only when
            ' CompareStringArrays reports a different set after the picker.
            Dim tmpCodes(-1) As String          'Child string array used to test prior series string
            If gretCodes.Length > 0 Then
                Array.Resize(tmpCodes, gretCodes.Length)
                Array.Copy(gretCodes, tmpCodes, gretCodes.Length)
            End If
            ' Code to display the browser/picker goes here
            LogToFile(ROUTINE, "Show Series Picker....")
            showBlockingSeriesPicker()
            LogToFile(ROUTINE, "Extract Codes...")
            ExtractCodes()
            ' Performing total extraction for all series avoids excess API queries for yield data
            If gretCodes.Length > 0 Then
                LogToFile(ROUTINE, "Series codes detected - check for changes...")
                If Not CompareStringArrays(gretCodes, tmpCodes) Then
                    LogToFile(ROUTINE, "New series returned so re-extract basic data")
                    gStaticDatatypes = gBASICDATATYPES
                    gStaticSeries = Join(gretCodes, ",")
                    gExtendedOutput = False
                    GetDSWSStaticData()
                End If
                LogToFile(ROUTINE, "Basic data attributes extracted")

                ' SearchNext walks from gIndex to gUpper. These are set to a real range only when
                ' the picker returns codes.
                gUpper = gretCodes.Length - 1
                gIndex = 0                          ' index through series in gretCodes in SearchNext
                attrNames = "Category,FullName,Start_Date,Latest_Update,Country,Currency,Periodicity"
            Else
                LogToFile(ROUTINE, "No series returned. Nothing further to do.")
            End If

        End If
        LogToFile(ROUTINE, "Exit")
        Return Nothing
    End Function

    Public Function SearchNext(ByRef objectId As String, ByRef attr As Object) As Boolean Implements EViewsEdx.IDatabase.SearchNext
        ' called repeatedly
        ' get next entry: return True and set objectId, attr to next entry 
        ' or return false (with objectId="" and attr=Nothing) if no more entries

        Const ROUTINE As String = "SearchNext"

        LogToFile(ROUTINE, "Entry")

        If ObtainLoginToken() = "FAIL" Then
            ' On token failure, objectId and attr are left as the caller passed them.
            SearchNext = False
        Else
            If gretCodes.Length <= 0 Then
                LogToFile(ROUTINE, "Exit - No returned Codes - Returning null entry")
                Return False
            End If
            While True
                If gIndex <= gUpper Then
                    ' Entries with category 43 are skipped one by one, each raising the alert
                    ' below.
                    If gretCategories(gIndex) = 43 Then
                        gIndex += 1
                        alertUser("User and Portfolio Lists are not valid in this context.")
                        LogToFile(ROUTINE, "Filtered out List Code")
                        Continue While
                    Else
                        Exit While
                    End If
                Else
                    ' The finished block sits after the Return True, so only this jump reaches it.
                    GoTo finished
                End If
            End While

            objectId = gretCodes(gIndex)
            LogToFile(ROUTINE, "Building attributes for series: " & objectId)
            attr = BuildAttributeArray(gIndex)

            LogToFile(ROUTINE, "Exit - Returning entry")
            ' Advanced after building attributes so that the next call resumes at the following
            ' code.
            gIndex += 1
            Return True

            ' finished with results
finished:
            objectId = ""
            ' One alert for the whole search if any rejected code mentions "list".
            If InStr(Join(gretRejected, ",").ToLower, "list") > 0 Then
                alertUser("Constituent Lists are not valid in this context.")
            End If
            LogToFile(ROUTINE, "Exit - Returning null entry")
            Return False
        End If

    End Function

    Public Sub SetAttributes(ByVal attr As Object) Implements EViewsEdx.IDatabase.SetAttributes
        ' not supported
    End Sub

    Public Sub WriteObject(ByRef objectId As String, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As EViewsEdx.WriteType) Implements EViewsEdx.IDatabase.WriteObject
        ' not supported
    End Sub

    Public Sub WriteObjects(ByRef errors As Object, ByRef objectIds As Object, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As EViewsEdx.WriteType) Implements EViewsEdx.IDatabase.WriteObjects
        ' not supported
    End Sub

End Class
