' Stand-in for the spreadsheet's web app that sheetHelper sends its value to, and for the target
' site it reads from. Run as: SheetHost.exe <port> <pages folder> <sheet file>. It listens on
' 127.0.0.1 until stopped. GET /exec?id=...&text=... stores text for id in the sheet file, one
' "id,text" line per ID, and answers "sheetHelper_Done"; every other path is a file of the folder.
Imports System.IO
Imports System.Net
Imports System.Text

Module SheetHost
    Sub Main(args As String())
        Dim Listener As New HttpListener()
        Listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        Listener.Start()
        Console.WriteLine("SheetHost listening on http://127.0.0.1:" & args(0) & "/, sheet file " & args(2))
        While True
            Dim Context As HttpListenerContext = Listener.GetContext()
            Dim Request As HttpListenerRequest = Context.Request
            Dim Status As Integer = 200
            Dim Body As String
            If Request.Url.AbsolutePath = "/exec" Then
                Dim Id As String = Request.QueryString("id")
                If String.IsNullOrEmpty(Id) Then
                    Status = 400
                    Body = "No id."
                Else
                    Dim Line As String = Id & "," & Request.QueryString("text")
                    Dim Lines As New List(Of String)
                    If File.Exists(args(2)) Then Lines.AddRange(File.ReadAllLines(args(2)))
                    Dim At As Integer = Lines.FindIndex(Function(l) l.StartsWith(Id & ","))
                    If At >= 0 Then
                        Lines(At) = Line
                    Else
                        Lines.Add(Line)
                    End If
                    File.WriteAllLines(args(2), Lines)
                    Console.WriteLine("Updated: " & Line)
                    Body = "sheetHelper_Done"
                End If
            Else
                Dim Page As String = Path.Combine(args(1), Request.Url.AbsolutePath.TrimStart("/"c))
                If File.Exists(Page) Then
                    Body = File.ReadAllText(Page)
                Else
                    Status = 404
                    Body = "Not found."
                End If
            End If
            Dim Bytes As Byte() = Encoding.UTF8.GetBytes(Body)
            Context.Response.StatusCode = Status
            Context.Response.ContentType = "text/html; charset=utf-8"
            Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Context.Response.Close()
        End While
    End Sub
End Module
