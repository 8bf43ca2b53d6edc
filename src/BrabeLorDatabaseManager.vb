' Implements the EViewsEdx database manager that the host application creates through COM to reach
' an online data service read-only. GetAttributes checks the host's name, version and build parsed
' by ParseClientInfo, then installs a process-wide web proxy through SetProxyServer and returns
' the attribute string describing the database. OpenDb then hands out BrabeLorDatabase objects
' that keep a reference back to this manager. Preferences travel as one semicolon-separated
' name:value string: ConfigurePreferences builds it from a dialog and the shared globals, and
' SetPreferences parses it back into those same globals, which the series picker form also reads.
' gProtocol is derived from gSSL only inside GetAttributes, so the SSL setting in force at that
' call decides the URL scheme.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports EViewsEdx


''' <summary>
''' ClassInterfaceType.None exposes no generated class interface, so COM clients reach this object
''' only through IDatabaseManager, and the fixed Guid keeps its registration stable.
''' </summary>
<ComVisible(True)>
<Guid("18280368-C2BC-4FA5-8F84-B2D9CB17FCF6")>
<ClassInterface(ClassInterfaceType.None)>
Public Class BrabeLorDatabaseManager
    Implements IDatabaseManager

    ''' <summary>
    ''' Used as the reset value for gSERVERADDRESS in SetPreferences and compared against it in
    ''' lower case in ConfigurePreferences, so the server address is written to the preferences
    ''' string only when it differs from this default.
    ''' </summary>
    Dim defaultServerUrl As String = "product.datastream.com"

    ''' <summary>
    ''' Left empty, so search patterns reach the search unchanged.
    ''' </summary>
    Public Sub AdjustSearchNamePattern(ByRef objectIdPattern As String) Implements IDatabaseManager.AdjustSearchNamePattern
    End Sub

    Public Sub Close() Implements IDatabaseManager.Close
        ' Forces a collection so objects released by the host are finalized now rather than later.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' The server, username and password arguments are ignored; everything comes from the dialog
    ''' and the shared globals. On OK, prefs gets the same name:value layout that SetPreferences
    ''' parses, e.g. debug on, default address and NA string, SSL on gives
    ''' "debug:on;seriescategory:X;ssl:on".
    ''' </summary>
    Public Function ConfigurePreferences(server As String, username As String, password As String, ByRef prefs As String) As Boolean Implements IDatabaseManager.ConfigurePreferences
        Dim bRet As Boolean

        Dim frmO As DatastreamPreferences = New DatastreamPreferences
        Dim sFunctionName As String = "ConfigurePreferences"
        LogToFile(sFunctionName, "Entry")

        ' The current category is reset to the default before the dialog opens, and set again from
        ' the chosen value after OK, so gCategoryCode always matches gCategory.
        gCategory = gDefaultSeriesCategory
        gCategoryCode = gSeriesCategory(gCategory)
        If frmO.ShowDialog = Windows.Forms.DialogResult.OK Then
            gDefaultSeriesCategory = frmO.cmbCategory.Text
            gCategory = gDefaultSeriesCategory
            gCategoryCode = gSeriesCategory(gCategory)

            prefs = "seriescategory:" & Trim(gDefaultSeriesCategory)

            If gSilent Then prefs = prefs & ";silent:on"
            If gUseHttp10 Then prefs = prefs & ";usehttp10:on"
            If gSSL Then prefs = prefs & ";ssl:on" Else prefs = prefs & ";ssl:off"

            ' Debug flags go at the front. debugnodata already turns debug on in SetPreferences,
            ' so when it is set the separate debug:on term is left out.
            If gDEBUGNODATA Then prefs = "debugnodata:on;" & prefs
            If gDEBUG Then prefs = IIf(gDEBUGNODATA = True, prefs, "debug:on;" & prefs)

            If gSERVERADDRESS.ToLower <> defaultServerUrl Then prefs = prefs & ";serveraddress:" & gSERVERADDRESS
            If gDefaultNAString.ToLower <> "#n/a" Then prefs = prefs & ";NAString:" & gDefaultNAString
            ' Redirect titles are joined with "|", the separator SetPreferences splits on, because
            ' ";" already divides preferences.
            If gRedirects IsNot Nothing Then prefs = prefs & ";redirect:" & Join(gRedirects, "|")

            ' A single Replace turns ";;;" into ";;", so the loop repeats until no doubled
            ' separator is left.
            While InStr(prefs, ";;") > 0
                LogToFile(sFunctionName, "Removing null preferences: " & prefs)
                prefs = prefs.Replace(";;", ";")
            End While
            LogToFile(sFunctionName, "Exit and Store Preferences: " & prefs)
            bRet = True
        Else
            LogToFile(sFunctionName, "Exit return=false")
            bRet = False
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Copy, delete, rename and name proposal all return False without acting, matching the
    ''' nocreate and readonly attributes advertised by GetAttributes.
    ''' </summary>
    Public Function CopyDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String, overwrite As Boolean) As Boolean Implements IDatabaseManager.CopyDb
        Return False
    End Function

    Public Function DeleteDb(databaseId As String, server As String, username As String, password As String) As Boolean Implements IDatabaseManager.DeleteDb
        Return False
    End Function

