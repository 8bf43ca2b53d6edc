' Connects a Windows Forms client to the DSWS REST service: it obtains and caches an access token,
' shows a series picker, and fetches either snapshot attributes or one time series, leaving every
' result in module-level globals. Both data entry points, GetDSWSStaticData and
' GetDSWSTimeSeriesData, follow the same path. ObtainLoginToken reads or renews the token, then a
' request XML template is filled from input globals such as gStaticSeries, gStaticDatatypes and
' gTimeSeriesDataRange. SetVersionInfo tags the request, it is POSTed, and the parsed response is
' written into gInfoArray, gExtendedArray or gTimeSeriesInfoArray. The token is held URL-encoded
' in gToken and decoded just before it goes into a request body. Failures reach the user or caller
' as message boxes through alertUser, as text in gErrorDetail, as a False result, or as
' COMExceptions for unreachable hosts, proxy authentication and header errors.
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' All shared state lives in Friend fields, so a caller sets the input globals, calls one Get...
''' entry point and then reads the output arrays. Only one request's inputs and outputs can occupy
''' these globals at a time.
''' </summary>
Module CommonCode
    ''' <summary>
    ''' Relative service path; each request URL is gProtocol &amp; gSERVERADDRESS &amp; this path
    ''' &amp; the operation name, which is "GetToken" in get_rest_token and "GetData" in both data
    ''' requests.
    ''' </summary>
    Friend Const gDSWSURL As String = "/dswsclient/V1/DSService.svc/rest/"
    ''' <summary>
    ''' Token cache file kept in the user's temp folder with the content "token=&lt;encoded
    ''' token&gt;expiry=&lt;expiry text&gt;". RefreshToken and DSWSLogin write it, and
    ''' ObtainLoginToken parses it back by locating the word "expiry".
    ''' </summary>
    Friend Const gTOKENFILE As String = "BrabeLor.tok"
    Friend Const gLOGFILE As String = "BrabeLor.log"
    Friend Const gMSGTITLE As String = "BrabeLor Interface"
    ''' <summary>
    ''' Semicolon-separated datatype list. Whenever a datatype string contains a semicolon,
    ''' GetDSWSStaticData and CreateStaticDataRequest split on ";" instead of ",". Each entry here
    ''' matches one case in PopulateBasicInfoArray, with TYPE listed first.
    ''' </summary>
    Friend Const gBASICDATATYPES As String = "TYPE;NAME;BDATE;TIME;DS.CURR;GEOGN;ID;LCDATE;ESFREQ"
    ''' <summary>
    ''' These three texts are matched case-insensitively as substrings of an error value in
    ''' InterpretTimeSeriesDataResponse, so an empty series is turned into a padded placeholder
    ''' array instead of being reported as a failure.
    ''' </summary>
    Friend Const gNODATA As String = "NO DATA AVAILABLE"
    Friend Const gNODATATORETURN As String = "NO DATA TO RETURN"
    Friend Const gNOECONOMICDATA As String = "NO ECONOMIC DATA"
    Friend Const gWAIT504 As Integer = 5000 'milliseconds to resubmit if 504 is detected
    Friend Const gWAIT503 As Integer = 1000 'milliseconds to resubmit if 503 is detected
    Friend gCategory As String 'instrument category
    Friend gBrabeLorVersion As String 'Version string returned in BrabeLorVersion
    ''' <summary>
    ''' Maps picker category names to numeric category codes. ExtractCodes searches it in reverse
    ''' (code to name) to set gCategory. The same codes, held as text, fill gretCategories, where
    ''' "11" and "13" mark bond-like series and "12" marks economics series.
    ''' </summary>
    Friend ReadOnly gSeriesCategory As New Dictionary(Of String, Integer) From {
        {"Bond Indices and CDS", 9},
        {"Bonds and Convertibles", 13},
        {"Commodities", 6},
        {"Constituent Lists", 1},
        {"Credit Default Swaps", 32},
        {"Economics", 12},
        {"Equities", 0},
        {"Equity Indices", 3},
        {"Exchange Rates", 7},
        {"Futures", 15},
        {"Interest Rates", 8},
        {"Investment Trusts", 5},
        {"Options", 14},
        {"Unit Trusts", 4},
        {"User Created Indices", 42},
        {"User Created Timeseries", 57},
        {"User Portfolios and Lists", 43},
        {"Warrants", 11}
        }
    ''' <summary>
    ''' Sent as nav_category in the picker URL, so the picker reopens on the category of the last
    ''' pick.
    ''' </summary>
    Friend gCategoryCode As Short 'instrument category code
    ''' <summary>
    ''' Query-string style text holding mnemonicList, categoryList and disallowedItems parameters,
    ''' parsed by ExtractCodes. An empty value means the picker returned nothing.
    ''' </summary>
    Friend gFragment As String 'request fragment returned in the File property
    ''' <summary>
    ''' Held URL-encoded, as produced by get_rest_token; it is decoded with URLDecode before being
    ''' placed in request XML but is inserted as is into the picker URL. It can also hold the marker
    ''' "INITIALISED", or text containing "cancelled", which ObtainLoginToken reports as FAIL.
    ''' </summary>
    Friend gToken As String 'Webservice Token
    ''' <summary>
    ''' Compared with the current time in ObtainLoginToken; fewer than four hours remaining triggers
    ''' a refresh.
    ''' </summary>
    Friend gTokenExpiry As Date
    Friend gSilent As Boolean 'silent run flag
    Friend gDEBUG As Boolean 'debug on/off flag
    Friend gDEBUGNODATA As Boolean 'Prevent data outptut tracing
    Friend gRedirects() As String
    Friend gTimeSeriesReturnFrequency As String 'Frequency returned by the time series request
    Friend gErrorDetail As String 'Error detail reported back to the Caller
    ''' <summary>
    ''' Sent both as a User-Agent suffix and as the "__AppID" key/value property that SetVersionInfo
    ''' inserts into every request body.
    ''' </summary>
    Friend gEDXVersion As String = "BrabeLor-" & My.Application.Info.Version.ToString() 'Application version number for tracking
    ''' <summary>
    ''' When either credential is empty, RefreshToken falls back to the interactive login dialog
    ''' instead of requesting a token directly.
    ''' </summary>
    Friend gUID As String = "" 'Caller connection parameters
    Friend gPASS As String = "" 'Caller connection parameters
    Friend gDType As Boolean = False 'DataType Browser Flag
    ''' <summary>
    ''' Placed in gTimeSeriesInfoArray for empty alpha values and for every value row of the no-data
    ''' placeholder array.
    ''' </summary>
    Friend gDefaultNAString As Object = "#N/A" 'Default string to return from timeseries when returning data as alpha.
    Friend gDefaultSeriesCategory As String = "Economics" 'Default category to use in DST POST response
    ''' <summary>
    ''' Combined with gProtocol for every endpoint, for the picker link and in the connectivity
    ''' messages shown to the user.
    ''' </summary>
    Friend gSERVERADDRESS As String = "product.datastream.com"
    Friend gREDIRECTTEXT As New List(Of String) From {
        "this page can’t be displayed",
        "this page cannot be displayed",
        "can’t reach this page",
        "cannot reach this page",
        "unknown host",
        "non riesco a visualizzare questa pagina",
        "pagina irraggiungibile"
    }
    ''' <summary>
    ''' Chooses HTTP 1.0 instead of 1.1 for every request; the HTTP 417 message tells the user to
    ''' switch this on.
    ''' </summary>
    Friend gUseHttp10 As Boolean = False
    Friend gSSL As Boolean = True 'Use SSL flag

    'Communication and data retrieval arrays
    Friend gretCodes() As String = {} 'Array to contain returned series codes from Datastream
    ''' <summary>
    ''' Category codes as text, parallel to gretCodes. ExtractCodes uses the last element to set
    ''' gCategory, and PopulateBasicInfoArray fills empty entries from the TYPE datatype.
    ''' </summary>
    Friend gretCategories() As String = {}
    Friend gretRejected() As String = {} 'Array to contain rejected series codes from Datastream
    ''' <summary>
    ''' One row per code. The columns are: 0 code, 1 name, 2 start or issue date, 3 latest or last
    ''' date, 4 geography, 5 currency, 6 frequency, 7 expanded instrument type. For bonds and
    ''' warrants, columns 2 and 3 come from ID and LCDATE instead of BDATE and TIME.
    ''' </summary>
    Friend gInfoArray(,) As String = New String(-1, -1) {} 'array to contain returned DSWS values & Pricing data
    ''' <summary>
    ''' Two columns, a readable label and a value, with one row per requested datatype; rows are
    ''' filled in response order through gExtendedElement.
    ''' </summary>
    Friend gExtendedArray(,) As String = New String(-1, -1) {}
    ''' <summary>
    ''' Column 0 holds a yyyy-MM-dd date string, or the no-data markers; column 1 holds the value.
    ''' The array is dimensioned to one row more than there are dates, and that last row is left
    ''' unfilled.
    ''' </summary>
    Friend gTimeSeriesInfoArray(,) As Object = New Object(-1, -1) {}
    Friend gReturnDataAsAlpha As Boolean = False
    Friend gProtocol As String = "https://" 'Communication protocol for REST calls

    'Static data string variables
    Friend gStaticDatatypes As String = "" 'Datatypes to request for retrieval
    Friend gTimeSeriesExpressions As String = "" 'Expressions requested as time series datatypes
    ''' <summary>
    ''' Comma list; each entry becomes a key-only property on the instrument in the time series
    ''' request, and an empty string adds none.
    ''' </summary>
    Friend gTimeSeriesProperties As String = "IsSymbolset,ReturnName" 'Series level properties that impact the request.
    Friend gTimeSeriesDescription As String = "" 'Optional basic description returned by DSWS Timeseries call.
    Friend gStaticSeries As String = "" 'Series to request for retrieval.
    ''' <summary>
    ''' Index 0 is the frequency letter, 1 the start and 2 the end, as read by
    ''' CreateTimeSeriesDataRequest. The no-data padding logic recognizes the letters D, W, M, Q and
    ''' Y.
    ''' </summary>
    Friend gTimeSeriesDataRange() As String = {} 'A 3 element array of frequency and begin and end date strings.

    'Common Output object variables
    Friend gUpper As Short = -1 'Upper elements containing returned data
    Friend gIndex As Short = -1 'Instrument index in returned code array

    'Extended Output variables
    Friend gExtendedOutput As Boolean = False 'Extended data return required
    ''' <summary>
    ''' Next free row of gExtendedArray; PopulateExtendedInfoArray writes at this index and then
    ''' advances it.
    ''' </summary>
    Friend gExtendedElement As Short = 0 'current Extended array element being populated.

    'Generate a new token
    Function get_rest_token(strID As String, strPWD As String) As String
        Dim strEDXVersion As String = "__AppID," & gEDXVersion
        Dim sReturnToken As String
        Dim oRequestXML As New XmlDocument

        ' The root's children are Password, Properties and UserName in that order. SetVersionInfo
        ' appends to the root's second child, so that order must stay. The local-name() XPath
        ' matches elements regardless of the default namespace, so no namespace manager is needed.
        oRequestXML.LoadXml("<DSGetTokenRequest xmlns='http://dsws.datastream.com/client/V1/' xmlns:i='http://www.w3.org/2001/XMLSchema-instance'><Password/><Properties i:nil='true'/><UserName/></DSGetTokenRequest>")
        oRequestXML.SelectSingleNode("//*[local-name()='UserName']").InnerText = strID
        oRequestXML.SelectSingleNode("//*[local-name()='Password']").InnerText = strPWD
        ' Adds the "__AppID" key with gEDXVersion as its value to the Properties element and
        ' clears that element's nil marker.
        SetVersionInfo(strEDXVersion, oRequestXML.SelectSingleNode("//*[local-name()='Properties']"))
        Dim sService As String = gProtocol & gSERVERADDRESS & gDSWSURL & "GetToken"
        Dim oWebResponse As HttpWebResponse
        Dim sProcedure As String = "Get Token"

        'log entry
        Logtofile(sProcedure, "Entry")
        sReturnToken = "Fail"

        'Prepare request
        Logtofile(sProcedure, "Request Token")

        Dim oTokenWebRequest As HttpWebRequest = TryCast(HttpWebRequest.Create(sService), HttpWebRequest)
        oTokenWebRequest.Method = "POST"
        oTokenWebRequest.ContentType = "application/xml"
        oTokenWebRequest.Accept = "application/xml"
        ' A new HttpWebRequest has no User-Agent, so the version string alone is used; if one
        ' exists, the version is appended after a space.
        If String.IsNullOrEmpty(oTokenWebRequest.UserAgent) Then
            oTokenWebRequest.UserAgent += gEDXVersion
        Else
            oTokenWebRequest.UserAgent += " " & gEDXVersion
        End If
        ' IIf evaluates to Object, and the selected HttpVersion is assigned through late
        ' conversion.
        oTokenWebRequest.ProtocolVersion = IIf(gUseHttp10, HttpVersion.Version10, HttpVersion.Version11)
        Dim oByteEncoder As New UTF8Encoding()
        ' The body is the serialized template encoded as UTF-8 bytes, written in full and closed
        ' before GetResponse is called.
        Dim oXMLPostSubmit() As Byte = oByteEncoder.GetBytes(oRequestXML.OuterXml)
        'obtain a stream & write the post data
        Dim oPostStream As Stream = oTokenWebRequest.GetRequestStream()
        oPostStream.Write(oXMLPostSubmit, 0, oXMLPostSubmit.Length)
        oPostStream.Close()
        ' The HTTP failure is classified from the exception's message text, not from a status
        ' code. "404" or an unresolved host name, 407 and 417 each throw a COMException carrying a
        ' fixed HRESULT. 503 and 504 wait and retry once. Any other error keeps the error response
        ' so its body can still be parsed below.
        Try
            Logtofile(sProcedure, "Extract response...")
            oWebResponse = TryCast(oTokenWebRequest.GetResponse(), HttpWebResponse)
        Catch oEX As WebException
            Logtofile(sProcedure, "Extract response exception: " & oEX.Message)
            If (oEX.Message.ToLower().Contains("404") Or (oEX.Message.ToLower().Contains("could not be resolved"))) Then
                'Redirected response
                Logtofile(sProcedure, "Login page can't be found so throwing Error.")
                Throw (New COMException(vbCr & vbCr & "Unable to connect to Datastream. " & vbCr & "Please check your network connectivity to " & vbCr & vbCr & gProtocol & gSERVERADDRESS, -2147219381))
            ElseIf oEX.Message.ToLower().Contains("407") Then
                'Detected authentication failure due to protected network
                Logtofile(sProcedure, "HTTP 407 Authentication required, so throwing Error.")
                Throw (New COMException(vbCr & vbCr & "Unable to connect to Datastream. Local Internet Proxy Authentication is required. " & vbCr & "Please check your network connectivity to " & vbCr & vbCr & gProtocol & gSERVERADDRESS, -2147220688))
            ElseIf oEX.Message.ToLower().Contains("417") Then
                'Detected failure possibly due to HTTP 1.1 restriction
                Logtofile(sProcedure, "HTTP 417 error detected, try configuring HTTP 1.0 protocol instead.")
                Throw (New COMException(vbCr & vbCr & "Unable to process request header. HTTP Error 417 was returned. " & vbCr & "Please try configuring HTTP 1.0 protocol instead.", -2147220592))
            ElseIf oEX.Message.ToLower().Contains("503") Or (oEX.Message.ToLower().Contains("504")) Then
                ' Waits gWAIT504 (5000 ms) for a gateway timeout or gWAIT503 (1000 ms) for service
                ' unavailable, then calls GetResponse again on the same request object. If the
                ' retry fails too, its error response, possibly Nothing, is used and there is no
                ' further retry.
                Try
                    If oEX.Message.ToLower().Contains("504") Then
                        Logtofile(sProcedure, "HTTP 504 Gateway Timeout detected, so waiting " & gWAIT504 & " milliseconds to resubmit.")
                        wait(gWAIT504)
                    Else
                        Logtofile(sProcedure, "HTTP 503 Server Unavailable detected, so waiting " & gWAIT503 & " milliseconds to resubmit.")
                        wait(gWAIT503)
                    End If
                    Logtofile(sProcedure, "Retrying active request after waiting...")
                    oWebResponse = TryCast(oTokenWebRequest.GetResponse(), HttpWebResponse)
                Catch oEXResubmit As WebException
                    oWebResponse = TryCast(oEXResubmit.Response, HttpWebResponse)
                End Try
            Else
                ' Keeps the body of the error response, so a DSFault document sent with an HTTP
                ' error status still reaches the fault branch below and its message is returned.
                oWebResponse = TryCast(oEX.Response, HttpWebResponse)
            End If
        End Try
        ' A timeout or a dropped connection leaves no response to read.
        If oWebResponse Is Nothing Then Return "Unable to connect to Datastream. Please check your network connectivity to " & gProtocol & gSERVERADDRESS
        Logtofile(sProcedure, "Process response")
        Dim oResponseStream As Stream = oWebResponse.GetResponseStream()
        Dim oStreamReader As New StreamReader(oResponseStream)
        Dim sResponseStreamContents As String = oStreamReader.ReadToEnd()
        oStreamReader.Close()
        oWebResponse.Close()

        Dim oResponseXML As New XmlDocument
        Try
            ' If the body is not XML, the default result "Fail" is returned and gErrorDetail
            ' records the parse failure.
            oResponseXML.LoadXml(sResponseStreamContents)
        Catch oEX As Exception
            Logtofile(sProcedure, "Token response XML Load failure: " & oEX.Message)
            alertUser("Token response XML Load failure: " & vbCr & oEX.Message & vbCr & vbCr & "Please enable and check your log file for more detail.")
            Logtofile(sProcedure, "Token response XML failing XML:" & vbCr & sResponseStreamContents)
            Logtofile(sProcedure, "Exit")
            gErrorDetail = "Failure loading returned token request XML"
            Return sReturnToken
        End Try
        Logtofile(sProcedure, "Response received: " & oResponseXML.ChildNodes(0).Name)

        ' A DSFault root means the credentials or request were rejected: the fault message becomes
        ' the return value and gToken is left unchanged.
        If oResponseXML.ChildNodes(0).Name = "DSFault" Then
            'Token error
            Logtofile(sProcedure, "Fault encountered: " & oResponseXML.SelectSingleNode("//*[local-name()='Message']").InnerText)
            sReturnToken = oResponseXML.SelectSingleNode("//*[local-name()='Message']").InnerText
            Logtofile(sProcedure, "Exit")
        Else
            'Valid token received
            Logtofile(sProcedure, "Extract token details")
            ' get token string
            Dim sTokenValue As String = oResponseXML.SelectSingleNode("//*[local-name()='TokenValue']").InnerText
            ' Date.Parse reads the expiry text using the current culture settings.
            Dim dTokenExpiry As Date = Date.Parse(oResponseXML.SelectSingleNode("//*[local-name()='TokenExpiry']").InnerText)
            'Pass to global token for current use and return
            gToken = URLEncode(sTokenValue, True, False)  'Use this line to ensure compatibility with the DST Website
            gTokenExpiry = dTokenExpiry
            sReturnToken = "OK"
            Logtofile(sProcedure, "Exit")
            'Release all resources
            oTokenWebRequest = Nothing
            oWebResponse = Nothing
            oResponseStream = Nothing
            oResponseXML = Nothing
        End If
        Return sReturnToken
    End Function

    'Raw encode data before requesting data
    Private Function URLEncode(StringVal As String, Optional HideFromLog As Boolean = False, Optional SpaceAsPlus As Boolean = False) As String
        Dim StringLen As Long = Len(StringVal)
        Dim workchr As String
        Dim result() As String = {""}
        Dim J As Long
        Dim comparison As String
        Dim convChr As Integer
        Dim sProcedure As String = "Encode Data"

        Logtofile(sProcedure, "Entry")
        If Not HideFromLog Then Logtofile(sProcedure, "Encoding: " & StringVal)
        URLEncode = StringVal
        If StringLen > 0 Then
            ' ReDim to StringLen gives indices 0..StringLen. Mid is 1-based, so slot 0 stays empty
            ' and adds nothing to the join. An empty input keeps the one-element {""} array and
            ' returns "".
            ReDim result(StringLen)
        End If
        If SpaceAsPlus Then comparison = "+" Else comparison = "%20"
        For J = 1 To StringLen
            workchr = Mid(StringVal, J, 1)
            convChr = Asc(workchr)
            Select Case convChr
                Case 97 To 122, 65 To 90, 48 To 57, 45, 46, 95, 126
                    result(J) = workchr
                Case 32
                    result(J) = comparison
                ' Hex gives a single digit below 16, so the extra 0 keeps every escape two digits
                ' long: a tab (9) becomes "%09".
                Case 0 To 15
                    result(J) = "%0" & Hex(convChr)
                Case Else
                    result(J) = "%" & Hex(convChr)
            End Select
        Next J

        URLEncode = Join(result, "")
        If Not HideFromLog Then Logtofile(sProcedure, "Encoded: " & URLEncode)
        Logtofile(sProcedure, "Exit")
    End Function

    'This function decodes an encoded URL
    Private Function URLDecode(ByVal StringToDecode As String, Optional HideFromLog As Boolean = False) As String
        Dim TempAns As String = ""
        Dim CharCode As Integer = 0
        Dim sProcedure As String = "Decode Data"

        Logtofile(sProcedure, "Entry")
        If Not HideFromLog Then Logtofile(sProcedure, "Decoding: " & StringToDecode)

        Dim i As Integer = 1
        If InStr(StringToDecode, "%C2") Then
            StringToDecode = StringToDecode.Replace("%C2", "")
        End If
        ' Stops once the 1-based position i has moved past the last character; an escape advances
        ' i by three in total, covering the "%" and its two hex digits.
        Do While (i - 1) <> Len(StringToDecode)
            Select Case Mid$(StringToDecode, i, 1)
                Case "+"
                    TempAns = TempAns & " "
                Case "%"
                    ' Val reads "&h" plus the two hex digits as a number, and Chr turns that code
                    ' into a character.
                    TempAns = TempAns & Chr(Val("&h" & Mid$(StringToDecode, i + 1, 2)))
                    i = i + 2
                Case Else
                    TempAns = TempAns & Mid$(StringToDecode, i, 1)
            End Select
            i = i + 1
        Loop
        URLDecode = TempAns
        If Not HideFromLog Then Logtofile(sProcedure, "Decoded: " & URLDecode)
        Logtofile(sProcedure, "Exit")
    End Function

    'Extract the returned codes from the form response fragment
    Sub ExtractCodes()
        Dim sProcedure As String = "Extract codes"

        Logtofile(sProcedure, "Entry")

        If gFragment <> "" Then
            ' "&mnemonicList=" is 14 characters, so Mid from 15 starts at the value. An empty list
            ' gives no codes; splitting an empty string yields one empty element otherwise.
            gretCodes = Mid(GetQueryParam("mnemonicList", gFragment), 15).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            ' "&categoryList=" is also 14 characters, so Mid from 15 skips it. This split keeps
            ' empty entries, so an empty list gives one "" element, which the Length test below
            ' relies on.
            gretCategories = Mid(GetQueryParam("categoryList", gFragment), 15).Split(","c)
            ' "&disallowedItems=" is 17 characters, so Mid from 18 starts at the value; an empty
            ' list again yields a single "" element.
            gretRejected = Mid(GetQueryParam("disallowedItems", gFragment), 18).Split(","c)
            ' Only the last category is remembered; an empty last entry leaves gCategory and
            ' gCategoryCode as they were.
            If gretCategories(UBound(gretCategories)).Length > 0 Then
                ' VB converts the text code for comparison with each Integer value, and First
                ' requires that code to be one of gSeriesCategory's values. Example: "7" selects
                ' "Exchange Rates", and gCategoryCode becomes 7.
                gCategory = (From kvp In gSeriesCategory
                             Select kvp
                             Where kvp.Value = gretCategories(UBound(gretCategories))).First.Key
                gCategoryCode = gSeriesCategory(gCategory)
            End If
            Logtofile(sProcedure, "Returned codes: " & String.Join("|", gretCodes))
            Logtofile(sProcedure, "Rejected codes: " & String.Join("|", gretRejected))
            Logtofile(sProcedure, "Remembered category: " & gCategory)

            'Notify user of any removed codes from request
            If gretRejected(UBound(gretRejected)).Length > 0 Then alertUser("Some items in your selection were not valid and have been removed")
        Else
            ' No pick: no codes from an earlier pick are returned again.
            gretCodes = {} : gretCategories = {} : gretRejected = {}
        End If
        Logtofile(sProcedure, "Exit")
    End Sub

    'Extract single URL parameter value from response
    Private Function GetQueryParam(paramName, URL) As String
        Dim r As New Regex("[&?]" & paramName & "=([^&]*)")
        Dim mc As Object = r.Matches(URL)

        If mc.Count >= 1 Then
            Return URLDecode(mc(0).ToString)
        Else
            Return ""
        End If
    End Function

    'log write function
    Friend Sub LogToFile(ByVal sProcedure As String, ByVal sMessage As String)
        Dim sLogText As String

        Try
            sLogText = Now.ToString & " [" & sProcedure.ToUpper & "] " & sMessage
            'write to the log file if enabled 
            If gDEBUG Then
                Using sw As StreamWriter = New StreamWriter(Path.Combine(Path.GetTempPath(), gLOGFILE), True)
                    sw.WriteLine(sLogText)
                End Using
            End If
        Catch ex As Exception

        End Try
    End Sub

    'user alert
    Friend Sub alertUser(sMessage As String)
        ' Message boxes are suppressed entirely in silent runs; the text is not logged here, so
        ' callers log it separately where needed.
        If Not gSilent Then MsgBox(sMessage, , gMSGTITLE)
    End Sub

    'obtain a valid login token from the file
    Friend Function ObtainLoginToken() As String
        'Force last accessed date of token for logging
        gToken = "INITIALISED"
        Dim sTokenData As String = ""
        ' Starting at the current time means that with no usable file the remaining time is about
        ' zero, so the four-hour check below forces a refresh.
        Dim lTimeStart As Date = Now
        Dim sProcedure As String = "ObtainLoginToken"
        Logtofile(sProcedure, "Entry")
        Try
            Logtofile(sProcedure, "Read token file")
            Dim ReadStart As DateTime = Now()
            ' A missing or unreadable file throws; the exception is caught below and leaves
            ' sTokenData empty, which skips parsing.
            sTokenData = File.ReadAllText(Path.Combine(Path.GetTempPath(), gTOKENFILE))
            Dim fileReadTime As TimeSpan = Now() - ReadStart
            Logtofile(sProcedure, "Read token file in " & fileReadTime.ToString & " seconds")
        Catch ex As Exception
            'Unable to read non-existent or empty token file so no sTokenData
            Logtofile(sProcedure, "token file exception: " & ex.Message)
        End Try
        'if a valid token is extracted, parse & store values globally
        If Not sTokenData = "" Then
            'now extract token string and expiry date
            gToken = Mid(Left(sTokenData, InStr(sTokenData, "expiry") - 1), 7)
            'get expiry time from file
            Try
                ' The token line above takes the text between the six-character "token=" prefix
                ' and the word "expiry". Here InStr plus 7 skips "expiry=", and assigning that
                ' text to the Date field converts it using the current culture.
                gTokenExpiry = Mid(sTokenData, InStr(sTokenData, "expiry") + 7)
                ' Replaces the entry time with the stored expiry, so the check below measures the
                ' real remaining lifetime.
                lTimeStart = Date.Parse(gTokenExpiry)
                Logtofile(sProcedure, "Token extracted. Time remaining=" & (lTimeStart - Now()).ToString)
            Catch ex As Exception
                Logtofile(sProcedure, "token file exception: " & ex.Message)
                'set token string to failed and request a new one
                RefreshToken()
            End Try
        End If
        'Update token if termination time within 4 hours
        If (lTimeStart - Now()).TotalHours < 4 Then
            Logtofile(sProcedure, "Token refresh required")
            ' Reached when fewer than four hours remain, including a negative value for an expired
            ' token. It is also reached when parsing failed, since lTimeStart still holds the
            ' entry time, so that path calls RefreshToken a second time.
            RefreshToken()
        End If
        Logtofile(sProcedure, "Exit")
        'return
        If InStr(gToken.ToLower, "cancelled") > 0 Then
            ' The substring test ignores case, so any token text containing "cancelled" is
            ' reported as FAIL to both data entry points, which then show the invalid-token alert.
            Return "FAIL"
        Else
            Return gToken
        End If
    End Function

    'renew an expired token
    Private Sub RefreshToken()
        Dim sProcedure As String = "RefreshToken"
        ' Or evaluates both sides; an empty user ID or an empty password is enough to go straight
        ' to the interactive dialog.
        If gUID = "" Or gPASS = "" Then
            Logtofile(sProcedure, "Token refresh required - credentials missing")
            DSWSLogin()
        Else
            'after the first call with credentials, the token is updated and saved to disk
            'for further use by other workbook instances
            Logtofile(sProcedure, "Token refresh required - credentials supplied")
            Dim sResponse As String = get_rest_token(gUID, gPASS)
            If sResponse <> "OK" Then
                Logtofile(sProcedure, "Token refresh rejected. Response: " & sResponse)
                alertUser(sResponse)
                DSWSLogin()
            Else
                Logtofile(sProcedure, "Storing Token")
                ' The file is written only after a successful request, in the same
                ' "token=...expiry=..." layout that ObtainLoginToken parses.
                File.WriteAllText(Path.Combine(Path.GetTempPath(), gTOKENFILE), "token=" & gToken & "expiry=" & gTokenExpiry)
                Logtofile(sProcedure, "New token requested. Expires: expiry=" & gTokenExpiry)
            End If
        End If
    End Sub

    'login form to obtain credentials
    Private Sub DSWSLogin()
        Dim oLogin As New DSWSLogin
        Dim sProcedure As String = "Login"

        Logtofile(sProcedure, "Entry")
        'Prefill credentials if stored locally. This should never happen
        If gUID <> "" Then oLogin.txtDSID.Text = gUID
        If gPASS <> "" Then oLogin.txtDSPWD.Text = gPASS

        Logtofile(sProcedure, "Invoking login...")
        ' ShowDialog blocks until the form closes, so the file write below sees whatever token
        ' state the form left behind.
        oLogin.ShowDialog()

        ' A token containing "cancelled" is never cached, so the next ObtainLoginToken call starts
        ' again from the file or the dialog.
        If InStr(gToken.ToLower, "cancelled") = 0 Then
            Logtofile(sProcedure, "Storing Token")
            File.WriteAllText(Path.Combine(Path.GetTempPath(), gTOKENFILE), "token=" & gToken & "expiry=" & gTokenExpiry)
            Logtofile(sProcedure, "New token requested. Expires: expiry=" & gTokenExpiry)
        End If
        oLogin = Nothing
        Logtofile(sProcedure, "Exit")
    End Sub

    'display timeseries picker
    Friend Sub showBlockingSeriesPicker()
        Dim oBrowser As New DatastreamSeriesPicker
        ' gToken is already URL-encoded, so it goes into the query string unchanged;
        ' "%22_blank%22" is the encoded form of "_blank" in double quotes.
        Dim sPickerLink As String = gProtocol & gSERVERADDRESS & "/dswsclient/SeriesLookupHost.aspx?token=" & gToken & "&returnUrl=%22_blank%22"
        Dim sProcedure As String = "Show Series Picker"

        Logtofile(sProcedure, "Entry")
        ' With gDType set, the link asks for the datatype browser with dt=true instead of a
        ' category.
        If gDType Then
            Logtofile(sProcedure, "Datatype browser required")
            sPickerLink &= "&dt=true"
        Else
            Logtofile(sProcedure, "Navigator Series Picker. Category=" & gCategoryCode)
            'datatype category
            sPickerLink &= "&nav_category=" & gCategoryCode
        End If

        ' The log copy replaces the token with *** so the log file never holds the live token.
        Logtofile(sProcedure, Replace(sPickerLink, "token=" & gToken & "&", "token=***&"))
        Logtofile(sProcedure, "initialise navigation")

        ' Cleared before navigation so ExtractCodes sees an empty fragment, and returns no codes,
        ' unless the picker provides a new one.
        gFragment = ""
        oBrowser.WebViewBrowser1.Source = New Uri(sPickerLink)
        Logtofile(sProcedure, "Show Series Picker")
        'Invoke the webview browser blocking the main thread
        oBrowser.ShowDialog()
        oBrowser = Nothing
        Logtofile(sProcedure, "Exit")
    End Sub

    'obtain daa from DSWS Static interface
    Friend Sub GetDSWSStaticData()
        Dim sProcedure As String = "Get Basic Data"
        Dim sSeparator As String = ","

        'get login token - return if invalid
        Logtofile(sProcedure, "Entry")

        If ObtainLoginToken() <> "FAIL" Then
            Logtofile(sProcedure, "Invoking DSWS data call...")
            'determine the datatypes separator first
            sSeparator = IIf(InStr(gStaticDatatypes, ";") > 0, ";", ",")
            If gExtendedOutput Then
                ' One row per datatype, for example "EADJ;ESRCE" gives UBound 1 and two rows, with
                ' label and value columns.
                ReDim gExtendedArray(UBound(Split(gStaticDatatypes, sSeparator)), 1)
            Else
                ' One row per picked code, with eight columns 0 to 7. Column 0 is preset with the
                ' code so PopulateBasicInfoArray can find each symbol's row; an empty gretCodes
                ' gives UBound -1 and no rows.
                ReDim gInfoArray(UBound(gretCodes), 7)
                For iLoop As Integer = 0 To UBound(gretCodes)
                    gInfoArray(iLoop, 0) = gretCodes(iLoop)
                Next
            End If

            'Use post method
            GetStaticData_Rest_Post()
        Else
            alertUser("Your Datastream Access Token is Invalid." & vbCr & "Please try logging in again.")
            Logtofile(sProcedure, "Invalid Token Detected")
        End If

        Logtofile(sProcedure, "Exit")
    End Sub

    'QueryRestAPI via HTTP Post Method
    Private Sub GetStaticData_Rest_Post()
        Dim sProcedure As String = "GetStaticData_POST"
        Dim sRESTURL As String
        Logtofile(sProcedure, "Entry")

        'create the XML post request for data.
        Dim strEDXVersion As String = "__AppID," & gEDXVersion
        sRESTURL = gProtocol & gSERVERADDRESS & gDSWSURL & "GetData"
        ' The template's root children are DataRequest, Properties and TokenValue, so Properties
        ' is the second child that SetVersionInfo appends to. The token element receives the
        ' decoded form of gToken.
        Dim oPostXML As New XmlDocument

        'construct the post data
        'Then insert the datatypes and the series code.
        oPostXML.LoadXml("<DSGetDataRequest xmlns='http://dsws.datastream.com/client/V1/' xmlns:i='http://www.w3.org/2001/XMLSchema-instance'><DataRequest><DataTypes><DSDataType><Properties i:nil='true'/><Value/></DSDataType></DataTypes><Date><End/><Frequency/><Kind/><Start/></Date><Instrument><Properties i:nil='true'/><Value/></Instrument><Tag i:nil='true'/></DataRequest><Properties i:nil='True'/><TokenValue/></DSGetDataRequest>")

        'add the correct token
        oPostXML.SelectSingleNode("//*[local-name()='TokenValue']").InnerText = URLDecode(gToken, True)

        'now insert common XML elements DATATYPE;TICKER and the token value into the XML for request POST
        CreateStaticDataRequest(oPostXML.SelectSingleNode("//*[local-name()='DataRequest']"))
        ' Runs after the body has been built, tagging the request with the "__AppID" version
        ' property.
        SetVersionInfo(strEDXVersion, oPostXML.SelectSingleNode("//*[local-name()='Properties']"))

        'REST API call
        Dim oDSWSGetDataRequest As HttpWebRequest = TryCast(HttpWebRequest.Create(sRESTURL), HttpWebRequest)
        oDSWSGetDataRequest.Method = "POST"
        oDSWSGetDataRequest.ContentType = "application/xml"
        oDSWSGetDataRequest.Accept = "application/xml"
        If String.IsNullOrEmpty(oDSWSGetDataRequest.UserAgent) Then
            oDSWSGetDataRequest.UserAgent += gEDXVersion
        Else
            oDSWSGetDataRequest.UserAgent += " " & gEDXVersion
        End If
        oDSWSGetDataRequest.ProtocolVersion = IIf(gUseHttp10, HttpVersion.Version10, HttpVersion.Version11)
        Dim oByteEncoder As New UTF8Encoding()
        Dim oXMLPostSubmit() As Byte = oByteEncoder.GetBytes(oPostXML.OuterXml)
        'obtain a stream & write the post data
        Dim oPostStream As Stream = oDSWSGetDataRequest.GetRequestStream()
        oPostStream.Write(oXMLPostSubmit, 0, oXMLPostSubmit.Length)
        oPostStream.Close()
        Logtofile(sProcedure, "Submit Data Request..")
        Dim oGetDataWebResponse As HttpWebResponse
        ' Failures are classified and retried exactly as in get_rest_token: three kinds throw a
        ' COMException, 503 and 504 get a single delayed retry, and other errors keep the error
        ' response body.
        Try
            Logtofile(sProcedure, "Extract response...")
            oGetDataWebResponse = TryCast(oDSWSGetDataRequest.GetResponse(), HttpWebResponse)
        Catch oEX As WebException
            Logtofile(sProcedure, "Extract response exception: " & oEX.Message)
            If (oEX.Message.ToLower().Contains("404") Or (oEX.Message.ToLower().Contains("could not be resolved"))) Then
                'Redirected response
                Logtofile(sProcedure, "Data page can't be found so throwing Error.")
                Throw (New COMException(vbCr & vbCr & "Unable to connect to Datastream. " & vbCr & "Please check your network connectivity to " & vbCr & vbCr & gProtocol & gSERVERADDRESS, -2147219381))
            ElseIf oEX.Message.ToLower().Contains("407") Then
                'Detected authentication failure due to protected network
                Logtofile(sProcedure, "HTTP 407 Authentication required, so throwing Error.")
                Throw (New COMException(vbCr & vbCr & "Unable to connect to Datastream. Local Internet Proxy Authentication is required. " & vbCr & "Please check your network connectivity to " & vbCr & vbCr & gProtocol & gSERVERADDRESS, -2147220688))
            ElseIf oEX.Message.ToLower().Contains("417") Then
                'Detected failure possibly due to HTTP 1.1 restriction
                Logtofile(sProcedure, "HTTP 417 error detected, try configuring HTTP 1.0 protocol instead.")
                Throw (New COMException(vbCr & vbCr & "Unable to process request header. HTTP Error 417 was returned. " & vbCr & "Please try configuring HTTP 1.0 protocol instead.", -2147220592))
            ElseIf oEX.Message.ToLower().Contains("503") Or (oEX.Message.ToLower().Contains("504")) Then
                Try
                    If oEX.Message.ToLower().Contains("504") Then
                        Logtofile(sProcedure, "HTTP 504 Gateway Timeout detected, so waiting " & gWAIT504 & " milliseconds to resubmit.")
                        wait(gWAIT504)
                    Else
                        Logtofile(sProcedure, "HTTP 503 Server Unavailable detected, so waiting " & gWAIT503 & " milliseconds to resubmit.")
                        wait(gWAIT503)
                    End If
                    Logtofile(sProcedure, "Retrying active request after waiting...")
                    oGetDataWebResponse = TryCast(oDSWSGetDataRequest.GetResponse(), HttpWebResponse)
                Catch oEXResubmit As WebException
                    oGetDataWebResponse = TryCast(oEXResubmit.Response, HttpWebResponse)
                End Try
            Else
                oGetDataWebResponse = TryCast(oEX.Response, HttpWebResponse)
            End If
        End Try
        ' Without any response object there is nothing to parse; the user is alerted and
        ' gInfoArray keeps only the codes in column 0.
        If oGetDataWebResponse Is Nothing Then
            alertUser("Unable to connect to Datastream. Please check your network connectivity to " & gProtocol & gSERVERADDRESS)
            Exit Sub
        End If
        Logtofile(sProcedure, "Process POST response")
        Dim oGDStream As Stream = oGetDataWebResponse.GetResponseStream()
        Dim oStreamRead As New StreamReader(oGDStream)
        Dim sReadStreamResponse As String = oStreamRead.ReadToEnd()
        oStreamRead.Close()
        oGetDataWebResponse.Close()

        'load the XML doc returned by the REST call - needs to be XML
        Dim oStaticDataResponse As New XmlDocument
        Try
            oStaticDataResponse.LoadXml(sReadStreamResponse)
        Catch oEX As Exception
            Logtofile(sProcedure, "Static Data POST response XML Load failure: " & oEX.Message)
            alertUser("Static Data POST response XML Load failure: " & vbCr & oEX.Message & vbCr & vbCr & "Please enable and check your log file for more detail.")
            Logtofile(sProcedure, "Static Data POST response XML failing XML:" & vbCr & sReadStreamResponse)
            Logtofile(sProcedure, "Exit")
            gErrorDetail = "Failure loading returned Static Data POST XML"
            Exit Sub
        End Try
        'Must check the xml otherwise the static data request would terminate
        If oStaticDataResponse.ChildNodes(0).Name = "DSFault" Then
            ' The request contained a client error with the submitted mnemonic
            Logtofile(sProcedure, "Fault encountered: " & oStaticDataResponse.SelectSingleNode("//*[local-name()='Message']").InnerText)
            ' The fault message is shown and logged and the call ends; gInfoArray keeps only the
            ' codes preset by GetDSWSStaticData.
            alertUser(oStaticDataResponse.SelectSingleNode("//*[local-name()='Message']").InnerText)
            Logtofile(sProcedure, "Data Fault Trapped:....")
            Logtofile(sProcedure, "Error: " & oStaticDataResponse.SelectSingleNode("//*[local-name()='Message']").InnerText)
            Logtofile(sProcedure, "Exit")
            Exit Sub
        End If

        'process static data response
        InterpretStaticDataResponse(oStaticDataResponse.SelectSingleNode("//*[local-name()='DataResponse']"))
        Logtofile(sProcedure, "Exit")
    End Sub

    'Interpret the response and populate the global InfoArray 
    Private Sub InterpretStaticDataResponse(DataResponseNode As XmlNode)
        Dim sProcedure As String = "Interpret Data Response"
        Logtofile(sProcedure, "Entry")

        Dim nlValueNodes As XmlNodeList
        Dim nlSymbolNodes As XmlNodeList
        Dim nSymbolNode As XmlNode
        Dim nValueNode As XmlNode
        Dim sDataType As String
        Dim vSymbols(,) As Object
        Dim vData(,) As Object
        Dim vValue As String = ""

        'We expect a single element containing dates then datasets for each DataType
        'Get the date nodelist
        Dim nlDateNodes As XmlNodeList = DataResponseNode.SelectSingleNode("./*[local-name()='Dates']").ChildNodes
        'Get nodelist containing datatypes
        nlValueNodes = DataResponseNode.SelectNodes("./*[local-name()='DataTypeValues']/*[local-name()='DSDataTypeResponseValue']")
        'Iterate over the nodes
        For lDataType As Integer = 1 To nlValueNodes.Count
            Dim oDataTypeNode As XmlNode = nlValueNodes(lDataType - 1)
            sDataType = oDataTypeNode.SelectSingleNode("./*[local-name()='DataType']").InnerText
            'Get Instruments associated with Datatype
            nlSymbolNodes = oDataTypeNode.SelectSingleNode("./*[local-name()='SymbolValues']").ChildNodes
            ' Both arrays are re-dimensioned per datatype to one row per symbol, with a single
            ' column.
            ReDim vData(nlSymbolNodes.Count - 1, 0)
            ReDim vSymbols(nlSymbolNodes.Count - 1, 0)
            'Get value i.e. symbol & data
            For vInstruments As Integer = 1 To nlSymbolNodes.Count
                nSymbolNode = nlSymbolNodes(vInstruments - 1)
                nValueNode = nSymbolNode.SelectSingleNode("./*[local-name()='Value']")
                vSymbols(vInstruments - 1, 0) = nSymbolNode.SelectSingleNode("./*[local-name()='Symbol']").InnerText
                Dim vType As String = nSymbolNode.SelectSingleNode("./*[local-name()='Type']").InnerText
                ' A Value element without child nodes leaves vValue empty, because it is reset to
                ' "" after every symbol.
                If nValueNode.ChildNodes.Count > 0 Then
                    vValue = nValueNode.ChildNodes(0).InnerText
                End If
                ' Val always reads "." as the decimal point, so "1234.5" becomes 1234.5. "NaN"
                ' stays as text. Because PopulateBasicInfoArray takes a String, a number such as
                ' Val("12.50") reaches it as "12.5".
                If vType = "Double" And vValue <> "NaN" Then
                    vData(vInstruments - 1, 0) = Val(vValue)
                Else
                    vData(vInstruments - 1, 0) = vValue
                End If
                vValue = ""
            Next
            'Iterate values
            For vIdx As Integer = 0 To vSymbols.GetUpperBound(0)
                ' Extended mode ignores the symbol and writes label/value rows in response order;
                ' basic mode locates the symbol's row in gInfoArray.
                If Not gExtendedOutput Then
                    PopulateBasicInfoArray(sDataType, vSymbols(vIdx, 0), vData(vIdx, 0))
                Else
                    PopulateExtendedInfoArray(sDataType, vData(vIdx, 0))
                End If
            Next
        Next
        Logtofile(sProcedure, "Response Data....")
        ' The full response XML is logged unless gDEBUGNODATA suppresses data in the log.
        Logtofile(sProcedure, IIf(gDEBUGNODATA, "[DATA RESPONSE SUPRESSED BY DEBUGNODATA]", DataResponseNode.OuterXml))

        Logtofile(sProcedure, "Exit")
    End Sub

    'process the datarequest response into the gInfoArray
    Private Sub PopulateBasicInfoArray(dtype As String, series As String, value As String)
        Dim s%
        ' Bonds and convertibles (category "13") and warrants (category "11") take their dates
        ' from ID and LCDATE instead of BDATE and TIME, because this flag gates those four cases.
        Dim isBond As Boolean = False
        Dim sProcedure As String = "Populate Basic Info"
        Dim bGETCATEGORY As Boolean

        Logtofile(sProcedure, "Dataype: " & dtype & " Series:" & series & " Value: " & value)
        'find the ID to which we are populating the array. It's ID specific as not all series askes for all dtypes
        For s% = 0 To UBound(gInfoArray, 1)
            ' If the series is not found, s% ends one past the last row and the indexing below
            ' fails. Codes are requested upper-cased, so every returned symbol must match a
            ' gretCodes entry apart from case.
            If gInfoArray(s%, 0).ToUpper = series.ToUpper Then Exit For
        Next s%

        'set a flag and retrieve information if its a bond for bond specific dates
        If gretCategories(s%) = "11" Or gretCategories(s%) = "13" Then
            isBond = True
            Logtofile(sProcedure, "Series: " & series & " BondFlag raised")
        End If

        ' isBond is read before the TYPE case can fill an empty category, so for an uncategorized
        ' series the date datatypes are treated as bond dates only if TYPE was handled earlier for
        ' that series.
        Select Case dtype.ToUpper
            Case "TYPE"
                'lookup datatypes once via TYPE. Likely to be a per series issue
                bGETCATEGORY = gretCategories(s%) = ""
                If bGETCATEGORY Then
                    ' Maps the instrument type to a category code: for example "BWT" gives "11"
                    ' and so sets the bond flag for later datatypes, "EC" gives "12", "#N/A" gives
                    ' "57", and any unlisted type gives "0".
                    Select Case value.ToUpper
                        Case "EQIND"
                            gretCategories(s%) = "3"
                        Case "BD"
                            gretCategories(s%) = "13"
                        Case "CV"
                            gretCategories(s%) = "13"
                        Case "BDIND"
                            gretCategories(s%) = "9"
                        Case "BWT"
                            gretCategories(s%) = "11"
                        Case "EWT"
                            gretCategories(s%) = "11"
                        Case "GSH"
                            gretCategories(s%) = "11"
                        Case "OWT"
                            gretCategories(s%) = "11"
                        Case "WT"
                            gretCategories(s%) = "11"
                        Case "FT"
                            gretCategories(s%) = "15"
                        Case "OP"
                            gretCategories(s%) = "14"
                        Case "EX"
                            gretCategories(s%) = "7"
                        Case "CMD"
                            gretCategories(s%) = "6"
                        Case "INT"
                            gretCategories(s%) = "8"
                        Case "UT"
                            gretCategories(s%) = "4"
                        Case "EQ"
                            gretCategories(s%) = "0"
                        Case "EC"
                            gretCategories(s%) = "12"
                        Case "ES"
                            gretCategories(s%) = "12"
                        Case "UCIND"
                            gretCategories(s%) = "42"
                        Case "SWAPS"
                            gretCategories(s%) = "32"
                        Case "INVT"
                            gretCategories(s%) = "5"
                        Case "#N/A"
                            gretCategories(s%) = "57"
                        Case Else
                            gretCategories(s%) = "0"
                    End Select
                    Logtofile(sProcedure, "Series: " & gretCodes(s%) & " TYPE: " & value & " returned. Category code: " & gretCategories(s%) & " applied")
                End If
                ' The readable type is written whatever the category, using ExpandType on the
                ' upper-cased value.
                gInfoArray(s%, 7) = ExpandType(value.ToUpper)
                Logtofile(sProcedure, "Series: " & gretCodes(s%) & " TYPE: " & value & " returned. Category expansion: " & gInfoArray(s%, 7) & " applied")
            Case "NAME"
                gInfoArray(s%, 1) = value
            Case "BDATE"
                ' TrimDateTime keeps only the text before the first "T", turning an ISO timestamp
                ' into its date part.
                If Not isBond Then gInfoArray(s%, 2) = TrimDateTime(value)
            Case "TIME"
                If Not isBond Then gInfoArray(s%, 3) = TrimDateTime(value)
            Case "GEOGN"
                gInfoArray(s%, 4) = value
            Case "DS.CURR"
                ' "DATATYPE_NOT_FOUND" is stored as an empty currency instead of being shown as
                ' text.
                If value = "DATATYPE_NOT_FOUND" Then
                    gInfoArray(s%, 5) = ""
                Else
                    gInfoArray(s%, 5) = value
                End If
            Case "ID"
                If isBond Then gInfoArray(s%, 2) = TrimDateTime(value)
            Case "LCDATE"
                If isBond Then gInfoArray(s%, 3) = TrimDateTime(value)
            Case "ESFREQ"
                ' Only economics series (category "12") keep their returned frequency,
                ' upper-cased, with "NA" replaced by "WEEKLY*"; every other category gets "D5".
                gInfoArray(s%, 6) = IIf(gretCategories(s%) = "12", IIf(value.ToUpper = "NA", "WEEKLY*", value.ToUpper), "D5")
        End Select
    End Sub

    'Create the Static Datarequest node for POST REST call
    Private Sub CreateStaticDataRequest(ByRef DataRequestNode As XmlNode)
        Dim sProcedure As String = "Create Data Request"
        Logtofile(sProcedure, "Entry")
        'Add instrument value
        DataRequestNode.SelectSingleNode("./*[local-name()='Instrument']/*[local-name()='Value']").InnerText = gStaticSeries.ToUpper
        Dim nDataTypes As XmlNode = DataRequestNode.SelectSingleNode("./*[local-name()='DataTypes']")
        'Immediately after there's a DSDataType Node which is the insertion point
        Dim nDSDataType As XmlNode = nDataTypes.SelectSingleNode("./*[local-name()='DSDataType']")
        'Remove List Placeholder
        nDataTypes.RemoveChild(nDSDataType)
        Dim vData As XmlNode
        Dim vDataType As Object
        'Check separator
        Dim sSeparator As String = ","
        If InStr(gStaticDatatypes, ";") > 0 Then sSeparator = ";"
        Logtofile(sProcedure, "Datatype split character detected: " & sSeparator)
        ' Example: "name;TYPE" splits on ";" into two DSDataType nodes with values "NAME" and
        ' "TYPE". An empty list still produces one node with an empty value, because Split of ""
        ' returns one empty element.
        For Each vDataType In Split(gStaticDatatypes, sSeparator)
            vData = nDSDataType.CloneNode(True)
            vData.SelectSingleNode("./*[local-name()='Value']").InnerText = CStr(vDataType).ToUpper()
            nDataTypes.AppendChild(vData)
        Next
        'Set Date Properties to Snapshot
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='Kind']").InnerText = "Snapshot"
        ' The Snapshot kind with the start "LATESTDATE", an empty end and an empty frequency
        ' requests a single value per datatype and instrument.
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='Start']").InnerText = "LATESTDATE"
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='End']").InnerText = ""
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='Frequency']").InnerText = ""
        Logtofile(sProcedure, "Exit")
    End Sub

    'strip the characted timestamp from the datetime string 
    Friend Function TrimDateTime(ByVal sInput As String) As String
        If InStr(sInput, "T") > 0 Then
            TrimDateTime = Mid(sInput, 1, InStr(sInput, "T") - 1)
        Else
            TrimDateTime = sInput
        End If
    End Function

    'Compare string arrays for attribute replacement where actual label replaced with compressed array index
    Friend Function CompareStringArrays(ByVal Array1() As String, ByVal Array2() As String) As Boolean
        Dim sProcedure As String = "CompareStringArrays"
        If Array1.GetUpperBound(0) = Array2.GetUpperBound(0) Then
            'assume arrays match then test loop & exit if any mismatch. LINQ array.count slowed processing considerably!
            For nStringArrayLoop As Integer = 0 To Array1.GetUpperBound(0)
                If Array1(nStringArrayLoop) <> Array2(nStringArrayLoop) Then
                    Logtofile(sProcedure, "elements differ: " & Array1(nStringArrayLoop) & " vs " & Array2(nStringArrayLoop))
                    Return False
                End If
            Next nStringArrayLoop
            Logtofile(sProcedure, "arrays match")
            Return True
        End If
        Logtofile(sProcedure, "different number of elements")
        Return False
    End Function

    'object attribute array creation
    Friend Function BuildAttributeArray(objectIdx As Integer)
        Dim vAttribs As Object = Nothing
        ReDim vAttribs(9, 1)

        'category
        vAttribs(0, 0) = "Category"
        vAttribs(0, 1) = gInfoArray(objectIdx, 7)

        'full name
        vAttribs(1, 0) = "FullName"
        vAttribs(1, 1) = gInfoArray(objectIdx, 1)

        'Start_Date
        vAttribs(2, 0) = "Start_Date"
        vAttribs(2, 1) = gInfoArray(objectIdx, 2)

        'Latest_Update
        vAttribs(3, 0) = "Latest_Update"
        vAttribs(3, 1) = gInfoArray(objectIdx, 3)

        'Country
        vAttribs(4, 0) = "Country"
        vAttribs(4, 1) = gInfoArray(objectIdx, 4)

        'Currency
        vAttribs(5, 0) = "Currency"
        vAttribs(5, 1) = gInfoArray(objectIdx, 5)

        'Periodicity
        vAttribs(6, 0) = "Periodicity"
        ' "D5" is shown as "DAILY"; any other frequency, such as "WEEKLY*" for economics, is
        ' upper-cased as is.
        vAttribs(6, 1) = IIf(gInfoArray(objectIdx, 6) = "D5", "DAILY", gInfoArray(objectIdx, 6).ToUpper)

        'Start
        vAttribs(7, 0) = "Start"
        vAttribs(7, 1) = gInfoArray(objectIdx, 2)

        'End
        vAttribs(8, 0) = "End"
        ' A latest date of "NA" is replaced by today's date in yyyy-MM-dd form.
        vAttribs(8, 1) = IIf(gInfoArray(objectIdx, 3).ToUpper = "NA", Date.Now.ToString("yyyy-MM-dd"), gInfoArray(objectIdx, 3))

        'Freq
        vAttribs(9, 0) = "Freq"
        ' Only the first letter is kept, with "D" widened to "D5": "D5" gives "D5", "WEEKLY*"
        ' gives "W", "MONTHLY" gives "M".
        vAttribs(9, 1) = IIf(Left(gInfoArray(objectIdx, 6).ToUpper, 1) = "D", "D5", (Left(gInfoArray(objectIdx, 6).ToUpper, 1)))

        BuildAttributeArray = vAttribs
    End Function

    'Extended values are returned in key value pair arrays
    Private Sub PopulateExtendedInfoArray(ByVal dtype As String, ByVal value As String)
        Logtofile("Populate Extended Info", "Arrayindex: " & gExtendedElement & " Dataype: " & dtype & " Value: " & value)
        Select Case dtype.ToUpper
            Case "EADJ"
                gExtendedArray(gExtendedElement, 0) = "Adjustment"
            Case "ECONV"
                gExtendedArray(gExtendedElement, 0) = "Conversion"
            Case "ESRCE"
                gExtendedArray(gExtendedElement, 0) = "Source"
            Case "ESFREQ"
                gExtendedArray(gExtendedElement, 0) = "Frequency"
            Case "DISC"
                gExtendedArray(gExtendedElement, 0) = "Discontinued?"
            Case "EPCLS"
                gExtendedArray(gExtendedElement, 0) = "Primary Classification"
            Case "ESCLS"
                gExtendedArray(gExtendedElement, 0) = "Secondary Classification"
            Case "ESUNT"
                gExtendedArray(gExtendedElement, 0) = "Unit"
            Case Else
                gExtendedArray(gExtendedElement, 0) = dtype
        End Select

        gExtendedArray(gExtendedElement, 1) = value
        ' Advancing after each write means the number of rows used equals the number of values
        ' received.
        gExtendedElement += 1
    End Sub

    'generate DSWS Timeseries data
    Friend Function GetDSWSTimeSeriesData() As Boolean
        Dim sProcedure As String = "Get Time Series Data"
        'get login token - return if invalid
        Logtofile(sProcedure, "Entry")
        If ObtainLoginToken() <> "FAIL" Then
            Logtofile(sProcedure, "Invoking DSWS time series data call...")
            GetDSWSTimeSeriesData = GetTimeSeriesData_Rest_Post()
        Else
            alertUser("Your Datastream Access Token is Invalid." & vbCr & "Please try logging in again.")
            Logtofile(sProcedure, "Invalid Token Detected")
            GetDSWSTimeSeriesData = False
        End If
    End Function

    'Use POST method
    Private Function GetTimeSeriesData_Rest_Post() As Boolean
        Dim sProcedure As String = "GetTimeSeriesData_POST"
        Dim sRESTURL As String
        Logtofile(sProcedure, "Entry")
        'create the XML post request for data.
        Dim strEDXVersion As String = "__AppID," & gEDXVersion
        sRESTURL = gProtocol & gSERVERADDRESS & gDSWSURL & "GetData"
        Dim oPostXML As New XmlDocument
        'construct the post data
        'Then insert the datatypes and the series code
        oPostXML.LoadXml("<DSGetDataRequest xmlns='http://dsws.datastream.com/client/V1/' xmlns:i='http://www.w3.org/2001/XMLSchema-instance'><DataRequest><DataTypes><DSDataType><Properties i:nil='true'/><Value/></DSDataType></DataTypes><Date><End/><Frequency/><Kind/><Start/></Date><Instrument><Properties i:nil='true'/><Value/></Instrument><Tag i:nil='true'/></DataRequest><Properties i:nil='True'/><TokenValue/></DSGetDataRequest>")

        'add the correct token
        oPostXML.SelectSingleNode("//*[local-name()='TokenValue']").InnerText = URLDecode(gToken, True)

        'now insert common XML elements DATATYPE;TICKER and the token value into the XML for request POST
        CreateTimeSeriesDataRequest(oPostXML.SelectSingleNode("//*[local-name()='DataRequest']"))
        SetVersionInfo(strEDXVersion, oPostXML.SelectSingleNode("//*[local-name()='Properties']"))

        'REST API call
        Dim oDSWSGetDataRequest As HttpWebRequest = TryCast(HttpWebRequest.Create(sRESTURL), HttpWebRequest)
        oDSWSGetDataRequest.Method = "POST"
        oDSWSGetDataRequest.ContentType = "application/xml"
        oDSWSGetDataRequest.Accept = "application/xml"
        If String.IsNullOrEmpty(oDSWSGetDataRequest.UserAgent) Then
            oDSWSGetDataRequest.UserAgent += gEDXVersion
        Else
            oDSWSGetDataRequest.UserAgent += " " & gEDXVersion
        End If

        oDSWSGetDataRequest.ProtocolVersion = IIf(gUseHttp10, HttpVersion.Version10, HttpVersion.Version11)
        Dim oByteEncoder As New UTF8Encoding()
        Dim oXMLPostSubmit() As Byte = oByteEncoder.GetBytes(oPostXML.OuterXml)
        'obtain a stream & write the post data
        Dim oPostStream As Stream = oDSWSGetDataRequest.GetRequestStream()
        oPostStream.Write(oXMLPostSubmit, 0, oXMLPostSubmit.Length)
        oPostStream.Close()
        Logtofile(sProcedure, "Submit Time Series Request..")
        Dim oGetDataWebResponse As HttpWebResponse
        Try
            Logtofile(sProcedure, "Extract response...")
            oGetDataWebResponse = TryCast(oDSWSGetDataRequest.GetResponse(), HttpWebResponse)
        Catch oEX As WebException
            Logtofile(sProcedure, "Extract response exception: " & oEX.Message)
            If (oEX.Message.ToLower().Contains("404") Or (oEX.Message.ToLower().Contains("could not be resolved"))) Then
                'Redirected response
                Logtofile(sProcedure, "Data page can't be found so throwing Error.")
                Throw (New COMException(vbCr & vbCr & "Unable to connect to Datastream. " & vbCr & "Please check your network connectivity to " & vbCr & vbCr & gProtocol & gSERVERADDRESS, -2147219381))
            ElseIf oEX.Message.ToLower().Contains("407") Then
                'Detected authentication failure due to protected network
                Logtofile(sProcedure, "HTTP 407 Authentication required, so throwing Error.")
                Throw (New COMException(vbCr & vbCr & "Unable to connect to Datastream. Local Internet Proxy Authentication is required. " & vbCr & "Please check your network connectivity to " & vbCr & vbCr & gProtocol & gSERVERADDRESS, -2147220688))
            ElseIf oEX.Message.ToLower().Contains("417") Then
                'Detected failure possibly due to HTTP 1.1 restriction
                Logtofile(sProcedure, "HTTP 417 error detected, try configuring HTTP 1.0 protocol instead.")
                Throw (New COMException(vbCr & vbCr & "Unable to process request header. HTTP Error 417 was returned. " & vbCr & "Please try configuring HTTP 1.0 protocol instead.", -2147220592))
            ElseIf oEX.Message.ToLower().Contains("503") Or (oEX.Message.ToLower().Contains("504")) Then
                Try
                    If oEX.Message.ToLower().Contains("504") Then
                        Logtofile(sProcedure, "HTTP 504 Gateway Timeout detected, so waiting " & gWAIT504 & " milliseconds to resubmit.")
                        wait(gWAIT504)
                    Else
                        Logtofile(sProcedure, "HTTP 503 Server Unavailable detected, so waiting " & gWAIT503 & " milliseconds to resubmit.")
                        wait(gWAIT503)
                    End If
                    Logtofile(sProcedure, "Retrying active request after waiting...")
                    oGetDataWebResponse = TryCast(oDSWSGetDataRequest.GetResponse(), HttpWebResponse)
                Catch oEXResubmit As WebException
                    oGetDataWebResponse = TryCast(oEXResubmit.Response, HttpWebResponse)
                End Try
            Else
                oGetDataWebResponse = TryCast(oEX.Response, HttpWebResponse)
            End If
        End Try
        ' Unlike the static path, a missing response is reported through gErrorDetail and a False
        ' result rather than an alert.
        If oGetDataWebResponse Is Nothing Then
            gErrorDetail = "Unable to connect to Datastream. Please check your network connectivity to " & gProtocol & gSERVERADDRESS
            Return False
        End If
        'processing XML monitoring - use this doc for processing into the info array
        Dim oTimeSeriesDataResponse As New XmlDocument
        Logtofile(sProcedure, "Process POST response")
        ' Using disposes the response stream even when the parse failure returns early from inside
        ' the block.
        Using oGDStream As Stream = oGetDataWebResponse.GetResponseStream()
            Dim oStreamRead As New StreamReader(oGDStream)
            Dim sReadStreamResponse As String = oStreamRead.ReadToEnd()
            Logtofile(sProcedure, "POST response stream read complete")
            oStreamRead.Close()
            oGetDataWebResponse.Close()
            'necessary to ensure stream releases data
            oGDStream.Flush()

            'load the XML doc returned by the REST call
            Try
                oTimeSeriesDataResponse.LoadXml(sReadStreamResponse)
            Catch oEX As Exception
                Logtofile(sProcedure, "Time Series POST response XML Load failure: " & oEX.Message)
                alertUser("Time Series POST response XML Load failure: " & vbCr & oEX.Message & vbCr & vbCr & "Please enable and check your log file for more detail.")
                Logtofile(sProcedure, "Time Series POST response XML failing XML:" & vbCr & sReadStreamResponse)
                Logtofile(sProcedure, "Exit")
                gErrorDetail = "Failure loading returned Time Series POST XML"
                Return False
            End Try
        End Using
        Logtofile(sProcedure, "POST response XML document loaded")
        ' A DSFault root means the request was rejected: the message is shown and logged, False is
        ' returned, and gTimeSeriesInfoArray is left as it was.
        If oTimeSeriesDataResponse.ChildNodes(0).Name = "DSFault" Then
            ' The request contained a client error with the submitted mnemonic
            Logtofile(sProcedure, "Fault encountered: " & oTimeSeriesDataResponse.SelectSingleNode("//*[local-name()='Message']").InnerText)
            alertUser(oTimeSeriesDataResponse.SelectSingleNode("//*[local-name()='Message']").InnerText)
            Logtofile(sProcedure, "Data Fault Trapped:....")
            Logtofile(sProcedure, "Error: " & oTimeSeriesDataResponse.SelectSingleNode("//*[local-name()='Message']").InnerText)
            Logtofile(sProcedure, "Exit")
            Return False
        End If
        Return InterpretTimeSeriesDataResponse(oTimeSeriesDataResponse.SelectSingleNode("//*[local-name()='DataResponse']"))
    End Function

    'Create the TimeSeries Datarequest node for POST REST call
    Private Sub CreateTimeSeriesDataRequest(ByRef DataRequestNode As XmlNode)
        Dim sProcedure As String = "Create Time Series Request"
        Logtofile(sProcedure, "Entry")
        'Add instrument value
        DataRequestNode.SelectSingleNode("./*[local-name()='Instrument']/*[local-name()='Value']").InnerText = gStaticSeries.ToUpper
        Logtofile(sProcedure, "Request Series: " & gStaticSeries.ToUpper)
        'insert value nodes
        Dim nDataTypes As XmlNode = DataRequestNode.SelectSingleNode("./*[local-name()='DataTypes']")
        'Immediately after there's a DSDataType Node which is the insertion point
        Dim nDSDataType As XmlNode = nDataTypes.SelectSingleNode("./*[local-name()='DSDataType']")
        'Remove List Placeholder
        nDataTypes.RemoveChild(nDSDataType)
        Dim vData As XmlNode
        Dim vDataType As Object
        'Check separator
        Dim sSeparator As String = ","
        ' The same separator rule as the static request: one semicolon anywhere makes ";" the
        ' separator for the whole expression list.
        If InStr(gTimeSeriesExpressions, ";") > 0 Then sSeparator = ";"
        Logtofile(sProcedure, "Expression split character detected: " & sSeparator)
        For Each vDataType In Split(gTimeSeriesExpressions, sSeparator)
            vData = nDSDataType.CloneNode(True)
            vData.SelectSingleNode("./*[local-name()='Value']").InnerText = CStr(vDataType).ToUpper()
            Logtofile(sProcedure, "Request Datatype: " & CStr(vDataType).ToUpper())
            nDataTypes.AppendChild(vData)
        Next
        'Set Date Properties
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='Kind']").InnerText = "TimeSeries"
        'pass the start dates
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='Start']").InnerText = gTimeSeriesDataRange(1)
        ' The start date above came from index 1; the end date comes from index 2 and the
        ' upper-cased frequency from index 0, so gTimeSeriesDataRange must have all three
        ' elements.
        Logtofile(sProcedure, "Request StartDate: " & gTimeSeriesDataRange(1))
        'pass the end  dates
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='End']").InnerText = gTimeSeriesDataRange(2)
        Logtofile(sProcedure, "Request EndDate: " & gTimeSeriesDataRange(2))
        'insert the frequency
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='Frequency']").InnerText = gTimeSeriesDataRange(0).ToUpper()
        Logtofile(sProcedure, "Request Frequency: " & gTimeSeriesDataRange(0))

        'Variable KVP property setting for series and datatype
        'Create KVP parent Node 
        Dim oKVPDocument As New XmlDocument
        ' Template for a key/value property whose Value is nil; both loops below clone it and set
        ' only the Key.
        oKVPDocument.LoadXml("<DSStringObjectKVPair xmlns='http://dsws.datastream.com/client/V1/' xmlns:i='http://www.w3.org/2001/XMLSchema-instance'><Key/><Value i:nil='true'/></DSStringObjectKVPair>")

        'set instrument properties if present
        If Len(gTimeSeriesProperties) > 0 Then
            Logtofile(sProcedure, "Extracting properties from string: " & gTimeSeriesProperties)
            Dim nInstrument As XmlNode = DataRequestNode.SelectSingleNode("./*[local-name()='Instrument']/*[local-name()='Properties']")
            ' The nil marker is removed because the element is about to receive child properties.
            nInstrument.Attributes.RemoveNamedItem("nil", "http://www.w3.org/2001/XMLSchema-instance")
            'loop through the properties
            Dim nKVPProperty As XmlNode
            Dim vData2 As Object
            For Each vData2 In Split(gTimeSeriesProperties, ",")
                nKVPProperty = oKVPDocument.ChildNodes(0).CloneNode(True)
                nKVPProperty.SelectSingleNode("./*[local-name()='Key']").InnerText = CStr(vData2)
                'insert it at the parent instrument properties level
                'go back up to parent and add the property. Namespace carried over from source document.
                nInstrument.AppendChild(nInstrument.OwnerDocument.ImportNode(nKVPProperty, True))
            Next
        End If

        'insert the ReturnName level set as KVP in the datatype level
        Logtofile(sProcedure, "Inserting Datatype ReturnName property")

        ' SelectSingleNode finds only the first DSDataType, so ReturnName is added to the first
        ' expression's properties alone.
        Dim nDatatype As XmlNode = DataRequestNode.SelectSingleNode("./*[local-name()='DataTypes']/*[local-name()='DSDataType']/*[local-name()='Properties']")
        nDatatype.Attributes.RemoveNamedItem("nil", "http://www.w3.org/2001/XMLSchema-instance")
        Dim nKVPReturnNameProperty As XmlNode = oKVPDocument.ChildNodes(0).CloneNode(True)
        nKVPReturnNameProperty.SelectSingleNode("./*[local-name()='Key']").InnerText = "ReturnName"
        nDatatype.AppendChild(nDatatype.OwnerDocument.ImportNode(nKVPReturnNameProperty, True))

        Logtofile(sProcedure, "Exit")
    End Sub

    'Interpret the response and populate the gTimeSeriesInfoArray 
    Private Function InterpretTimeSeriesDataResponse(DataResponseNode As XmlNode) As Boolean
        Dim sProcedure As String = "Interpret Time Series Data Response"
        Logtofile(sProcedure, "Entry")

        Dim nlValueNodes As XmlNodeList
        Dim nlSymbolNodes As XmlNodeList
        Dim nlDateNodes As XmlNodeList
        Dim nSymbolNode As XmlNode
        Dim sDataType As String
        Dim nvCurrency As String
        Dim strSymbol As String
        Dim vType As String
        Dim vData() As Object = {}
        Dim vValue As String = ""
        Dim oSymbolValueNode As XmlNode
        Dim nlSymbolValueNodes As XmlNodeList
        Dim nAdditionalResponses As XmlNodeList
        Dim oSymbolValues As XmlNode

        '*** BEGIN - Deal with AdditionalResponses for returning the request frequency values. These are stored as global variables ***
        nAdditionalResponses = DataResponseNode.SelectNodes("./*[local-name()='AdditionalResponses']/*[local-name()='DSStringObjectKVPair']")
        ' Each AdditionalResponses pair is scanned for a child whose text is "frequency"; the
        ' sibling that follows holds the returned frequency.
        For nAdditionalResponsesLoop As Integer = 1 To nAdditionalResponses.Count
            oSymbolValues = nAdditionalResponses(nAdditionalResponsesLoop - 1)
            If oSymbolValues.ChildNodes.Count > 0 Then
                For iResponseForRequestedFrequency As Integer = 0 To oSymbolValues.ChildNodes.Count - 1
                    If oSymbolValues.ChildNodes(iResponseForRequestedFrequency).InnerText.ToLower() = "frequency" Then
                        ' Both IIf branches yield the same upper-cased text whenever they are
                        ' equal, so gTimeSeriesReturnFrequency always ends up as the returned
                        ' frequency in upper case.
                        gTimeSeriesReturnFrequency = IIf(gTimeSeriesDataRange(0).ToUpper = oSymbolValues.ChildNodes(iResponseForRequestedFrequency + 1).InnerText.ToUpper, gTimeSeriesDataRange(0).ToUpper, oSymbolValues.ChildNodes(iResponseForRequestedFrequency + 1).InnerText.ToUpper)
                        Exit For
                    End If
                Next iResponseForRequestedFrequency
            End If
        Next nAdditionalResponsesLoop
        '*** END - Deal with AdditionalResponses for returning the request frequency values ***

        'reinitialise gTimeSeriesDescription and gReturnDataAsAlpha
        gTimeSeriesDescription = ""
        ' Reset on every call so a description or alpha flag from an earlier series cannot carry
        ' over.
        gReturnDataAsAlpha = False

        'Populate the Time Series Description
        Dim nlSymbolValuesNodes As XmlNodeList
        ' The description is the upper-cased name from the first symbol name pair. The datatype
        ' name from the first datatype pair is appended below after " - ", for example "SERIES
        ' NAME - PRICE".
        nlSymbolValuesNodes = DataResponseNode.SelectNodes("./*[local-name()='SymbolNames']/*[local-name()='DSStringKVPair']")
        If nlSymbolValuesNodes.Count > 0 Then
            oSymbolValueNode = nlSymbolValuesNodes(0)
            If oSymbolValueNode.ChildNodes.Count = 2 Then
                gTimeSeriesDescription = oSymbolValueNode.ChildNodes(1).InnerText.ToUpper()
                Logtofile(sProcedure, "Extracted Time Series Description: " & gTimeSeriesDescription)
            End If
        End If

        'Append the datatype name to the Time Series Description
        Dim nlDataTypeValuesNodes As XmlNodeList
        nlDataTypeValuesNodes = DataResponseNode.SelectNodes("./*[local-name()='DataTypeNames']/*[local-name()='DSStringKVPair']")
        If nlDataTypeValuesNodes.Count > 0 Then
            oSymbolValueNode = nlDataTypeValuesNodes(0)
            If oSymbolValueNode.ChildNodes.Count = 2 Then
                gTimeSeriesDescription = gTimeSeriesDescription & " - " & oSymbolValueNode.ChildNodes(1).InnerText.ToUpper()
                Logtofile(sProcedure, "Extracted Time Series Description updated: " & gTimeSeriesDescription)
            End If
        End If

        'We expect a single element containing dates then datasets for each DataType
        'Get the date nodelist
        nlDateNodes = DataResponseNode.SelectSingleNode("./*[local-name()='Dates']").ChildNodes
        'Get nodelist containing datatypes
        nlValueNodes = DataResponseNode.SelectNodes("./*[local-name()='DataTypeValues']/*[local-name()='DSDataTypeResponseValue']")
        If nlDateNodes.Count > 0 Then
            ' Dimensioned to Count rows plus one; only the first Count rows receive dates, and the
            ' extra row keeps Nothing in column 0.
            ReDim gTimeSeriesInfoArray(nlDateNodes.Count, 1)
            'Parse the new DSWS date format 2015-08-14T00:00:00Z so changing to 2015-08-14
            Dim vDataDate(nlDateNodes.Count - 1) As Object
            Dim newDataDate As String
            Dim dParsed As Date
            'iterate the dates
            For lDate As Integer = 1 To nlDateNodes.Count
                newDataDate = nlDateNodes(lDate - 1).InnerText
                ' Fixed positions take characters 1 to 4, 6 to 7 and 9 to 10, so an ISO timestamp
                ' is reduced to yyyy-MM-dd whatever its time part.
                vDataDate(lDate - 1) = Mid(newDataDate, 1, 4) & "-" & Mid(newDataDate, 6, 2) & "-" & Mid(newDataDate, 9, 2)
            Next
            'populate 1st dimension of array
            For newlcount As Integer = 0 To UBound(vDataDate)
                gTimeSeriesInfoArray(newlcount, 0) = vDataDate(newlcount)
            Next

            'iterate over the instruments for each datatype
            For lData As Integer = 1 To nlValueNodes.Count
                Dim oDataTypeNode As XmlNode = nlValueNodes(lData - 1)
                sDataType = oDataTypeNode.SelectSingleNode("./*[local-name()='DataType']").InnerText
                'Get Instruments associated with Datatype
                nlSymbolNodes = oDataTypeNode.SelectSingleNode("./*[local-name()='SymbolValues']").ChildNodes
                For nSymbols As Integer = 1 To nlSymbolNodes.Count
                    'Interpret each node - a reference for the outer and inner nodelists is necessary to store data in the result array
                    nSymbolNode = nlSymbolNodes(nSymbols - 1)
                    strSymbol = nSymbolNode.SelectSingleNode("./*[local-name()='Symbol']").InnerText
                    nvCurrency = nSymbolNode.SelectSingleNode("./*[local-name()='Currency']").InnerText
                    vType = nSymbolNode.SelectSingleNode("./*[local-name()='Type']").InnerText
                    Logtofile(sProcedure, "DataType: " & sDataType & " Symbol: " & strSymbol & " Currncy: " & nvCurrency & " Value Type: " & vType)
                    ' Object or date arrays switch the series to alpha mode, so values are kept as
                    ' text and dates are rewritten in current-culture format.
                    If vType = "ObjectArray" Or vType = "DateTimeArray" Then
                        gReturnDataAsAlpha = True
                        Logtofile(sProcedure, $"Alpha value type detected. Returned date strings will be converted to current culture: {System.Globalization.CultureInfo.CurrentCulture}")
                    End If
                    nlSymbolValueNodes = nSymbolNode.SelectSingleNode("./*[local-name()='Value']").ChildNodes
                    ' vData is dimensioned afresh for each symbol, so after the loops it holds
                    ' only the last symbol processed, with one slot more than there are values.
                    ReDim vData(nlSymbolValueNodes.Count)
                    'iterate values
                    For lSymbolValues As Integer = 1 To nlSymbolValueNodes.Count
                        vValue = nlSymbolValueNodes(lSymbolValues - 1).InnerText
                        ' Numeric arrays are converted with Val, as in the static path; "NaN"
                        ' stays as text.
                        If (vType = "DoubleArray") And vValue <> "NaN" Then
                            vData(lSymbolValues - 1) = Val(vValue)
                        Else
                            ' Convert returned date strings to current culture.
                            If gReturnDataAsAlpha Then
                                ' Empty alpha values are replaced with gDefaultNAString, "#N/A" by
                                ' default.
                                If vValue = "" Then
                                    vValue = gDefaultNAString
                                ElseIf Date.TryParseExact(vValue, "yyyy-MM-ddThh:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dParsed) OrElse Date.TryParseExact(vValue, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dParsed) Then
                                    ' dParsed.Date is assigned to a String, so the date is written
                                    ' back as a current-culture date string without its time.
                                    vValue = dParsed.Date
                                End If
                            End If
                            vData(lSymbolValues - 1) = vValue
                        End If
                    Next
                Next
            Next
            ' Copies the last symbol's values into column 1, row for row with the dates in column
            ' 0.
            For INFOARRAYLOOP As Integer = 0 To UBound(vData)
                gTimeSeriesInfoArray(INFOARRAYLOOP, 1) = vData(INFOARRAYLOOP)
            Next
        Else
            ' Without dates, only the first symbol of the first datatype is examined, and its
            ' first value is taken as the message.
            Logtofile(sProcedure, "No Date Nodes found - checking for an error")
            nlSymbolNodes = nlValueNodes(0).SelectSingleNode("./*[local-name()='SymbolValues']").ChildNodes
            nSymbolNode = nlSymbolNodes(0)
            strSymbol = nSymbolNode.SelectSingleNode("./*[local-name()='Symbol']").InnerText
            vType = nSymbolNode.SelectSingleNode("./*[local-name()='Type']").InnerText
            nlSymbolValueNodes = nSymbolNode.SelectSingleNode("./*[local-name()='Value']").ChildNodes
            If vType.ToLower = "error" Then
                vValue = nlSymbolValueNodes(0).InnerText
                ' A no-data message matching any of the three texts is not treated as a failure: a
                ' placeholder array sized to the requested range is built instead.
                If InStr(vValue.ToLower, gNODATA.ToLower) > 0 Or InStr(vValue.ToLower, gNOECONOMICDATA.ToLower) > 0 Or InStr(vValue.ToLower, gNODATATORETURN.ToLower) > 0 Then
                    Logtofile(sProcedure, "No Data Available detected")
                    Dim iLoop As Integer
                    Dim iObservations As Long

                    'Calculate the adjusted number of observations with set intervals
                    'First get the interval
                    Dim Interval As DateInterval
                    ' Maps the requested frequency letter to a DateDiff interval for counting the
                    ' observations in the range.
                    Select Case gTimeSeriesDataRange(0).ToUpper()
                        Case "D" : Interval = DateInterval.Day
                        Case "W" : Interval = DateInterval.WeekOfYear
                        Case "M" : Interval = DateInterval.Month
                        Case "Q" : Interval = DateInterval.Quarter
                        Case "Y" : Interval = DateInterval.Year
                    End Select
                    ' DateDiff counts interval boundaries between start and end. For example,
                    ' monthly ends three months apart give 3, and the padding below adds 1 to
                    ' include both ends, giving 4 rows.
                    iObservations = DateDiff(Interval, DateValue(gTimeSeriesDataRange(1)), DateValue(gTimeSeriesDataRange(2)))

                    'Pad the observations for edge cases in weekly or business data
                    If gTimeSeriesDataRange(0).ToUpper() = "W" Then
                        ' For weekly data the extra observation is added only when the start or
                        ' end date falls on a Saturday or Sunday.
                        If DateValue(gTimeSeriesDataRange(1)).DayOfWeek = DayOfWeek.Saturday Or DateValue(gTimeSeriesDataRange(1)).DayOfWeek = DayOfWeek.Sunday Or DateValue(gTimeSeriesDataRange(2)).DayOfWeek = DayOfWeek.Saturday Or DateValue(gTimeSeriesDataRange(2)).DayOfWeek = DayOfWeek.Sunday Then
                            iObservations += 1
                        End If
                    Else
                        iObservations += 1
                    End If
                    If gTimeSeriesDataRange(0).ToUpper() = "D" Then
                        ' Daily data ignores the DateDiff count and uses the weekday count from
                        ' Work_Days, which includes both ends.
                        iObservations = Work_Days(gTimeSeriesDataRange(1), gTimeSeriesDataRange(2))
                    End If
                    Logtofile(sProcedure, "Number of calculated observations: " & iObservations.ToString & " at frequency: " & gTimeSeriesDataRange(0).ToUpper)
                    ' Dimensioned to iObservations plus one rows; the loop fills the first
                    ' iObservations rows and leaves the last empty.
                    ReDim gTimeSeriesInfoArray(iObservations, 1)
                    For iLoop = 1 To iObservations
                        ' The first row's date column reads "NO DATA AVAILABLE", the others hold
                        ' their 1-based position number, and every value is gDefaultNAString.
                        gTimeSeriesInfoArray(iLoop - 1, 0) = IIf(iLoop = 1, gNODATA, iLoop)
                        gTimeSeriesInfoArray(iLoop - 1, 1) = gDefaultNAString
                    Next iLoop
                    alertUser("The series " & strSymbol & " returned no data from BrabeLor: " & vbCr & vValue)
                    Logtofile(sProcedure, "Returning a null array of " & iObservations & " values.")
                    ' Returns True because the caller receives a complete placeholder array rather
                    ' than an error.
                    Return True
                Else
                    Logtofile(sProcedure, "Data retrieval error raised: " & vValue)
                    ' set gErrorDetail so the error can be reported back to the Caller
                    gErrorDetail = vValue
                    alertUser("The series " & strSymbol & " returned an error from BrabeLor: " & vbCr & vValue)
                End If
            Else
                ' set gErrorDetail so the error can be reported back to the Caller
                gErrorDetail = vValue
                alertUser("The requested series " & strSymbol & " returned the following message from BrabeLor: " & vbCr & vValue)
                Logtofile(sProcedure, "Unexpected data retreival message trapped: " & vValue)
            End If
            ' On any other message the array is emptied to zero rows before returning False, so no
            ' stale series data survives.
            ReDim gTimeSeriesInfoArray(-1, -1)
            Return False
        End If

        Logtofile(sProcedure, "Time Series Response Data....")
        Logtofile(sProcedure, IIf(gDEBUGNODATA, "[DATA RESPONSE SUPRESSED BY DEBUGNODATA]", DataResponseNode.OuterXml))

        Logtofile(sProcedure, "Exit")

        Return True
    End Function

    'map the BrabeLor DTYPE to a string value dataype of category
    Private Function ExpandType(sTYPE As String) As String
        Select Case sTYPE
            Case "ABS"
                Return "Asset Backed Security"
            Case "ADR"
                Return "American Depository Receipt"
            Case "BD"
                Return "Bond"
            Case "BDIND"
                Return "Bond Index"
            Case "BWT"
                Return "Bond Warrant"
            Case "CF"
                Return "Closed End Fund"
            Case "CMD"
                Return "Commodity"
            Case "CON"
                Return "Constant"
            Case "CPRF"
                Return "Convertible Preference Shares"
            Case "CV"
                Return "Bond Convertible"
            Case "EC"
                Return "Economic Series"
            Case "EQ"
                Return "Equity"
            Case "EQIND"
                Return "Equity Index"
            Case "ES"
                Return "US Indices"
            Case "ET"
                Return "Exchange Traded Funds" '(Equity ETFs only)
            Case "ETC"
                Return "Exchange Traded Commodity"
            Case "ETN"
                Return "Exchange Traded Note"
            Case "EWT"
                Return "Equity Warrant"
            Case "EX"
                Return "Exchange Rate"
            Case "FT"
                Return "Future"
            Case "FUN"
                Return "Function"
            Case "GDR"
                Return "Global Depositary Receipt"
            Case "GSH"
                Return "German Equity Warrant"
            Case "INT"
                Return "Interest Rate"
            Case "INVT"
                Return "Investment Trust"
            Case "JDC"
                Return "Japanese - Data Channel"
            Case "KDC"
                Return "Korean - Data Channel"
            Case "LIST"
                Return "List"
            Case "OP"
                Return "Option"
            Case "OWT"
                Return "Other Warrant"
            Case "PREF"
                Return "Bond Preference Shares Financial"
            Case "PRFI"
                Return "Bond Preference Shares Industrial"
            Case "RTIND"
                Return "Realtime Indices"
            Case "SWAPS"
                Return "Swaps"
            Case "UC"
                Return "User Created Series"
            Case "UCIND"
                Return "User Created Indices"
            Case "UT"
                Return "Unit Trust"
            Case "WS"
                Return "Worldscope Datatype"
            Case "WT"
                Return "Warrant"
            Case Else
                Logtofile("ExpandType", "Unidentified Instrument TYPE mapping: " & sTYPE)
                Return sTYPE
        End Select
    End Function

    'Returns the number of work days between two dates
    Private Function Work_Days(ByVal BegDate As Object, ByVal EndDate As Object) As Long
        Dim NbWeek As Object
        Dim Loop_Date As Object
        Dim NbDay As Long
        Dim sProcedure As String = "Calculate Workdays"

        Logtofile(sProcedure, "Entry")

        ' Any error from here on, such as date text that DateValue cannot parse, jumps to BADAUDIT
        ' and returns 0.
        On Error GoTo BADAUDIT
        Logtofile(sProcedure, "Start Date: " & BegDate.ToString & " End Date: " & EndDate.ToString)

        'Transform date in number
        BegDate = DateValue(BegDate)
        EndDate = DateValue(EndDate)

        'Calculate the number of whole week days between the two dates
        NbWeek = DateDiff("w", BegDate, EndDate)

        'Add the whole week days to start date
        Loop_Date = DateAdd("ww", NbWeek, BegDate)

        ' Example: from a Monday to the Friday eleven days later, DateDiff "w" gives 1 whole week
        ' (5 days). The walk from the following Monday to that Friday adds 5 more, for a total of
        ' 10.
        NbDay = 0

        'Check days difference between Loop_Date and End_Date
        Do Until Loop_Date > EndDate
            'Week-end are not counted
            If Weekday(Loop_Date) <> vbSunday And Weekday(Loop_Date) <> vbSaturday Then
                NbDay = NbDay + 1
            End If
            Loop_Date = DateAdd("d", 1, Loop_Date)
        Loop

        'Work days number = (Whole week * 5) + days remaining
        Logtofile(sProcedure, "Working days calculated: " & NbWeek * 5 + NbDay)
        ' Returning here skips the handler, which is reached only through On Error.
        Return NbWeek * 5 + NbDay
BADAUDIT:
        Logtofile(sProcedure, "Error raised: " & Err.Description)
        Work_Days = 0
    End Function

    'waits a given interval
    Private Sub wait(interval As Integer)
        Dim sw As New Stopwatch

        sw.Start()
        Do While sw.ElapsedMilliseconds < interval
            Application.DoEvents()
        Loop
        sw.Stop()
    End Sub

    ''' <summary>
    ''' Adds one key/value property to a request document, taking the key and value from the text
    ''' before and after the first comma in Properties. The property goes into the root's second
    ''' child, which is the top-level Properties element in every template used here. The nil marker
    ''' is cleared from both Node and that element, and an empty Properties string adds nothing.
    ''' </summary>
    Friend Sub SetVersionInfo(Properties As String, Node As XmlNode)
        If Len(Properties) > 0 Then
            Dim sPropertyNodeTemplate As String = "<DSStringObjectKVPair xmlns='http://dsws.datastream.com/client/V1/' xmlns:i='http://www.w3.org/2001/XMLSchema-instance'><Key/><Value i:type='a:string' xmlns:a='http://www.w3.org/2001/XMLSchema'></Value></DSStringObjectKVPair>"
            Dim oKVPDocument As New XmlDocument
            oKVPDocument.LoadXml(sPropertyNodeTemplate)
            'now create the array of properties NAME, KEY
            Dim nKVPVersion As XmlNode
            'strip first and only parent and set to remove the nil attribute
            Node.Attributes.RemoveNamedItem("nil", "http://www.w3.org/2001/XMLSchema-instance")
            ' Only the first two comma parts are used, so a value containing a comma would be cut
            ' at that comma.
            Dim aProperty() As String = Split(Properties, ",")
            nKVPVersion = oKVPDocument.ChildNodes(0).CloneNode(True)
            nKVPVersion.SelectNodes("./*").Item(0).InnerText = aProperty(0)
            nKVPVersion.SelectNodes("./*").Item(1).InnerText = aProperty(1)
            'The namespace of the newly prepared KVP node is different to that of the target node,
            'so the KVP node is imported into the target document before it is appended as a child element.
            Dim nDestination As XmlDocument = Node.OwnerDocument
            If nKVPVersion IsNot nDestination Then
                nKVPVersion = nDestination.ImportNode(nKVPVersion, True)
            End If
            ' The target is found by position: the document's first child, the root element when
            ' no XML declaration precedes it, and that root's second child.
            Node.OwnerDocument.ChildNodes(0).ChildNodes(1).Attributes.RemoveNamedItem("nil", "http://www.w3.org/2001/XMLSchema-instance")
            Node.OwnerDocument.ChildNodes(0).ChildNodes(1).AppendChild(nKVPVersion)
        End If
    End Sub
End Module
