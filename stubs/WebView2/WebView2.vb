' Stand-in for the WebView2 browser control (Microsoft.Web.WebView2), which needs the Edge
' WebView2 runtime that these machines lack. It holds only what sheetHelper calls. Navigate
' fetches the page over HTTP and parses it with HtmlAgilityPack; ExecuteScriptAsync answers the
' one script sheetHelper sends, document.evaluate('<xpath>', ...).singleNodeValue.textContent;,
' by evaluating the XPath on that page. Page scripts are not run.
Imports System.IO
Imports System.Net
Imports System.Xml.XPath
Imports HtmlAgilityPack
Imports Newtonsoft.Json

Namespace Core
    Public Enum CoreWebView2WebErrorStatus
        ErrorHttpInvalidServerResponse = 8
        CannotConnect = 12
    End Enum

    Public Class CoreWebView2InitializationCompletedEventArgs
        Inherits EventArgs
        Public ReadOnly Property IsSuccess As Boolean = True
        Public ReadOnly Property InitializationException As Exception
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
        Public ReadOnly Property IsSuccess As Boolean
        Public ReadOnly Property WebErrorStatus As CoreWebView2WebErrorStatus
        Friend Sub New(IsSuccess As Boolean, WebErrorStatus As CoreWebView2WebErrorStatus)
            Me.IsSuccess = IsSuccess
            Me.WebErrorStatus = WebErrorStatus
        End Sub
    End Class

    Public Class CoreWebView2
        Private ReadOnly Owner As WinForms.WebView2
        Private ReadOnly Page As New HtmlDocument()
        Friend Sub New(Owner As WinForms.WebView2)
            Me.Owner = Owner
        End Sub
        Public Sub Navigate(uri As String)
            Dim Args As New CoreWebView2NavigationCompletedEventArgs(True, Nothing)
            Try
                Using Client As New WebClient With {.Encoding = Text.Encoding.UTF8}
                    Page.LoadHtml(Client.DownloadString(uri))
                End Using
            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                Args = New CoreWebView2NavigationCompletedEventArgs(False, CoreWebView2WebErrorStatus.ErrorHttpInvalidServerResponse)
            Catch ex As Exception
                Args = New CoreWebView2NavigationCompletedEventArgs(False, CoreWebView2WebErrorStatus.CannotConnect)
            End Try
            Owner.RaiseNavigationCompleted(Args)
        End Sub
        ''' <summary>
        ''' Returns the text content of the XPath's first node JSON-encoded, or null where nothing
        ''' matches or the XPath does not parse, as the browser's failing script gives.
        ''' </summary>
        Friend Function Evaluate(Script As String) As String
            ' The XPath is the single-quoted literal after "document.evaluate("; Json.NET reads
            ' single-quoted strings and undoes their \\ and \' escapes.
            Dim Reader As New JsonTextReader(New StringReader(Script.Substring(Script.IndexOf("(") + 1)))
            Reader.Read()
            Try
                Dim Node As HtmlNode = Page.DocumentNode.SelectSingleNode(CStr(Reader.Value))
                If Node IsNot Nothing Then
                    Return JsonConvert.ToString(HtmlEntity.DeEntitize(Node.InnerText))
                End If
            Catch ex As XPathException
            End Try
            Return "null"
        End Function
    End Class
End Namespace

Namespace WinForms
    Public Class WebView2
        Public Event CoreWebView2InitializationCompleted As EventHandler(Of Core.CoreWebView2InitializationCompletedEventArgs)
        Public Event NavigationCompleted As EventHandler(Of Core.CoreWebView2NavigationCompletedEventArgs)
        ''' <summary>
        ''' Nothing until EnsureCoreWebView2Async has run.
        ''' </summary>
        Public ReadOnly Property CoreWebView2 As Core.CoreWebView2
        Public Function EnsureCoreWebView2Async() As Task
            _CoreWebView2 = New Core.CoreWebView2(Me)
            RaiseEvent CoreWebView2InitializationCompleted(Me, New Core.CoreWebView2InitializationCompletedEventArgs())
            Return Task.CompletedTask
        End Function
        Public Function ExecuteScriptAsync(script As String) As Task(Of String)
            Return Task.FromResult(CoreWebView2.Evaluate(script))
        End Function
        Friend Sub RaiseNavigationCompleted(e As Core.CoreWebView2NavigationCompletedEventArgs)
            RaiseEvent NavigationCompleted(Me, e)
        End Sub
    End Class
End Namespace