#Region " GetAttributes "
    Public Function GetAttributes(clientInfo As String) As Object Implements IDatabaseManager.GetAttributes
        Dim appName As String = Nothing
        Dim appVersion As Double
        Dim buildDate As DateTime
        Dim opts As Hashtable = Nothing
        Dim sFunctionName As String = "GetAttributes"
        Dim sErrorMessage As String = ""
        LogToFile(sFunctionName, "Entry")
        ' opts is filled with the parenthesized host options and is handed to SetProxyServer
        ' below.
        ParseClientInfo(appName, appVersion, buildDate, opts, clientInfo)
        ' Or evaluates both sides, so a host that is not recognized and a version below 8 both end
        ' here. The COMException carries a fixed HRESULT that the host receives as the failure.
        If appName <> "EViews" Or appVersion < 8 Then
            sErrorMessage = "The BrabeLor Extension requires version 8.1 of EViews or higher."
            alertUser(sErrorMessage)
            LogToFile(sFunctionName, sErrorMessage)
            Throw New COMException((vbCr & vbCr & "Unable to initialize the BrabeLor Extension"), -2147219389)
        ElseIf buildDate < CDate("2014-09-15") Then
            sErrorMessage = "The BrabeLor Extension requires a newer build of EViews. " & vbCr & "Please use Help/EViews Update from your EViews menus to update to the latest build."
            alertUser(sErrorMessage)
            LogToFile(sFunctionName, sErrorMessage)
            Throw New COMException((vbCr & vbCr & "Unable to initialize the BrabeLor Extension"), -2147219389)
        End If
        SetProxyServer(opts)
        ' gSSL at this moment fixes the scheme; a later change of the ssl preference does not
        ' alter gProtocol until GetAttributes runs again.
        gProtocol = IIf(gSSL = True, "https://", "http://")
        LogToFile(sFunctionName, "Exit")

        ' Comma-separated attributes tell the host how to present the database: login fields for
        ' user, password and server, the current server address, no creation, read-only access,
        ' and a browser-driven search on object names.
        Return "name=BrabeLor, description=Datastream Online Database, dbid=BrabeLor, type=DSEDX,login=user|pass|server|, server=" & gSERVERADDRESS & ", nocreate, readonly, search=browser, searchattr=name,dotnet=40"
    End Function
#End Region

    Public Function GetDatabaseIds(server As String, username As String, password As String) As Object Implements IDatabaseManager.GetDatabaseIds
        Return Nothing 'no db list option for datastream 
    End Function

#Region " OpenDB "
    Public Function OpenDb(databaseId As String, oc_mode As OpenCreateMode, rw_mode As ReadWriteMode, server As String, username As String, password As String) As IDatabase Implements IDatabaseManager.OpenDb
        ' Each open resets the working category to the default, so a category chosen during an
        ' earlier session is not carried into the new database object.
        gCategory = gDefaultSeriesCategory
        gCategoryCode = gSeriesCategory(gCategory)
        Return New BrabeLorDatabase(Me, databaseId, username, password, server)
    End Function
#End Region

    Public Function ProposeName(ByRef objectId As String, destFormat As DbFormat, destFreqInfo As String) As Boolean Implements IDatabaseManager.ProposeName
        Return False
    End Function

    Public Function RenameDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String) As Boolean Implements IDatabaseManager.RenameDb
        Return False
    End Function

