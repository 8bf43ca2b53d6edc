''' <summary>
''' Checks reading series through the database object against the local service that Open starts. It
''' covers token storage and refresh in the token file, the login dialog's handling of bad input, a
''' dropped connection, overrides written after a tilde, empty ranges, text series and attribute
''' sets. Fetch wraps ReadObject and turns its two-column attribute array into a dictionary, while
''' values and ids come back through the ByRef arguments. Tests that open dialogs run the fetch
''' through Drive, whose steps answer each dialog as it appears, and the debug tests read the log
''' file the library writes.
''' </summary>
Public Class DatabaseTests

    ''' <summary>
    ''' The destination string is a frequency letter followed by start and end dates: M 2000-01-01
    ''' 2000-12-31 gives twelve monthly observations.
    ''' </summary>
    Private Shared Function Fetch(db As EViewsEdx.IDatabase, id As String, destFreqInfo As String, ByRef vals As Object, ByRef ids As Object) As Dictionary(Of String, Object)
        Dim attr As Object = Nothing
        db.ReadObject(id, destFreqInfo, attr, vals, ids)
        Return Attributes(attr)
    End Function

    <Fact>
    Sub FirstFetchStoresTheTokenAndTheNextReusesIt()
        Dim db = Open("silent:on")
        Dim vals As Object = Nothing, ids As Object = Nothing
        Fetch(db, "VOD", "D 2000-01-03 2000-01-04", vals, ids)
        ' Open deleted the token file, so its presence here shows that the first fetch obtained
        ' and stored a token.
        Dim stored As String = IO.File.ReadAllText(TokenFile)
        Assert.StartsWith("token=", stored)
        Fetch(db, "VOD", "D 2000-01-03 2000-01-04", vals, ids)
        ' An unchanged file after the second fetch shows the stored token was reused rather than
        ' requested again.
        Assert.Equal(stored, IO.File.ReadAllText(TokenFile))
    End Sub

    <Fact>
    Sub TokenWithUnderFourHoursLeftIsRefreshed()
        Dim db = Open("silent:on")
        ' The stored form is token= followed by the token, then expiry= followed by a date. An
        ' expiry three hours ahead is expected to make the next fetch get a new token.
        IO.File.WriteAllText(TokenFile, "token=OLDTOKENexpiry=" & Now.AddHours(3))
        Dim vals As Object = Nothing, ids As Object = Nothing
        Fetch(db, "VOD", "D 2000-01-03 2000-01-04", vals, ids)
        Dim stored As String = IO.File.ReadAllText(TokenFile)
        Assert.DoesNotContain("OLDTOKEN", stored)
        ' The text after expiry=, which is 7 characters long, is parsed as a date, and the new
        ' token must last more than 20 hours.
        Assert.True(CDate(stored.Substring(stored.IndexOf("expiry=") + 7)) > Now.AddHours(20))
    End Sub

    <Fact>
    Sub WrongPasswordOpensTheLoginDialogWhereEmptyPasswordIsRefusedAndCancelFails()
        ' Debug logging is on so that the refused-login messages can be read from the log
        ' afterwards.
        Dim db = Open("silent:on;debug:on", User, "wrong")
        Dim vals As Object = Nothing, ids As Object = Nothing
        Dim failure As Exception = Record.Exception(Sub() Drive(Function() Fetch(db, "VOD", "D 2000-01-03 2000-01-04", vals, ids),
            ("DSWSLogin", Sub(form)
                              ' The dialog opens with the password given to Open already filled
                              ' in.
                              Assert.Equal("wrong", Find(Of TextBox)(form, "txtDSPWD").Text)
                              ' Submitting an empty password is refused and the dialog shows
                              ' again, where the next step cancels it.
                              Find(Of TextBox)(form, "txtDSPWD").Text = ""
                              Find(Of Button)(form, "cmdLogin").PerformClick()
                          End Sub),
            ("DSWSLogin", Sub(form) Find(Of Button)(form, "cmdCancel").PerformClick())))
        ' Cancelling the login reaches the caller as a COMException, and no token file is written.
        Assert.IsType(Of COMException)(failure)
        Dim log As String = IO.File.ReadAllText(LogFile)
        ' The log keeps the service's error code for the wrong password and the message for the
        ' empty one.
        Assert.Contains("ACF01012", log)
        Assert.Contains("Please enter a password", log)
        Assert.False(IO.File.Exists(TokenFile))
    End Sub

    <Fact>
    Sub WithoutCredentialsTheLoginDialogRefusesEmptyAndUnknownIdsThenSignsIn()
        ' With an empty user and password, the first fetch opens the login dialog straight away.
        Dim db = Open("silent:on;debug:on", "", "")
        Dim vals As Object = Nothing, ids As Object = Nothing
        Dim otherStayedOpen As Boolean
        Dim attributes = Drive(Function() Fetch(db, "VOD", "D 2000-01-03 2000-01-04", vals, ids),
            ("DSWSLogin", Sub(form) Find(Of Button)(form, "cmdLogin").PerformClick()),
            ("DSWSLogin", Sub(form)
                              ' An unknown id goes to the service and is refused with an error
                              ' code, which the log records.
                              Find(Of TextBox)(form, "txtDSID").Text = "NOBODY"
                              Find(Of TextBox)(form, "txtDSPWD").Text = Password
                              Find(Of Button)(form, "cmdLogin").PerformClick()
                          End Sub),
            ("DSWSLogin", Sub(form)
                              ' The id is given with a ds: prefix, and the sign-in from this step
                              ' is expected to succeed.
                              Find(Of TextBox)(form, "txtDSID").Text = "ds:" & User
                              ' A second form takes focus before the click, and otherStayedOpen
                              ' checks that signing in does not dispose other open forms.
                              Dim other As New Form()
                              other.Show()
                              Dim deadline As Date = Now.AddSeconds(10)
                              ' Pump messages for up to 10 seconds until the new form is the
                              ' active one.
                              While Form.ActiveForm IsNot other AndAlso Now < deadline
                                  Application.DoEvents()
                              End While
                              Find(Of Button)(form, "cmdLogin").PerformClick()
                              otherStayedOpen = Not other.IsDisposed
                              other.Close()
                          End Sub))
        ' Two observations for two consecutive weekdays confirm the fetch completed after the
        ' login.
        Assert.Equal(2, attributes("obs"))
        Assert.True(otherStayedOpen)
        Dim log As String = IO.File.ReadAllText(LogFile)
        Assert.Contains("Please enter a Datastream ID", log)
        Assert.Contains("Token request failure: ACF01004", log)
        Assert.True(IO.File.Exists(TokenFile))
    End Sub

    <Fact>
    Sub DroppedConnectionIsReportedForTheTokenAndTheData()
        ' Port 0 lets the system choose a free port. The thread accepts each connection, reads
        ' once and closes it without answering, so every request fails.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim dropping As New Thread(Sub()
                                       Try
                                           ' The loop ends only when listener.Stop makes
                                           ' AcceptTcpClient throw, and the empty Catch absorbs
                                           ' that.
                                           While True
                                               Using client = listener.AcceptTcpClient()
                                                   client.GetStream().Read(New Byte(65535) {}, 0, 65536)
                                               End Using
                                           End While
                                       Catch ex As Exception
                                       End Try
                                   End Sub) With {.IsBackground = True}
        dropping.Start()
        ' This manager sets ssl:off so the library can reach the plain TCP listener.
        Dim manager As New BrabeLorDatabaseManager()
        manager.SetPreferences("silent:on;ssl:off")
        manager.GetAttributes("EViews13 2023-05-01")
        Try
            ' Removing the token file forces the first fetch to request a token and hit the
            ' dropped connection.
            IO.File.Delete(TokenFile)
            Dim db = manager.OpenDb("BrabeLor", EViewsEdx.OpenCreateMode.Open, EViewsEdx.ReadWriteMode.Read, "localhost:" & CType(listener.LocalEndpoint, IPEndPoint).Port, User, Password)
            Dim vals As Object = Nothing, ids As Object = Nothing
            ' The failed token request leads to the login dialog, which is cancelled.
            Dim failure As Exception = Record.Exception(Sub() Drive(Function() Fetch(db, "VOD", "D 2000-01-03 2000-01-04", vals, ids),
                ("DSWSLogin", Sub(form) Find(Of Button)(form, "cmdCancel").PerformClick())))
            Assert.IsType(Of COMException)(failure)
            ' A stored, unexpired token skips the token request, so the second failure comes from
            ' the data request itself.
            IO.File.WriteAllText(TokenFile, "token=STOREDexpiry=" & Now.AddHours(20))
            failure = Assert.Throws(Of COMException)(Sub() Fetch(db, "VOD", "D 2000-01-03 2000-01-04", vals, ids))
            Assert.Contains("Unable to connect to Datastream", failure.Message)
        Finally
            ' Preferences are reset so that ssl:off does not carry over to later tests.
            manager.SetPreferences("silent:on")
            manager.GetAttributes("EViews13 2023-05-01")
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Sub MonthlySeriesOverAYearGivesTwelveObservationsAndItsAttributes()
        Dim vals As Object = Nothing, ids As Object = Nothing
        ' A monthly range over 2000 gives one observation per month, each dated the first of the
        ' month: ids(0) is 2000-01-01 and ids(11) is 2000-12-01.
        Dim attributes = Fetch(Open("silent:on"), "UKCPI", "M 2000-01-01 2000-12-31", vals, ids)
        Assert.Equal(12, vals.Length)
        Assert.Equal("2000-01-01", ids(0))
        Assert.Equal("2000-12-01", ids(11))
        Assert.Equal(100.0, vals(0))
        Assert.Equal(102.3, vals(11))
        ' The dictionary from Attributes compares keys by case, so spellings such as Start_date,
        ' end and Freq must match the library's output exactly.
        Assert.Equal("2000-01-01", attributes("Start_date"))
        Assert.Equal("2000-12-01", attributes("end"))
        Assert.Equal("M", attributes("Freq"))
        Assert.Equal(12, attributes("obs"))
        Assert.Equal("UK CONSUMER PRICES INDEX 2000=100", attributes("description"))
        Assert.Equal("series", attributes("type"))
    End Sub

    <Fact>
    Sub DailySeriesGivesWeekdaysAsD5()
        Dim vals As Object = Nothing, ids As Object = Nothing
        Dim attributes = Fetch(Open("silent:on"), "VOD", "D 2000-01-06 2000-01-11", vals, ids)
        ' The range from 6 to 11 January 2000 spans a weekend. The 8th and 9th are left out,
        ' giving four weekday ids.
        Assert.Equal({"2000-01-06", "2000-01-07", "2000-01-10", "2000-01-11"}, CType(ids, Object()).Cast(Of String)())
        Assert.Equal("D5", attributes("Freq"))
    End Sub

    <Fact>
    Sub OverridesAfterTheTildeChangeFrequencyAndDates()
        Dim db = Open("silent:on")
        Dim vals As Object = Nothing, ids As Object = Nothing
        ' ~Q switches monthly to quarterly and ~:2000-12-31 ends the range early, so 2000-01-01 to
        ' 2001-12-31 gives the four quarters of 2000.
        Dim attributes = Fetch(db, "UKCPI~Q~:2000-12-31", "M 2000-01-01 2001-12-31", vals, ids)
        Assert.Equal("Q", attributes("Freq"))
        Assert.Equal({"2000-01-01", "2000-04-01", "2000-07-01", "2000-10-01"}, CType(ids, Object()).Cast(Of String)())
        ' An end override alone keeps the monthly frequency, so the last id becomes June 2000.
        Fetch(db, "UKCPI~:2000-06-30", "M 2000-01-01 2000-12-31", vals, ids)
        Assert.Equal("2000-06-01", ids(UBound(ids)))
        ' ~@ followed by a date returns the single observation at that date.
        Fetch(db, "UKCPI~@2000-03-01", "M 2000-01-01 2000-12-31", vals, ids)
        Assert.Equal({100.6}, CType(vals, Object()).Cast(Of Double)())
        ' A lower-case y is accepted, reported as Y, and gives one observation per year.
        attributes = Fetch(db, "UKCPI~y", "M 2000-01-01 2001-12-31", vals, ids)
        Assert.Equal("Y", attributes("Freq"))
        Assert.Equal({"2000-01-01", "2001-01-01"}, CType(ids, Object()).Cast(Of String)())
        ' ~BDATE moves the start back to the series' first date. The quarterly range from 2001
        ' then reports a 2000-01-01 start and six quarters up to 2001Q2.
        attributes = Fetch(db, "USGDP~BDATE", "Q 2001-01-01 2001-06-30", vals, ids)
        Assert.Equal("2000-01-01", attributes("Start_date"))
        Assert.Equal(6, attributes("obs"))
    End Sub

    <Fact>
    Sub RangeWithoutObservationsGivesThePaddedNAArray()
        Dim vals As Object = Nothing, ids As Object = Nothing
        ' NAString:NA sets the text placed in missing values.
        Dim attributes = Fetch(Open("silent:on;NAString:NA"), "UKCPI", "M 1990-01-01 1990-04-30", vals, ids)
        ' With no data, each of the four months gets NA, ids stays Nothing, and the end attribute
        ' keeps the requested end date.
        Assert.Equal({"NA", "NA", "NA", "NA"}, CType(vals, Object()).Cast(Of String)())
        Assert.Null(ids)
        Assert.Equal("1990-04-30", attributes("end"))
        Assert.Contains("NO DATA AVAILABLE", attributes("remarks"))
    End Sub

    <Fact>
    Sub UnknownSeriesRaisesTheServiceMessage()
        Dim vals As Object = Nothing, ids As Object = Nothing
        ' The service's error text is carried in the COMException message.
        Dim failure = Assert.Throws(Of COMException)(Sub() Fetch(Open("silent:on"), "NOSUCH", "M 2000-01-01 2000-12-31", vals, ids))
        Assert.Contains("INVALID CODE OR EXPRESSION ENTERED", failure.Message)
    End Sub

    <Fact>
    Sub TextSeriesComesBackAsAlpha()
        Dim vals As Object = Nothing, ids As Object = Nothing
        ' A text series gives type alpha and string values, one for each month from February to
        ' April.
        Dim attributes = Fetch(Open("silent:on"), "VODREC", "M 2000-02-01 2000-04-30", vals, ids)
        Assert.Equal("alpha", attributes("type"))
        Assert.Equal({"HOLD", "BUY", "BUY"}, CType(vals, Object()).Cast(Of String)())
    End Sub

    <Fact>
    Sub UncachedEquityAndBondGetTheirTenBasicAttributes()
        Dim db = Open("silent:on")
        Dim attr As Object = Nothing
        ' Reading vod in lower case first and then VOD checks that the earlier read under another
        ' case still leaves the full ten attributes.
        db.ReadObjectAttributes("vod", "", attr)
        db.ReadObjectAttributes("VOD", "", attr)
        Dim equity = Attributes(attr)
        Assert.Equal(10, equity.Count)
        Assert.Equal("Equity", equity("Category"))
        Assert.Equal("VODAFONE GROUP", equity("FullName"))
        ' Equity keys use Start_Date while bond keys use Start and End, and the lookups compare by
        ' case.
        Assert.Equal("2000-01-03", equity("Start_Date"))
        Assert.Equal("DAILY", equity("Periodicity"))
        Assert.Equal("D5", equity("Freq"))
        db.ReadObjectAttributes("UKT5", "", attr)
        Dim bond = Attributes(attr)
        Assert.Equal("1998-06-07", bond("Start"))
        Assert.Equal("2029-12-07", bond("End"))
        ' An expression code also gets ten attributes.
        db.ReadObjectAttributes("PCH#(UKCPI,1Y)", "", attr)
        Assert.Equal(10, Attributes(attr).Count)
        db.ReadObjectAttributes("FTSE100", "", attr)
        Assert.Equal("Equity Index", Attributes(attr)("Category"))
    End Sub

    <Fact>
    Sub EconomicsSeriesAttributesAreMergedWithTheExtendedOnes()
        Dim attr As Object = Nothing
        Open("silent:on").ReadObjectAttributes("UKCPI", "", attr)
        ' UBound on dimension 1 gives the last row index, so 17 means eighteen rows. Row 9 holds
        ' M, and the extended names run from Adjustment in row 10 to Unit in row 17.
        Assert.Equal(18, UBound(attr, 1) + 1)
        Assert.Equal("M", attr(9, 1))
        Assert.Equal("Adjustment", attr(10, 0))
        Assert.Equal("Unit", attr(17, 0))
        Assert.Equal("INDEX", attr(17, 1))
    End Sub

    <Fact>
    Sub DebugLogRecordsTheRoutinesAndDebugNoDataHidesTheValues()
        Dim vals As Object = Nothing, ids As Object = Nothing
        ' With debug on, the log holds the routine entry lines and the raw data values.
        Fetch(Open("silent:on;debug:on"), "VOD", "D 2000-01-03 2000-01-04", vals, ids)
        Dim log As String = IO.File.ReadAllText(LogFile)
        Assert.Contains("[READOBJECT] Entry", log)
        Assert.Contains("[GET TOKEN] Entry", log)
        Assert.Contains("398.5|395.25", log)
        ' debugnodata:on keeps the routine logging but replaces the data response with a marker,
        ' so the values must be absent from the log.
        Fetch(Open("silent:on;debugnodata:on"), "VOD", "D 2000-01-03 2000-01-04", vals, ids)
        log = IO.File.ReadAllText(LogFile)
        Assert.Contains("[DATA RESPONSE SUPRESSED BY DEBUGNODATA]", log)
        Assert.DoesNotContain("398.5", log)
    End Sub

End Class
