Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' Runs the built sheetHelper.exe under mono as a user does, against stubs/SheetHost on a free
''' 127.0.0.1 port, serving the test's page from a folder of its own.
''' </summary>
Public Class SheetHelperTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own temporary folder,
    ''' sheet file, port and SheetHost process, and Dispose removes them afterwards.
    ''' </summary>
    ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ReadOnly Sheet As String = Path.Combine(Folder, "sheet.csv")
    ''' <summary>
    ''' Binding to port 0 makes the system pick an unused loopback port, which is read back and then
    ''' released for SheetHost to bind.
    ''' </summary>
    ReadOnly Port As Integer = FreePort()
    ReadOnly HostUrl As String = "http://127.0.0.1:" & Port & "/exec"
    ReadOnly Host As Process

    Public Sub New()
        ' The arguments follow SheetHost's order: port, pages folder, sheet file.
        Host = Start("SheetHost.exe", Port, Folder, Sheet)
        ' SheetHost prints its first line once it listens.
        Host.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Kill()
        Directory.Delete(Folder, True)
    End Sub

    Private Shared Function FreePort() As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
    End Function

    Private Shared Function Start(Exe As String, ParamArray Args As String()) As Process
        ' The exe path is resolved against the test assembly's base directory, and each argument
        ' is wrapped in double quotes so that temporary paths containing spaces stay one argument.
        Dim Info As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Exe)}.Concat(Args).Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        ' A culture whose decimal separator is a comma, so numbers must be read and sent culture-free.
        Info.EnvironmentVariables("LANG") = "de_DE.UTF-8"
        Return Process.Start(Info)
    End Function

    Private Shared Function Run(ParamArray Args As String()) As (Code As Integer, Output As String)
        Dim Program As Process = Start("sheetHelper.exe", Args)
        ' Output is read asynchronously before waiting, so a child that fills the redirected pipe
        ' cannot block while the test waits for it to exit.
        Dim Output As Task(Of String) = Program.StandardOutput.ReadToEndAsync()
        Assert.True(Program.WaitForExit(60000), "sheetHelper did not end")
        Return (Program.ExitCode, Output.Result)
    End Function

    Private Function Settings(XPath As String, Mode As String, Optional TargetPort As Integer? = Nothing) As String
        Return String.Join(vbLf, "http://127.0.0.1:" & If(TargetPort, Port) & "/page.html", XPath, "ID1", Mode)
    End Function

    Private Function RunSettings(Text As String, Optional Host As String = Nothing) As (Code As Integer, Output As String)
        Dim SettingsFile As String = Path.Combine(Folder, "target.txt")
        File.WriteAllText(SettingsFile, Text)
        ' Without a Host argument, sheetHelper sends to this test's SheetHost /exec endpoint.
        Return Run(SettingsFile, If(Host, HostUrl))
    End Function

    ''' <summary>
    ''' Serves Body as page.html and runs sheetHelper with settings that point at it.
    ''' </summary>
    Private Function Send(Body As String, XPath As String, Mode As String, Optional Host As String = Nothing) As (Code As Integer, Output As String)
        File.WriteAllText(Path.Combine(Folder, "page.html"), "<html><body>" & Body & "</body></html>")
        Return RunSettings(Settings(XPath, Mode), Host)
    End Function

    <Fact>
    Public Sub NumericModeSendsTheReformattedNumber()
        Dim Result = Send("<span class='v'>007.50</span>", "//span[@class='v']", "1")
        Assert.Equal(0, Result.Code)
        Assert.Contains("All done. Operation completed.", Result.Output)
        ' "007.50" comes back as "7.5" even under the de_DE culture set in Start, and SheetHost
        ' stores it as the single "ID1,…" row.
        Assert.Equal({"ID1,7.5"}, File.ReadAllLines(Sheet))
    End Sub

    <Fact>
    Public Sub TextModeSendsTheText()
        Dim Result = Send("<p>hello &amp; big = world #1</p>", "//p", "0")
        Assert.Equal(0, Result.Code)
        Assert.Equal({"ID1,hello & big = world #1"}, File.ReadAllLines(Sheet))
    End Sub

    <Fact>
    Public Sub BadArgumentsAndSettingsEndWithTheirMessages()
        Dim Result = Run()
        Assert.Equal(1, Result.Code)
        Assert.Contains("sheethelper.exe <Target Settings (Txt file)> <Host URL>", Result.Output)
        Assert.Contains("Syntax incorrect.", Result.Output)

        Dim Missing As String = Path.Combine(Folder, "missing.txt")
        Result = Run(Missing, HostUrl)
        Assert.Equal(2, Result.Code)
        Assert.Contains(Missing & " - The file was not found.", Result.Output)

        Dim Good As String = Settings("//p", "0")
        ' Each variant is rejected with code 2: an extra trailing line break, mode 2 (not 0 or 1),
        ' and a broken URL scheme.
        For Each Bad As String In {Good & vbLf, Settings("//p", "2"), Good.Replace("http://", "htp://")}
            Result = RunSettings(Bad)
            Assert.Equal(2, Result.Code)
            Assert.Contains("target.txt - The file is incorrect format.", Result.Output)
        Next

        Result = RunSettings(Good, "ftp://127.0.0.1/exec")
        Assert.Equal(2, Result.Code)
        Assert.Contains("ftp://127.0.0.1/exec - The URL is incorrect.", Result.Output)

        ' A comma in the ID is refused, because SheetHost stores "id,text" rows and finds them by
        ' the "id," prefix.
        Result = RunSettings(Good.Replace("ID1", "ID,1"))
        Assert.Equal(2, Result.Code)
        Assert.Contains("Abort: Comma cannot appear in ID in the file.", Result.Output)
    End Sub

    <Fact>
    Public Sub TargetErrorsEndWithTheirCodes()
        ' A freshly freed port has no listener, so the navigation fails to connect and sheetHelper
        ' exits with 3.
        Dim Result = RunSettings(Settings("//p", "0", FreePort()))
        Assert.Equal(3, Result.Code)
        Assert.Contains("Abort: Failed to connect to the target URL.", Result.Output)

        Result = Send("<p>1</p>", "//span", "0")
        Assert.Equal(4, Result.Code)
        Assert.Contains("Abort: Invalid XPath. (Get null).", Result.Output)

        ' "one" is not a number in mode 1. After three attempts sheetHelper aborts without
        ' sending, so SheetHost never creates the sheet file.
        Result = Send("<p>one</p>", "//p", "1")
        Assert.Equal(4, Result.Code)
        Assert.Contains("3/3 trying", Result.Output)
        Assert.Contains("Abort: Invalid element data.", Result.Output)
        Assert.False(File.Exists(Sheet))
    End Sub

    <Fact>
    Public Sub HostErrorsEndWithCode5()
        ' /other is not /exec, so SheetHost treats it as a page lookup in the folder and answers
        ' 404.
        Dim Result = Send("<p>1</p>", "//p", "1", "http://127.0.0.1:" & Port & "/other")
        Assert.Equal(5, Result.Code)
        Assert.Contains("Remote error: 404", Result.Output)

        ' Nothing listens on the new port, so sending fails locally and sheetHelper exits with 5.
        Result = Send("<p>1</p>", "//p", "1", "http://127.0.0.1:" & FreePort() & "/exec")
        Assert.Equal(5, Result.Code)
        Assert.Contains("Local error", Result.Output)
    End Sub
End Class