#Region " SetPreferences "
    ''' <summary>
    ''' Parses the string built by ConfigurePreferences. Names are matched case-insensitively and
    ''' values are trimmed, and each flag is reset to its default first, so a preference missing
    ''' from the string turns that setting off. gDefaultSeriesCategory and gRedirects keep their
    ''' previous values when their preferences are absent.
    ''' </summary>
    Public Sub SetPreferences(prefs As String) Implements IDatabaseManager.SetPreferences
        gBrabeLorVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion
        Dim sFunctionName As String = "SetPreferences"
        Dim sPassedPrefs As String = prefs
        ' After collapsing repeated separators and trimming one leading and one trailing ";",
        ' Split yields no empty entries caused by extra separators.
        While InStr(prefs, ";;") > 0 : prefs = prefs.Replace(";;", ";") : End While
        If Left(prefs, 1) = ";" Then prefs = Mid(prefs, 2)
        If Right(prefs, 1) = ";" Then prefs = Left(prefs, Len(prefs) - 1)

        Dim preferences As String() = prefs.Split(";")

        'defaults
        gSilent = False
        gDEBUG = False
        gDEBUGNODATA = False
        gSERVERADDRESS = defaultServerUrl
        gDefaultNAString = "#N/A"
        gSSL = True
        gUseHttp10 = False

        'overrides
        For Each preference As String In preferences
            preference = Trim(preference)
            ' Only the first colon separates name from value, so a value such as a host with a
            ' port, "host:8080", keeps its own colon.
            Dim separator As Integer = InStr(preference, ":")

            Dim preferenceName As String, preferenceValue As String
            If separator > 0 Then
                preferenceName = Trim(Left(preference, separator - 1))
                preferenceValue = Trim(Mid(preference, separator + 1))
            Else
                preferenceName = preference
                preferenceValue = ""
            End If

            If preferenceName.ToLower = "seriescategory" Then
                gDefaultSeriesCategory = preferenceValue
            End If


            If preferenceName.ToLower = "debug" And preferenceValue.ToLower = "on" Then
                ' WriteAllText replaces any existing log file, so turning debug on starts a fresh
                ' log in the temp folder before anything is written to it.
                File.WriteAllText(System.IO.Path.Combine(System.IO.Path.GetTempPath(), gLOGFILE), Now.ToString + " [" + sFunctionName.ToUpper + "] Debug File Created." + vbCrLf)
                gDEBUG = True
                LogToFile(sFunctionName, "BrabeLor version: " & gBrabeLorVersion)
                LogToFile(sFunctionName, "Debug override detected")
            End If

            ' debugnodata also turns debug on, but the log is recreated here only if an earlier
            ' debug term has not already done so.
            If preferenceName.ToLower = "debugnodata" And preferenceValue.ToLower = "on" Then
                gDEBUGNODATA = True
                If gDEBUG = False Then
                    File.WriteAllText(System.IO.Path.Combine(System.IO.Path.GetTempPath(), gLOGFILE), Now.ToString + " [" + sFunctionName.ToUpper + "] Debug File Created." + vbCrLf)
                    gDEBUG = True
                    LogToFile(sFunctionName, "BrabeLor version: " & gBrabeLorVersion)
                End If
                LogToFile(sFunctionName, "Debug No Data override detected")
            End If

            If preferenceName.ToLower = "silent" And preferenceValue.ToLower = "on" Then
                gSilent = True
                LogToFile(sFunctionName, "Silent override detected")
            End If

            If preferenceName.ToLower = "serveraddress" Then
                gSERVERADDRESS = preferenceValue
                LogToFile(sFunctionName, "Server TLD override detected: " & preferenceValue)
            End If

            If preferenceName.ToLower = "nastring" Then
                gDefaultNAString = preferenceValue
                LogToFile(sFunctionName, "default NA string override detected: " & preferenceValue)
            End If

            If preferenceName.ToLower = "redirect" Then
                ' gREDIRECTTEXT is appended to rather than replaced, so titles from earlier calls
                ' stay in the list the picker form checks page titles against.
                gRedirects = preferenceValue.Split("|")
                LogToFile(sFunctionName, "Response redirect overrides detected: " & Join(gRedirects, "--"))
                gREDIRECTTEXT.AddRange(gRedirects.ToList)
            End If

            If preferenceName.ToLower = "usehttp10" And preferenceValue.ToLower = "on" Then
                gUseHttp10 = True
                LogToFile(sFunctionName, "Use Http 1.0 override detected")
            End If

            ' Only "on" and "off" change SSL; any other value leaves the default of True.
            If preferenceName.ToLower = "ssl" And preferenceValue.ToLower = "on" Then
                gSSL = True
                LogToFile(sFunctionName, "Use SSL override detected")
            End If
            If preferenceName.ToLower = "ssl" And preferenceValue.ToLower = "off" Then gSSL = False

        Next
        If gDEBUG Then
            LogToFile(sFunctionName, "Passed preferences: " & sPassedPrefs)
            LogToFile(sFunctionName, "Cleansed preferences: " & prefs)
            LogToFile(sFunctionName, "Current Regional Setting: " & System.Globalization.RegionInfo.CurrentRegion.EnglishName & " {" & System.Globalization.CultureInfo.CurrentCulture.Name & "}")
            LogToFile(sFunctionName, "Current Decimal Separator defined: " & System.Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator)
            LogToFile(sFunctionName, "Current Short Date pattern defined: " & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)

        End If
        LogToFile(sFunctionName, "Exit")
    End Sub
