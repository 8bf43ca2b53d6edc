''' <summary>
''' Checks the manager object directly: the description GetAttributes returns, its refusal of older
''' host versions, proxy options given in parentheses after the version string, and the preferences
''' dialog driven through Drive. Each test makes its own manager and sets silent:on first. Tests
''' that change the process-wide proxy or the ssl setting put them back before they end.
''' </summary>
Public Class ManagerTests

    Private Const CurrentEViews As String = "EViews13 2023-05-01"

    <Fact>
    Sub GetAttributesDescribesTheExtensionWithItsServer()
        Dim manager As New BrabeLorDatabaseManager()
        ' The server address preference appears in the description as server=.
        manager.SetPreferences("silent:on;serveraddress:data.example:9443")
        Dim description As String = manager.GetAttributes(CurrentEViews)
        Assert.StartsWith("name=BrabeLor,", description)
        Assert.Contains("server=data.example:9443,", description)
    End Sub

    <Fact>
    Sub GetAttributesRefusesOldEViewsVersionsAndBuilds()
        Dim manager As New BrabeLorDatabaseManager()
        manager.SetPreferences("silent:on")
        ' Both an older major version and an older build date raise a COMException.
        Assert.Throws(Of COMException)(Function() manager.GetAttributes("EViews7 2015-01-01"))
        Assert.Throws(Of COMException)(Function() manager.GetAttributes("EViews9 2014-09-14"))
    End Sub

    <Fact>
    Sub ProxyOptionsSetTheDefaultProxyWithAndWithoutDomain()
        Dim manager As New BrabeLorDatabaseManager()
        Dim before As IWebProxy = WebRequest.DefaultWebProxy
        manager.SetPreferences("silent:on;debug:on")
        Try
            ' Proxy options follow the version string inside parentheses as comma-separated
            ' name=value pairs.
            manager.GetAttributes(CurrentEViews & " (proxyserver=proxy.local:8080,proxyuser=anna,proxypwd=secret)")
            Dim proxy As WebProxy = WebRequest.DefaultWebProxy
            Assert.Equal(New Uri("http://proxy.local:8080/"), proxy.Address)
            Dim credentials As NetworkCredential = proxy.Credentials
            Assert.Equal("anna", credentials.UserName)
            ' A user name without a backslash gives an empty domain.
            Assert.Equal("", credentials.Domain)

            ' With no port, the proxy address gets port 80, and a user written as domain,
            ' backslash, name is split into domain and user name.
            manager.GetAttributes(CurrentEViews & " (proxyserver=proxy.local,proxyuser=CORP\anna,proxypwd=secret)")
            proxy = WebRequest.DefaultWebProxy
            Assert.Equal(New Uri("http://proxy.local:80/"), proxy.Address)
            credentials = proxy.Credentials
            Assert.Equal("anna", credentials.UserName)
            Assert.Equal("CORP", credentials.Domain)
            Assert.Equal("secret", credentials.Password)
            ' The proxy password must not reach the debug log.
            Assert.DoesNotContain("secret", IO.File.ReadAllText(LogFile))

            ' When an SSL proxy is also given, it takes precedence, with port 443 by default.
            manager.GetAttributes(CurrentEViews & " (proxyserver=proxy.local,proxyserverssl=secure.local)")
            proxy = WebRequest.DefaultWebProxy
            Assert.Equal(New Uri("http://secure.local:443/"), proxy.Address)
        Finally
            ' The default proxy is process-wide, so it is restored for later tests.
            WebRequest.DefaultWebProxy = before
        End Try
    End Sub

    <Fact>
    Sub ConfigurePreferencesReturnsTheChosenPreferencesOnOkAndFalseOnCancel()
        Dim manager As New BrabeLorDatabaseManager()
        manager.SetPreferences("silent:on;serveraddress:data.example;NAString:NA")
        Dim prefs As String = ""
        Dim accepted As Boolean = Drive(Function() manager.ConfigurePreferences("", "", "", prefs),
            ("DatastreamPreferences", Sub(form)
                                          Find(Of ComboBox)(form, "cmbCategory").SelectedItem = "Equity Indices"
                                          Find(Of Button)(form, "cmdSetPrefs").PerformClick()
                                      End Sub))
        Assert.True(accepted)
        ' The result puts seriescategory first, then silent and ssl, then the server and NA string
        ' set earlier.
        Assert.Equal("seriescategory:Equity Indices;silent:on;ssl:on;serveraddress:data.example;NAString:NA", prefs)

        Dim unchanged As String = "kept"
        ' Cancel returns False and leaves the ByRef string as it was.
        Assert.False(Drive(Function() manager.ConfigurePreferences("", "", "", unchanged),
            ("DatastreamPreferences", Sub(form) Find(Of Button)(form, "cmdCancel").PerformClick())))
        Assert.Equal("kept", unchanged)

        ' An ssl:off set beforehand is carried into the preferences returned on OK.
        manager.SetPreferences("silent:on;ssl:off")
        Drive(Function() manager.ConfigurePreferences("", "", "", prefs),
            ("DatastreamPreferences", Sub(form) Find(Of Button)(form, "cmdSetPrefs").PerformClick()))
        Assert.Contains(";ssl:off", prefs)
        ' Setting silent:on alone is expected to put ssl back on, as the first check shows ssl:on
        ' when it was not set.
        manager.SetPreferences("silent:on")
    End Sub

End Class
