''' <summary>
''' Hides itself instead of closing once a target page loads, keeping the form instance and leaving
''' the page URL in gFragment.
''' </summary>
Public Class DatastreamSeriesPicker

    Private Sub WebViewBrowser1_DocumentTitleChanged(sender As Object, e As EventArgs)
        ' Whenever the browser loads a page based on a link
        ' a programmer can choose to make a decision with regards
        ' to the absolute path of the link and the document type being returned.
        ' In this instance, the template automatically brings the
        ' link architecture into scope and the programmer simply needs to
        ' do a string comparison against the absolute paths of the site
        ' ensuring that the link details are stored within the clicked link routine
        ' and the form then needs to be hidden.  This performs the automation desired

        ' There are distinctly different redirects observed when picking 
        ' a Series Category from an online navigation path and a Series 
        ' Category or Mnemonic from a Quick Search.
        ' Mnemonic Lists however produce a server redirect to the 
        ' "mnemoniclist.aspx" page. For this redirect therefore a title 
        ' comparison isn't suitable

        If Not WebViewBrowser1.CoreWebView2.Source.Contains(gSERVERADDRESS) Then _
                    LogToFile("Browser Control", "AbsoluteURI: " & WebViewBrowser1.CoreWebView2.Source)

        ' The title is lower-cased before lookup, so only lower-case entries in gREDIRECTTEXT can
        ' match.
        If gREDIRECTTEXT.Contains(WebViewBrowser1.CoreWebView2.DocumentTitle.ToLower) Then
            LogToFile("Browser Control", "Redirect document trapped: " & WebViewBrowser1.CoreWebView2.DocumentTitle.ToUpper)
            LogToFile("Browser Control", "Redirect trigger URL Absolutepath: " & WebViewBrowser1.CoreWebView2.Source)
            gFragment = WebViewBrowser1.CoreWebView2.Source
            Hide()
        ElseIf InStr(WebViewBrowser1.CoreWebView2.Source.ToLower, "mnemoniclist") > 0 Then
            LogToFile("Browser Control", "Mnemonic document trapped: " & WebViewBrowser1.CoreWebView2.DocumentTitle.ToUpper)
            LogToFile("Browser Control", "Mnemonic trigger URL Absolutepath: " & WebViewBrowser1.CoreWebView2.Source)
            gFragment = WebViewBrowser1.CoreWebView2.Source
            Hide()
        Else
            LogToFile("Browser Control", "document title not trapped: " & WebViewBrowser1.CoreWebView2.DocumentTitle.ToLower)
        End If
    End Sub

    ''' <summary>
    ''' Launch is not awaited, so Load returns before WebView2 is ready, and titles raised before
    ''' the handler is attached go unseen.
    ''' </summary>
    Private Sub DatastreamSeriesPicker_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Launch()

    End Sub

    Protected Async Sub Launch()

        ' WebView2 settings can be user defined, meaning that you 
        ' might need to use different WebView2 environments for accessing 
        ' multiple sites.  In this application, the WebView2 environment is 
        ' set to the settings pertinent to the program and the Eviews client
        '  being used by the end user. More information can be found here: 
        ' 
        '              https://learn.microsoft.com/en-us/microsoft-edge/webview2/
        '

        Dim preferredEnvironment As Microsoft.Web.WebView2.Core.CoreWebView2Environment =
        Await Microsoft.Web.WebView2.Core.CoreWebView2Environment.CreateAsync(Nothing, System.IO.Path.GetTempPath(), Nothing)

        ' CoreWebView2 is usable only after this completes. The environment above uses the temp
        ' folder as its user data folder, so browser profile data is kept there between runs.
        Await WebViewBrowser1.EnsureCoreWebView2Async(preferredEnvironment)
        If WebViewBrowser1.CoreWebView2 IsNot Nothing Then
            ' Appends gEDXVersion to the agent string, with a separating space only when the
            ' existing agent string is not empty.
            If String.IsNullOrEmpty(WebViewBrowser1.CoreWebView2.Settings.UserAgent) Then
                WebViewBrowser1.CoreWebView2.Settings.UserAgent = WebViewBrowser1.CoreWebView2.Settings.UserAgent & gEDXVersion
            Else
                WebViewBrowser1.CoreWebView2.Settings.UserAgent = WebViewBrowser1.CoreWebView2.Settings.UserAgent & " " & gEDXVersion
            End If
        End If
        ' Once the title of the HTML document has changed (which in this case
        ' represents the title that a user would see within the top tab of the browser), 
        ' we can then read it's contents accurately because the page has changed
        AddHandler WebViewBrowser1.CoreWebView2.DocumentTitleChanged, AddressOf WebViewBrowser1_DocumentTitleChanged

    End Sub

End Class