#End Region

#Region " ParseClientInfo "
    ''' <summary>
    ''' clientInfo is split on single spaces into up to three terms: application name with version,
    ''' build date, and a parenthesized option list. The option list is taken from the third term
    ''' only, so it cannot contain spaces.
    ''' </summary>
    Public Shared Sub ParseClientInfo(ByRef appName As String, ByRef appVersion As Double, ByRef buildDate As DateTime, ByRef opts As Hashtable, clientInfo As String)
        Dim terms As String() = clientInfo.Split(" ")
        Dim sFuncName As String = "ParseClientInfo"
        LogToFile(sFuncName, "Entry")
        If terms.Count() >= 1 Then
            Dim appFName As String = terms(0)
            LogToFile(sFuncName, "App Full Name: " & appFName)
            Dim i As Integer = Len(appFName)
            appVersion = -1
            ' Every suffix is tried from shortest to longest, and the last numeric one wins. For
            ' "EViews8.1" the suffixes "1", ".1" and "8.1" are numeric but "s8.1" is not, giving
            ' appName "EViews" and appVersion 8.1. Without any numeric suffix, appVersion stays -1
            ' and appName is not assigned.
            While i > 0
                Dim vStr As String = appFName.Substring(i - 1)
                If IsNumeric(vStr) Then
                    appName = Left(appFName, i - 1)
                    appVersion = CDbl(vStr)
                End If
                i = i - 1
            End While

            LogToFile(sFuncName, "App name and version: " & appName & " " & appVersion)
        Else
            appName = Nothing
            appVersion = -1
        End If

        If terms.Count() >= 2 Then
            ' CDate uses the current culture and throws if the term is not a date.
            buildDate = CDate(terms(1))
            LogToFile(sFuncName, "build date: " & buildDate)
        Else
            buildDate = DateTime.MinValue
        End If

        opts = New Hashtable()
        If terms.Count() >= 3 Then
            Dim optTerm As String = terms(2)
            ' Requires at least one character between the brackets. "(a=1,b)" yields key a with
            ' value "1" and key b with value Nothing.
            If optTerm.Length > 2 And Left(optTerm, 1) = "(" And Right(optTerm, 1) = ")" Then
                optTerm = Mid(optTerm, 2, Len(optTerm) - 2)
                Dim optList As String() = optTerm.Split(",")
                For Each tok As String In optList
                    tok = Trim(tok)
                    Dim jj As Integer = tok.IndexOf("=")
                    Dim optKey As String, optValue As String
                    If jj >= 0 Then
                        optKey = Trim(Left(tok, jj))
                        ' jj is a zero-based index while Mid is one-based, so jj + 2 starts right
                        ' after the "=".
                        optValue = Trim(Mid(tok, jj + 2))
                    Else
                        optKey = tok
                        optValue = Nothing
                    End If

                    ' Hashtable.Add throws on a repeated key, so an option name given twice fails
                    ' the parse.
                    opts.Add(optKey, optValue)
                    LogToFile(sFuncName, "other option key/value: " & optKey & "/" & IIf(optKey = "proxypwd", "***", optValue))
                Next
            End If
        End If
        LogToFile(sFuncName, "Exit")
    End Sub
    ''' <summary>
    ''' Returns True once a proxy is installed and False when opts has no proxyserver value. An
    ''' option given without "=" is stored as Nothing and so counts as absent here.
    ''' </summary>
    Public Function SetProxyServer(ByRef opts As Hashtable)
        Dim sFuncName As String = "SetProxyServer"
        LogToFile(sFuncName, "Entry")

        If opts.Item("proxyserver") IsNot Nothing Then
            Dim proxyuser As String = CStr(opts.Item("proxyuser"))
            Dim proxypwd As String = CStr(opts.Item("proxypwd"))
            Dim proxysslprotocol As String
            Dim proxysslport As Integer
            Dim proxysslserver As String

            If opts.Item("proxyserverssl") Is Nothing Then
                proxysslprotocol = "http"
                proxysslport = 80
                proxysslserver = CStr(opts.Item("proxyserver"))
                LogToFile(sFuncName, "No EViews SSL Proxy defined.")
            Else
                proxysslprotocol = "http"
                proxysslport = 443
                proxysslserver = CStr(opts.Item("proxyserverssl"))
                LogToFile(sFuncName, "EViews SSL Proxy defined.")
            End If

            If Not proxysslserver.Contains(":") Then proxysslserver = proxysslserver & ":" & proxysslport
            LogToFile(sFuncName, "Protocol: " & proxysslprotocol & " DefaultPort: " & proxysslport & " Proxyserver: " & proxysslserver)

            Dim myCrds As NetworkCredential = Nothing
            If proxyuser IsNot Nothing Then
                If Not proxyuser.Contains("\") Then ' user has not specified a domain and is planning to use basic pass through auth
                    myCrds = New NetworkCredential(proxyuser, proxypwd)
                    LogToFile(sFuncName, "User/Pwd credentials")
                Else
                    ' user has specified a domain AND is configured for integrated auth; 
                    ' we need to parse the car from the user name so that we can set the domain parameter in the credentials object
                    Dim slashcar As Integer = proxyuser.IndexOf("\"c)
                    Dim pwdDomain As String = Left(proxyuser, slashcar)
                    proxyuser = Mid(proxyuser, slashcar + 2)
                    myCrds = New NetworkCredential(proxyuser, proxypwd, pwdDomain)
                    LogToFile(sFuncName, "User/Pwd/Domain credentials")
                End If
            End If

            Dim Proxy As String = proxysslprotocol & "://" & proxysslserver & "/"

            ' supply credentials as globally available in the process setting the default HTTP handler
            If myCrds IsNot Nothing Then
                ' DefaultWebProxy is process-wide, so every later WebRequest without an explicit
                ' proxy uses this one, with local addresses not bypassed.
                System.Net.WebRequest.DefaultWebProxy = New WebProxy(Proxy, False, Nothing, myCrds)
                LogToFile(sFuncName, "Set DefaultWebProxy with EViews supplied credentials")
            Else ' no credentials were supplied within EViews; try using the user's default credentials to establish the connection
                System.Net.WebRequest.DefaultWebProxy = New WebProxy(Proxy, False, Nothing, CredentialCache.DefaultCredentials)
                LogToFile(sFuncName, "Set DefaultWebProxy with default credentials")
            End If

            LogToFile(sFuncName, "Exit:True, proxy details configured.")
            Return True
        End If

        LogToFile(sFuncName, "Exit:False, No proxy details to configure. Default HTTP Protocol defined: " & gProtocol)
        Return False
    End Function
#End Region

    '#######################################################################
    ' This function simply returns the user's default search category to EViews as a string.
    '#######################################################################

    Public Function GetSeriesCategory()
        ' Returns the category last saved by SetPreferences or by the preferences dialog, not the
        ' working gCategory.
        GetSeriesCategory = gDefaultSeriesCategory
    End Function

End Class
