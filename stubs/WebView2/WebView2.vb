' Stand-in for the WebView2 browser control (Microsoft.Web.WebView2), whose Edge runtime does not run
' under Mono. It is no browser: setting Source fetches the page with an HTTP GET that follows
' redirects, reports its final address and <title>, and lists the page's links by their text;
' choosing a link fetches its address. Navigation runs from the message loop, as with the real
' control, so a handler attached right after EnsureCoreWebView2Async sees it.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.Core

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control
        Implements ISupportInitialize

        Private ReadOnly lstLinks As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False, .Name = "lstLinks"}
        Private ReadOnly linkTargets As New List(Of Uri)
        Private filling As Boolean
        Private sourceUri As Uri
        Private core As CoreWebView2

        Public Property AllowExternalDrop As Boolean
        Public Property CreationProperties As Object
        Public Property DefaultBackgroundColor As Color
        Public Property ZoomFactor As Double = 1.0R

        Public Sub New()
            Controls.Add(lstLinks)
            AddHandler lstLinks.SelectedIndexChanged, AddressOf LinkChosen
        End Sub

        Public ReadOnly Property CoreWebView2 As CoreWebView2
            Get
                Return core
            End Get
        End Property

        ''' <summary>Before the core exists, the address waits for EnsureCoreWebView2Async.</summary>
        Public Property Source As Uri
            Get
                Return sourceUri
            End Get
            Set(value As Uri)
                sourceUri = value
                If core IsNot Nothing Then NavigateLater(value)
            End Set
        End Property

        ''' <summary>
        ''' Completes at once and ignores environment, whereas the real method starts the browser
        ''' runtime asynchronously.
        ''' </summary>
        Public Function EnsureCoreWebView2Async(Optional environment As CoreWebView2Environment = Nothing) As Task
            If core Is Nothing Then
                core = New CoreWebView2()
                If sourceUri IsNot Nothing Then NavigateLater(sourceUri)
            End If
            Return Task.FromResult(True)
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Private Sub NavigateLater(target As Uri)
            BeginInvoke(New Action(Sub() Navigate(target)))
        End Sub

        Private Sub LinkChosen(sender As Object, e As EventArgs)
            If Not filling AndAlso lstLinks.SelectedIndex >= 0 Then NavigateLater(linkTargets(lstLinks.SelectedIndex))
        End Sub

        Private Sub Navigate(target As Uri)
            Dim page As String = ""
            Dim finalUri As Uri = target
            Try
                Dim request As HttpWebRequest = CType(WebRequest.Create(target), HttpWebRequest)
                request.UserAgent = core.Settings.UserAgent
                Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                    page = reader.ReadToEnd()
                    finalUri = response.ResponseUri
                End Using
            Catch ex As WebException
                page = "<title>" & WebUtility.HtmlEncode(ex.Message) & "</title>"
                If ex.Response IsNot Nothing Then
                    Using reader As New StreamReader(ex.Response.GetResponseStream())
                        page = reader.ReadToEnd()
                    End Using
                End If
            End Try
            sourceUri = finalUri
            filling = True
            lstLinks.Items.Clear()
            linkTargets.Clear()
            For Each link As Match In Regex.Matches(page, "<a\s[^>]*href=""([^""]*)""[^>]*>(.*?)</a>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                linkTargets.Add(New Uri(finalUri, WebUtility.HtmlDecode(link.Groups(1).Value)))
                lstLinks.Items.Add(WebUtility.HtmlDecode(Regex.Replace(link.Groups(2).Value, "<[^>]*>", "")))
            Next
            filling = False
            Dim title As Match = Regex.Match(page, "<title>(.*?)</title>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            core.Navigated(finalUri.AbsoluteUri, WebUtility.HtmlDecode(title.Groups(1).Value.Trim()))
        End Sub

    End Class

End Namespace

Namespace Microsoft.Web.WebView2.Core

    Public Class CoreWebView2Environment
        ''' <summary>
        ''' Ignores all three arguments, whereas the real call locates the runtime and sets up the
        ''' user data folder.
        ''' </summary>
        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing, Optional userDataFolder As String = Nothing, Optional options As Object = Nothing) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment())
        End Function
    End Class

    Public Class CoreWebView2Settings
        ''' <summary>
        ''' Empty by default here, whereas the real setting starts as the browser's own agent
        ''' string.
        ''' </summary>
        Public Property UserAgent As String = ""
    End Class

    Public Class CoreWebView2
        Public ReadOnly Property Settings As New CoreWebView2Settings
        ''' <summary>
        ''' Source and DocumentTitle can be set from outside here; on the real class both are
        ''' read-only.
        ''' </summary>
        Public Property Source As String = "about:blank"
        Public Property DocumentTitle As String = ""
        Public Event DocumentTitleChanged As EventHandler

        Friend Sub Navigated(address As String, title As String)
            Source = address
            DocumentTitle = title
            RaiseEvent DocumentTitleChanged(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace
