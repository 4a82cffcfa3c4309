' Stand-in for NewsScript's caller, which the script lacks (nothing in it creates a NewsScript): the
' runner's "news" command creates a NewsScript and opens its menu, "news latest" shows the latest
' news (from the NewsScript made last, or a new one). It is one of the host's scripts, so that
' NewsScript's waits (downloads, the menu loop, message boxes) run inside its Tick and take the next
' commands as they wait. Unless NEWS_SERVER_URL is set, the news server stand-in is started first,
' on the news.txt beside it.
Imports System.IO
Imports System.Reflection
Imports ScriptHost

Public Class NewsCaller
    Inherits GTA.Script

    Private ReadOnly _app As Assembly
    Private _news As Object
    Private _command As String
    Private _server As NewsServer

    Public Sub New(app As Assembly)
        _app = app
        AddHandler Tick, AddressOf OnTick
    End Sub

    ' Runs "news" or "news latest" in the next frame; False for any other command.
    Public Function Run(line As String) As Boolean
        Dim command As String = If(line, "").Trim().ToLowerInvariant()
        If command <> "news" AndAlso command <> "news latest" Then Return False
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("NEWS_SERVER_URL")) Then
            _server = New NewsServer(Path.Combine(Path.GetDirectoryName(GetType(NewsServer).Assembly.Location), "news.txt"))
            Environment.SetEnvironmentVariable("NEWS_SERVER_URL", _server.Url)
            Host.Say("news server at " & _server.Url)
        End If
        _command = command
        Host.RunFrames(1)
        Return True
    End Function

    Private Sub OnTick(sender As Object, e As EventArgs)
        Dim command As String = _command
        _command = Nothing
        If command Is Nothing Then Return
        If command = "news" OrElse _news Is Nothing Then _news = Activator.CreateInstance(_app.GetType("NewsScript", True))
        If command = "news" Then _news.ShowNewsMenu() Else Host.Say("latest news: " & _news.GetLatestNews(False))
    End Sub

End Class
