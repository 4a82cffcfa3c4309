' Stand-in for the script's news server, which cannot be had here: a small HTTP server on 127.0.0.1
' that answers NewsScript's three requests (the latest item after an id, the list after an id, one
' item by id) from a news file of its own, one item a line: id;title;message;link;button;extra.
' The file is read at each request, so it can be changed while the server runs.
' Replies, in the format NewsScript parses:
'   list after n:   "{id;title" for each item with an id above n, oldest first; none: NoNewsPrefix
'   item n:         the item's line as written; unknown id: "nf"
'   latest after n: the newest item's line, if its id is above n; none: LatestFailPrefix
'   an id that is not a number or a news file that cannot be read: LatestErrorPrefix (latest),
'   NewsErrorPrefix (item), NoNewsPrefix (list).
' The query and reply texts are those of TokenDecoder's placeholders (each member's own name).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class NewsServer
    Implements IDisposable

    Public Const LatestNewsQuery As String = "LatestNewsQuery"
    Public Const NewsListQuery As String = "NewsListQuery"
    Public Const NewsItemQuery As String = "NewsItemQuery"
    Public Const NoNewsPrefix As String = "NoNewsPrefix"
    Public Const NewsErrorPrefix As String = "NewsErrorPrefix"
    Public Const LatestErrorPrefix As String = "LatestErrorPrefix"
    Public Const LatestFailPrefix As String = "LatestFailPrefix"
    Public Const NotFound As String = "nf"

    Private ReadOnly _listener As HttpListener
    Private ReadOnly _newsFile As String

    ''' <summary>The server's address, ending in "/": the value for NEWS_SERVER_URL.</summary>
    Public ReadOnly Property Url As String

    ''' <summary>Start serving the news file on a free port of 127.0.0.1.</summary>
    Public Sub New(newsFile As String)
        _newsFile = newsFile
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Url = "http://127.0.0.1:" & port & "/"
        _listener = New HttpListener()
        _listener.Prefixes.Add(Url)
        _listener.Start()
        Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub Serve()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch
                Exit While
            End Try
            Try
                Dim reply As String = Answer(Uri.UnescapeDataString(context.Request.Url.PathAndQuery.TrimStart("/"c)))
                If reply Is Nothing Then
                    context.Response.StatusCode = 404
                    context.Response.Close()
                Else
                    Dim body As Byte() = Encoding.UTF8.GetBytes(reply)
                    context.Response.ContentType = "text/plain; charset=utf-8"
                    context.Response.Close(body, False)
                End If
            Catch
            End Try
        End While
    End Sub

    ''' <summary>The reply to one request ("query" followed by an id), or Nothing for another path.</summary>
    Public Function Answer(request As String) As String
        For Each query As String In {LatestNewsQuery, NewsListQuery, NewsItemQuery}
            If Not request.StartsWith(query) Then Continue For
            Dim id As Integer
            Dim items As List(Of String())
            Try
                If Not Integer.TryParse(request.Substring(query.Length), id) Then Throw New FormatException()
                items = ReadItems()
            Catch
                If query = LatestNewsQuery Then Return LatestErrorPrefix
                If query = NewsItemQuery Then Return NewsErrorPrefix
                Return NoNewsPrefix
            End Try
            Select Case query
                Case NewsListQuery
                    Dim reply As New StringBuilder()
                    For Each item As String() In items
                        If CInt(item(0)) > id Then reply.Append("{").Append(item(0)).Append(";").Append(item(1))
                    Next
                    Return If(reply.Length = 0, NoNewsPrefix, reply.ToString())
                Case NewsItemQuery
                    For Each item As String() In items
                        If CInt(item(0)) = id Then Return String.Join(";", item)
                    Next
                    Return NotFound
                Case Else
                    If items.Count = 0 OrElse CInt(items(items.Count - 1)(0)) <= id Then Return LatestFailPrefix
                    Return String.Join(";", items(items.Count - 1))
            End Select
        Next
        Return Nothing
    End Function

    ''' <summary>The news file's items, by id, oldest first.</summary>
    Private Function ReadItems() As List(Of String())
        Dim items As New List(Of String())
        For Each line As String In File.ReadAllLines(_newsFile)
            If line.Trim() = "" Then Continue For
            items.Add(line.Split(";"c))
        Next
        items.Sort(Function(a, b) CInt(a(0)).CompareTo(CInt(b(0))))
        Return items
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub

End Class
