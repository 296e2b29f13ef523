' Loads a web page in an off-screen WebView2 control and reads the text of one node chosen by
' XPath. The settings come from a four-line file, and the text can be checked as a number before
' it is sent with an ID to a host URL as query parameters. Main runs the steps in order: start
' browser setup, validate input, wait until the browser is ready, navigate, run the script, then
' call the host. The event handlers and Async Subs report back only through module fields, which
' Main polls with DoEvents and short sleeps. Every failure goes through CommErrMsg, which prints
' the error and ends the process with a numbered exit code.
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.Core
Imports System.Threading
Imports Microsoft.Web.WebView2.WinForms
Imports System.Net.Http

Module Module1
    ''' <summary>
    ''' The one browser instance, never placed on a form; its events are wired with AddHandler in
    ''' Main.
    ''' </summary>
    Private WithEvents WB2 As New WebView2
    ''' <summary>
    ''' Process exit codes, passed to CommErrMsg, which sets them as Environment.ExitCode.
    ''' </summary>
    Const Error_In_Init As Integer = 1
    Const Error_In_Settings As Integer = 2
    Const Error_In_Target_Connect As Integer = 3
    Const Error_In_Target_Parse As Integer = 4
    Const Error_In_Host_connect As Integer = 5

    ''' <summary>
    ''' Texts starting with " - " are appended after a file name or URL when printed.
    ''' </summary>
    Dim ShowMsg0 As String = "sheetHelper v0.1 by Bluefin Works. It's an OSS with MIT License." & vbCrLf & "Please refer to: https://code.bluefin.example/sheetHelper"
    Dim ShowMsg1 As String = "Usage:" & vbCrLf & "sheethelper.exe <Target Settings (Txt file)> <Host URL>"
    Dim ShowMsgErr0 As String = "Initialization failed."
    Dim ShowMsgErr1 As String = "Syntax incorrect."
    Dim ShowMsgErr2 As String = " - The file was not found."
    Dim ShowMsgErr3 As String = " - The file is incorrect format."
    Dim ShowMsgErr4 As String = "Abort: Failed to connect to the target URL."
    Dim ShowMsgErr5 As String = "Abort: Invalid XPath. (Get null)."
    Dim ShowMsgErr6 As String = "Abort: Invalid element data."
    Dim ShowMsgErr7 As String = "Abort: Failed to connect to the host URL."
    Dim ShowMsgErr8 As String = " - The URL is incorrect."
    Dim ShowMsgErr9 As String = "Abort: Comma cannot appear in ID in the file."
    ''' <summary>
    ''' Completion flags written by the event handlers and Async Subs and polled by Main; each wait
    ''' loop spins until its flag changes.
    ''' </summary>
    Dim Navi_Done As Boolean
    Dim Host_Connect_done As Boolean
    Dim Host_Success As Boolean
    Dim Host_Error_Str As String
    ''' <summary>
    ''' An empty string means no script result has arrived yet; ExecuteScript replaces it with the
    ''' JSON text the script returns.
    ''' </summary>
    Dim Elements_Data As String = ""
    ''' <summary>
    ''' WinForms controls such as WebView2 need a single-threaded apartment on the main thread.
    ''' </summary>
    <STAThread>
    Sub Main()
        Console.ForegroundColor = ConsoleColor.White
        Console.WriteLine("")
        Console.WriteLine(ShowMsg0)
        Console.WriteLine("")
        Console.ForegroundColor = ConsoleColor.Gray
        Console.WriteLine(ShowMsg1)
        Console.WriteLine("")
        ' Handlers are attached before EnsureCoreWebView2Async so setup completion is seen; the
        ' result is handled when Main later pumps messages in the wait loop.
        AddHandler WB2.CoreWebView2InitializationCompleted, AddressOf webView2_CoreWebView2InitializationCompleted
        AddHandler WB2.NavigationCompleted, AddressOf WebView2_NavigationCompleted
        WB2.EnsureCoreWebView2Async()
        ' Index 0 holds the program path, so a length of 3 means exactly two user arguments.
        Dim Set_args() As String = System.Environment.GetCommandLineArgs()
        If Set_args.Length <> 3 Then
            ' CommErrMsg ends the process, so code below never sees an array that is too short.
            CommErrMsg(ShowMsgErr1, "", Error_In_Init)
        End If
        If My.Computer.FileSystem.FileExists(Set_args(1)) = False Then
            CommErrMsg(Set_args(1) & ShowMsgErr2, "", Error_In_Settings)
        End If
        Dim Target_set_f_name As String = Set_args(1)
        Dim Host_URL As String = Set_args(2)
        Dim MyLine(0) As String
        Try
            ' Files shorter than 9 bytes are rejected before they are read.
            If My.Computer.FileSystem.GetFileInfo(Target_set_f_name).Length < 9 Then
                CommErrMsg(Target_set_f_name & ShowMsgErr3, "", Error_In_Settings)
            End If
            ' Removing CR makes CRLF and LF files split alike. A trailing newline adds a fifth,
            ' empty entry, so "a\nb\nc\nd\n" fails the check of four lines below.
            MyLine = Replace(My.Computer.FileSystem.ReadAllText(Target_set_f_name), Chr(13), "").Split(Chr(10))
        Catch ex As Exception
            CommErrMsg(Target_set_f_name & ShowMsgErr3, "", Error_In_Settings)
        End Try

        If MyLine.Length <> 4 OrElse Not IsThisURL(MyLine(0)) Then
            CommErrMsg(Target_set_f_name & ShowMsgErr3, "", Error_In_Settings)
        End If
        Dim Target_URL As String = MyLine(0)
        Dim Target_XPath As String = MyLine(1)
        Dim Target_Type As Integer
        ' The mode must parse as 0 (text) or 1 (numeric); Integer.TryParse allows surrounding
        ' spaces, so " 1" passes and "2" or "x" fails.
        If Integer.TryParse(MyLine(3), Target_Type) = False Then
            CommErrMsg(Target_set_f_name & ShowMsgErr3, "", Error_In_Settings)
        ElseIf Target_Type > 1 OrElse Target_Type < 0 Then
            CommErrMsg(Target_set_f_name & ShowMsgErr3, "", Error_In_Settings)
        End If
        If IsThisURL(Host_URL) = False Then
            CommErrMsg(Host_URL & Get_abbreviation_str(ShowMsgErr8), "", Error_In_Settings)
        End If
        ' The ID is trimmed and must hold no comma.
        Dim Host_ID As String = MyLine(2).Trim()
        If InStr(Host_ID, ",") > 0 Then
            CommErrMsg(Host_URL & ShowMsgErr9, "", Error_In_Settings)
        End If
        Console.ForegroundColor = ConsoleColor.Cyan
        Console.Write("< Target URL   > ")
        Console.ForegroundColor = ConsoleColor.White
        Console.WriteLine(Get_abbreviation_str(Target_URL))
        Console.ForegroundColor = ConsoleColor.Cyan
        Console.Write("< Target XPath > ")
        Console.ForegroundColor = ConsoleColor.White
        Console.WriteLine(Get_abbreviation_str(Target_XPath))
        Console.ForegroundColor = ConsoleColor.Cyan
        Console.Write("< Target Mode  > ")
        Console.ForegroundColor = ConsoleColor.White
        Select Case Target_Type
            Case 0
                Console.WriteLine("Text (0)")
            Case 1
                Console.WriteLine("Numeric (1)")
        End Select
        Console.WriteLine("")
        ' CoreWebView2 stays Nothing until setup finishes; DoEvents lets the completion handler
        ' run, and on failure that handler exits the process.
        While WB2.CoreWebView2 Is Nothing
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(5)
        End While
        Console.ForegroundColor = ConsoleColor.Yellow
        Console.WriteLine("Start loading target URL...")
        Console.WriteLine("")
        ' Navigate returns at once; NavigationCompleted sets Navi_Done, or it exits on failure.
        WB2.CoreWebView2.Navigate(Target_URL)
        While Navi_Done = False
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(5)
        End While
        Dim returnVal As Double
        Dim tryT As Integer = 1
        Dim ContentReady As Boolean = False
        ' Up to three attempts, each pumping messages for about two seconds first so scripts on
        ' the page can fill the node.
        While ContentReady = False
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("Retrieve elements content - wait 2 secs for " & tryT.ToString & "/3 trying...")
            Console.WriteLine("")
            Thread.Sleep(1000)
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(1000)
            System.Windows.Forms.Application.DoEvents()
            ' Resetting to "" lets the loop below tell when this attempt's script result has
            ' arrived.
            Elements_Data = ""
            ExecuteScript(Target_XPath)
            While Elements_Data = ""
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(5)
            End While
            ' A script result of null is taken as an XPath that matched nothing, and the program
            ' aborts at once without retrying.
            If Elements_Data = "null" Then
                CommErrMsg(ShowMsgErr5, "", Error_In_Target_Parse)
            End If
            ' The JSON string is unescaped and its surrounding quotes are stripped, e.g.
            ' "\"1,234.5\"" becomes 1,234.5.
            Elements_Data = Regex.Unescape(Elements_Data)
            Elements_Data = Elements_Data.Remove(0, 1)
            Elements_Data = Elements_Data.Remove(Elements_Data.Length - 1, 1)
            ContentReady = TestElements(Elements_Data, Target_Type, returnVal)
            tryT += 1
            ' tryT is raised after each attempt, so 4 means the third attempt failed; the last
            ' data read is printed.
            If tryT = 4 AndAlso ContentReady = False Then
                CommErrMsg(ShowMsgErr6, Elements_Data, Error_In_Target_Parse)
            End If
        End While
        ' Numeric mode sends the parsed value in invariant form, e.g. "1,234.50" becomes 1234.5;
        ' text mode sends the text unchanged.
        Select Case Target_Type
            Case 0
            Case 1
                Elements_Data = returnVal.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Select

        Console.ForegroundColor = ConsoleColor.Cyan
        Console.Write("< Target Data  > ")
        Console.ForegroundColor = ConsoleColor.White
        Console.WriteLine(Elements_Data)
        Console.WriteLine("")
        Console.ForegroundColor = ConsoleColor.Green
        Console.Write("< Host URL     > ")
        Console.ForegroundColor = ConsoleColor.White
        Console.WriteLine(Get_abbreviation_str(Host_URL))
        Console.ForegroundColor = ConsoleColor.Green
        Console.Write("< Host ID      > ")
        Console.ForegroundColor = ConsoleColor.White
        Console.WriteLine(Get_abbreviation_str(Host_ID))
        Console.WriteLine("")
        Console.ForegroundColor = ConsoleColor.Yellow
        Dim tryH As Integer = 1
        ' Up to three host attempts; ConnectToUrlAsync is an Async Sub, so Main waits on
        ' Host_Connect_done, and both flags are cleared before a retry.
        While True
            Console.WriteLine("Connecting to Host... " & tryH.ToString & "/3 trying...")
            Console.WriteLine("")
            ' Each value is escaped, so "&", "=" and "#" in it reach the host as data.
            ConnectToUrlAsync(Host_URL, "?id=" & System.Uri.EscapeDataString(Host_ID) & "&text=" & System.Uri.EscapeDataString(Elements_Data))
            While Host_Connect_done = False
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(10)
            End While
            If Host_Success = True Then
                'success
                Console.ForegroundColor = ConsoleColor.Magenta
                Console.WriteLine("All done. Operation completed.")
                Console.ForegroundColor = ConsoleColor.Gray
                Exit While
            Else
                Host_Success = False
                Host_Connect_done = False
                tryH += 1
                ' After the third failure, the error text from the last attempt is printed.
                If tryH = 4 Then
                    CommErrMsg(ShowMsgErr7, Host_Error_Str, Error_In_Host_connect)
                End If
            End If
        End While
    End Sub
    ''' <summary>
    ''' Success needs no action, because Main detects readiness by CoreWebView2 becoming non-null.
    ''' </summary>
    Private Sub webView2_CoreWebView2InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs)
        If e.IsSuccess Then
        Else
            CommErrMsg(ShowMsgErr0, e.InitializationException.Message, Error_In_Init)
        End If
    End Sub
    ''' <summary>
    ''' This runs during Main's DoEvents calls; success releases the wait on Navi_Done.
    ''' </summary>
    Private Sub WebView2_NavigationCompleted(ByVal sender As Object, ByVal e As CoreWebView2NavigationCompletedEventArgs)
        If e.IsSuccess Then
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("Target URL loaded. Processing XPath... ")
            Console.WriteLine("")
            Navi_Done = True
        Else
            'Error_In_Target_Connect
            CommErrMsg(ShowMsgErr4, e.WebErrorStatus, Error_In_Target_Connect)
        End If
    End Sub
    ''' <summary>
    ''' Prints both messages in red and ends the process, so callers rely on it never returning.
    ''' </summary>
    Private Sub CommErrMsg(ErrorMsg1 As String, ErrorMsg2 As String, ErrExitCode As Integer)
        Console.ForegroundColor = ConsoleColor.Red
        Console.WriteLine(ErrorMsg1)
        Console.WriteLine("")
        Console.WriteLine(ErrorMsg2)
        Console.WriteLine("")
        Console.ForegroundColor = ConsoleColor.Gray
        Environment.ExitCode = ErrExitCode
        Environment.Exit(Environment.ExitCode)
    End Sub
    ''' <summary>
    ''' Mode 0 accepts any text except the literal "null". Mode 1 parses with invariant culture,
    ''' allowing sign, exponent and thousands separators, so " -1,234.5e2 " gives -123450 in
    ''' returnVal while "12%" fails. Any other mode returns False.
    ''' </summary>
    Private Function TestElements(InputStr As String, TestType As Integer, Optional ByRef returnVal As Double = 0) As Boolean
        Select Case TestType
            Case 0
                If InputStr = "null" Then
                    Return False
                Else
                    Return True
                End If
            Case 1
                If Double.TryParse(InputStr, System.Globalization.NumberStyles.Float Or System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, returnVal) Then
                    Return True
                End If
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Text longer than 35 characters becomes its first 15, "...." and its last 15 characters, 34
    ''' in all.
    ''' </summary>
    Private Function Get_abbreviation_str(InputStr As String) As String
        Dim maxSize As Integer = 35
        If InputStr.Length > maxSize Then
            Return InputStr.Substring(0, 15) & "...." & InputStr.Substring(InputStr.Length - 15, 15)
        Else
            Return InputStr
        End If
    End Function
    Private Function IsThisURL(Inputstr As String) As Boolean
        If Inputstr.Length > 9 Then 'Bydefault ==> http://123456
            If Inputstr.StartsWith("http://", True, Nothing) Then
                Return True
            ElseIf Inputstr.StartsWith("https://", True, Nothing) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    Private Async Sub ExecuteScript(Target_set_XPath As String)
        ' The XPath is placed in a single-quoted JavaScript string. Backslashes are doubled before
        ' quotes are escaped, since the other order would double the new backslashes; a[@x='1']
        ' becomes a[@x=\'1\'].
        Dim Safe_XPath As String = Target_set_XPath.Replace("\", "\\").Replace("'", "\'")
        ' The awaited result is JSON text, such as a quoted string or null, which ends Main's wait
        ' on Elements_Data.
        Elements_Data = Await WB2.ExecuteScriptAsync("document.evaluate('" & Safe_XPath & "', document, null, XPathResult.FIRST_ORDERED_NODE_TYPE, null).singleNodeValue.textContent;")
    End Sub
    ''' <summary>
    ''' Success needs a 2xx status and a body containing "sheetHelper_Done"; a 2xx reply without it
    ''' leaves Host_Success False and Host_Error_Str unchanged. The timeout is 30 seconds unless
    ''' given.
    ''' </summary>
    Private Async Sub ConnectToUrlAsync(ByVal url_addr As String, url_path As String, Optional ByVal timeout_sec As Integer = 30)
        Using client As New HttpClient()
            Try
                Dim myUrl As String = url_addr & url_path
                client.Timeout = TimeSpan.FromSeconds(timeout_sec)
                Dim response As HttpResponseMessage = Await client.GetAsync(myUrl)
                If response.IsSuccessStatusCode Then
                    Dim responseContent As String = Await response.Content.ReadAsStringAsync()
                    If InStr(responseContent, "sheetHelper_Done") > 0 Then
                        'success
                        Host_Success = True
                    End If
                Else
                    'response Code
                    Dim Err_num As Double = 0
                    ' The status code is turned into its number, so a 404 reply reads "Remote
                    ' error: 404 - Not Found".
                    Double.TryParse(response.StatusCode, Err_num)
                    Host_Error_Str = "Remote error: " & Err_num.ToString & " - " & response.ReasonPhrase
                End If
            Catch ex As Exception
                ' Timeouts and network failures end up here.
                Host_Error_Str = "Local error: " & ex.Message
            End Try
        End Using
        ' This is set after the Using block whatever the outcome, since exceptions are caught
        ' above, so Main's wait loop always ends.
        Host_Connect_done = True
    End Sub
End Module
