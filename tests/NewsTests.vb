Imports System.IO
Imports ScriptHost

' Jobs 21 and 22: the news menu and the latest news, run as the runner runs them (its news commands
' through NewsCaller, the others through Commands, the waits taking the next commands) against the
' news server stand-in on 127.0.0.1, in a folder of the test's own (NewsScript's files are relative).
Public Class NewsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance per test, so each test gets its own uniquely named folder.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "news" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Kept so Dispose can put the working directory back once the test is done.
    ''' </summary>
    Private ReadOnly _oldDir As String = Environment.CurrentDirectory
    Private ReadOnly _server As NewsServer
    ''' <summary>
    ''' Handed to Host.AddScript in the constructor and asked first for each line in Run, ahead of
    ''' Commands.
    ''' </summary>
    Private ReadOnly _news As New NewsCaller(GetType(NewsScript).Assembly)

    ''' <summary>
    ''' The folder becomes current before news.txt is written, as that path is relative; the server
    ''' gets the absolute path, and the variable is set before the host is reset and the script
    ''' added.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(_dir)
        Environment.CurrentDirectory = _dir
        File.WriteAllText("news.txt", "")
        _server = New NewsServer(Path.Combine(_dir, "news.txt"))
        Environment.SetEnvironmentVariable("NEWS_SERVER_URL", _server.Url)
        Host.Reset()
        Host.AddScript(_news)
    End Sub

    ''' <summary>
    ''' Undoes the constructor: the line source is cleared, the variable removed, the server stopped
    ''' and the old working directory restored.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Source = Nothing
        Environment.SetEnvironmentVariable("NEWS_SERVER_URL", Nothing)
        _server.Dispose()
        Environment.CurrentDirectory = _oldDir
    End Sub

    ' The runner's loop over these lines; returns what was shown.
    Private Function Run(ParamArray lines As String()) As List(Of String)
        ' Host.Source pulls from this one queue, so a script that waits takes the following lines
        ' itself; the loop ends when the queue is empty or at the first line that neither runner
        ' accepts.
        Dim q As New Queue(Of String)(lines)
        Host.Source = Function() If(q.Count > 0, q.Dequeue(), Nothing)
        Dim line As String = Host.Source()
        While line IsNot Nothing AndAlso (_news.Run(line) OrElse Commands.Run(line))
            line = Host.Source()
        End While
        ' Host.Output is not cleared between calls, so a second Run in the same test returns the
        ' first one's lines as well.
        Return Host.Output
    End Function

    ''' <summary>
    ''' The title, then each item after " | ", with "&gt; " marking the selected one.
    ''' </summary>
    Private Const Menu As String = "text drawn: NewsMenuTitle | "

    <Fact>
    Public Sub MenuShowsTheListNewestFirstAndSavesTheToggle()
        ' Ids 1 and 2 are listed newest first, so two downs move from Second to the toggle; accept
        ' turns it True, and the reopened menu still shows True.
        File.WriteAllLines("news.txt", {"1;First;m1;;Ok;x", "2;Second;m2;;Ok;x"})
        Dim shown = Run("news", "wait 2000", "tap control INPUT_FRONTEND_DOWN", "wait 100", "tap control INPUT_FRONTEND_DOWN", "wait 100",
                        "tap control INPUT_FRONTEND_ACCEPT", "wait 100", "tap control INPUT_FRONTEND_CANCEL", "wait 100",
                        "news", "wait 2000", "tap control INPUT_FRONTEND_CANCEL", "wait 100")
        Assert.Contains(Menu & "> Second | First | ToggleItemText: False | CloseItemText", shown)
        Assert.Contains(Menu & "Second | First | > ToggleItemText: True | CloseItemText", shown)
        Assert.Contains(Menu & "> Second | First | ToggleItemText: True | CloseItemText", shown)
        ' After the menu, the history holds each item as id;title in ascending id order.
        Assert.Equal({"1;First", "2;Second"}, File.ReadAllLines(TokenDecoder.HistoryFileRead))
    End Sub

    <Fact>
    Public Sub ItemOpensFromTheServerOrTheHistoryAndItsLinkGoesToTheBrowser()
        ' The browser script writes its first argument to opened.txt, and its path goes into the
        ' ini so the news item's link is handed to it.
        File.WriteAllText("browser.sh", "#!/bin/sh" & vbLf & "echo ""$1"" > opened.txt" & vbLf)
        Process.Start("chmod", "+x browser.sh").WaitForExit()
        Call New IniFile(TokenDecoder.BrowserIniPath).WriteRawValue(TokenDecoder.BrowserSection, TokenDecoder.BrowserKey, Path.Combine(_dir, "browser.sh"))
        File.WriteAllLines(TokenDecoder.HistoryFileRead, {"1;Saved;from the history;http://127.0.0.1/news/1;Read;x"})
        File.WriteAllLines("news.txt", {"2;Served;from the server;http://127.0.0.1/news/2;Read;x"})
        ' The first accept opens the served item and the second takes its Read button; down and
        ' accept then open the item that exists only in the history.
        Dim shown = Run("news", "wait 2000", "tap control INPUT_FRONTEND_ACCEPT", "wait 300", "tap control INPUT_FRONTEND_ACCEPT", "wait 300",
                        "tap control INPUT_FRONTEND_DOWN", "wait 100", "tap control INPUT_FRONTEND_ACCEPT", "wait 300",
                        "tap control INPUT_FRONTEND_CANCEL", "wait 100", "tap control INPUT_FRONTEND_CANCEL", "wait 100")
        Assert.Contains("text drawn: Served | from the server | [Read]   [X]", shown)
        Assert.Contains("text drawn: Saved | from the history | [Read]   [X]", shown)
        Assert.Contains("2;Served;from the server;http://127.0.0.1/news/2;Read;x", File.ReadAllLines(TokenDecoder.HistoryFileRead))
        ' The browser runs as its own process, so this waits up to 100 × 50 ms = 5 s for its file.
        For i As Integer = 1 To 100
            If File.Exists("opened.txt") Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Assert.Equal("http://127.0.0.1/news/2", File.ReadAllText("opened.txt").Trim())
    End Sub

    <Fact>
    Public Sub UnknownIdIsReportedAndDroppedFromTheHistory()
        ' news.txt is empty, so neither id is found; the newest, 7, is opened first, reported and
        ' removed, while 5 stays.
        File.WriteAllLines(TokenDecoder.HistoryFileRead, {"5;Kept", "7;Gone"})
        Dim shown = Run("news", "wait 2000", "tap control INPUT_FRONTEND_ACCEPT", "wait 300", "tap control INPUT_FRONTEND_ACCEPT", "wait 100")
        Assert.Contains("text drawn: NewsNotFoundTitle | NewsNotFoundText | [Ok]   [X]", shown)
        Assert.Equal({"5;Kept"}, File.ReadAllLines(TokenDecoder.HistoryFileRead))
    End Sub

    <Fact>
    Public Sub HistoryKeepsTheNewest100Lines()
        ' 130 lines in; after the menu opens and closes, only 31 to 130 remain, the newest 100,
        ' with the oldest 30 dropped.
        File.WriteAllLines(TokenDecoder.HistoryFileRead, Enumerable.Range(1, 130).Select(Function(n) n & ";Item " & n))
        Run("news", "wait 2000", "tap control INPUT_FRONTEND_CANCEL", "wait 100")
        Assert.Equal(Enumerable.Range(31, 100).Select(Function(n) n & ";Item " & n), File.ReadAllLines(TokenDecoder.HistoryFileRead))
    End Sub

    <Fact>
    Public Sub LatestNewsIsReturnedAndCached()
        ' The first call answers id 2; id 3 is appended afterwards, and the second call still
        ' answers 2 because the first answer is cached.
        File.WriteAllLines("news.txt", {"1;Old;m;;Ok;x", "2;Latest;m;;Ok;x"})
        Run("news latest", "wait 500")
        File.AppendAllText("news.txt", "3;Newer;m;;Ok;x")
        Dim shown = Run("news latest", "wait 500")
        Assert.Equal({"latest news: 2;Latest;m;;Ok;x", "latest news: 2;Latest;m;;Ok;x"}, shown.Where(Function(l) l.StartsWith("latest news")))
    End Sub

    <Fact>
    Public Sub LatestNewsIsMinusOneWhenTheServerHasNoneNewerThanTheMenuShowed()
        ' The menu has already shown id 2, and nothing on the server is newer, so the answer is
        ' -1.
        File.WriteAllLines("news.txt", {"1;Old;m;;Ok;x", "2;Latest;m;;Ok;x"})
        Dim shown = Run("news", "wait 2000", "tap control INPUT_FRONTEND_CANCEL", "wait 100", "news latest", "wait 500")
        Assert.Contains("latest news: -1", shown)
    End Sub

    <Fact>
    Public Sub NoNewsIsReported()
        ' news.txt is still the empty file the constructor wrote, so the menu has no items to
        ' list.
        Dim shown = Run("news", "wait 2000", "tap control INPUT_FRONTEND_ACCEPT", "wait 100")
        Assert.Contains("text drawn: NoNewsTitle | NoNewsText | [Ok]", shown)
    End Sub

End Class
