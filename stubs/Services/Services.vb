' Stand-in for the mod author's web services, which can't be had here: an HTTP server on this
' machine that answers
'  - the news service, /rest/service/checkNews?code=1|2|3&last=N, from a news data file of
'    "id;title;msg;link;button;image" lines: code 1 the count of items newer than N, code 2 their
'    "id;title" records separated by "{", code 3 the six-field record of item N, or "nf";
'  - the activation service, /activation/<page>?id=..&code=..: "conn" answers "ok", "check"
'    always refuses ("0"), "nextfreeday" offers no free day; login, freeday and survey are pages.
' Usage: mono Services.exe PORT NEWS_FILE
Imports System.IO
Imports System.Net

Public Module Services
    Public Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Services.exe PORT NEWS_FILE")
            Return 2
        End If
        Start(CInt(args(0)), args(1))
        Console.WriteLine("services on http://127.0.0.1:" & args(0) & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function

    ''' <summary>Serves on 127.0.0.1:port from a background thread until the listener is stopped.</summary>
    Public Function Start(port As Integer, newsFile As String) As HttpListener
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim t As New Threading.Thread(Sub()
                                          While listener.IsListening
                                              Try
                                                  Dim ctx As HttpListenerContext = listener.GetContext()
                                                  Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(Answer(ctx.Request.Url.AbsolutePath, ctx.Request.QueryString, newsFile))
                                                  ctx.Response.ContentType = "text/plain; charset=utf-8"
                                                  ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                                  ctx.Response.Close()
                                              Catch
                                              End Try
                                          End While
                                      End Sub) With {.IsBackground = True}
        t.Start()
        Return listener
    End Function

    Public Function Answer(path As String, query As Specialized.NameValueCollection, newsFile As String) As String
        If path.EndsWith("/checkNews") Then
            Dim last As Integer = CInt(query("last"))
            Dim items As New List(Of String())
            For Each line As String In File.ReadAllLines(newsFile)
                Dim f As String() = line.Split(";"c)
                If f.Length = 6 Then items.Add(f)
            Next
            Select Case query("code")
                Case "1"
                    Return CStr(items.Where(Function(f) CInt(f(0)) > last).Count())
                Case "2"
                    Return String.Join("{", items.Where(Function(f) CInt(f(0)) > last).Select(Function(f) f(0) & ";" & f(1)))
                Case "3"
                    Dim item As String() = items.FirstOrDefault(Function(f) CInt(f(0)) = last)
                    Return If(item Is Nothing, "nf", String.Join(";", item))
            End Select
            Return "Error: unknown code"
        End If
        If path.StartsWith("/activation/") Then
            Select Case path.Substring("/activation/".Length)
                Case "conn" : Return "ok"
                Case "check" : Return "0"
                Case "nextfreeday" : Return "0;No free day is offered now."
                Case Else : Return "Activation page: " & path
            End Select
        End If
        Return "Error: not found"
    End Function
End Module
