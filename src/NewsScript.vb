#Region "Imports"

Imports System.Net

#End Region

''' <summary>News reader.</summary>
Public Class NewsScript
#Region "Declarations"

    ''' <summary>Setting toggled from the news menu.</summary>
    Public ToggleFlag As Boolean

    ''' <summary>List of saved news.</summary>
    Private oldNews As List(Of String)

    ''' <summary>Id of the last news received.</summary>
    Private lastNewsId As Integer

    ''' <summary>Id of the last news shown in the menu.</summary>
    Private lastSeenId As Integer

    ''' <summary>Last update.</summary>
    Private _lastUpdateRequest As Date

    ''' <summary>Result of the last news check.</summary>
    Private sCachedNews As String

    ''' <summary>Update ok yes or no.</summary>
    Private UpdateOk As Boolean

    ''' <summary>News of last request.</summary>
    Private sLastNews As String

    ''' <summary>Request whose reply is awaited.</summary>
    Private _currentRequest As WebClient

#End Region

#Region "Constructor"

    ''' <summary>Load the saved news and the menu setting.</summary>
    Public Sub New()
        oldNews = New List(Of String)
        _loadOldNews()
        Dim ini As New IniFile(GetNewsFilePath())
        ToggleFlag = ini.ReadBool(TokenDecoder.ToggleSection, TokenDecoder.ToggleKey, ToggleFlag)
    End Sub

#End Region

#Region "FUNCTION"

    ''' <summary>
    ''' Load news.
    ''' </summary>
    Private Sub _loadOldNews()
        'Load news from path.
        If oldNews.Count = 0 Then
            ' Set only when trimming dropped entries; only then is the history file rewritten.
            Dim bWriteHistorico As Boolean = False

            Dim sr As System.IO.StreamReader = Nothing
            Try
                'Relate all news to the file that will be used.
                sr = New System.IO.StreamReader(TokenDecoder.HistoryFileRead)

                While Not sr.EndOfStream
                    Dim strLine As String = sr.ReadLine
                    ' Blank lines are skipped so they neither count toward the 100 limit nor
                    ' become menu entries.
                    If strLine.Trim.Length = 0 Then Continue While
                    'Check if it is yet in the list, because could be saved twice.
                    If Not oldNews.Contains(strLine) Then
                        oldNews.Add(strLine) 'Add to the list.
                    End If
                End While

                'Remove the old news left.
                While oldNews.Count > 100
                    ' Lines are appended in file order, so index 0 is the oldest; this keeps the
                    ' 100 newest. Example: 130 lines leave 100 after 30 removals, and the file is
                    ' then rewritten.
                    oldNews.RemoveAt(0)
                    bWriteHistorico = True
                End While

                ' The reader is closed only in the Catch block, so this throw sends the normal
                ' path there as well; without it the history file would stay open while
                ' saveOldNews rewrites it below.
                Throw New Exception(TokenDecoder.HistoryReadDone)

            Catch ex As Exception
                Try
                    If sr IsNot Nothing Then
                        sr.Close()
                        sr.Dispose()
                    End If
                Catch
                End Try
            End Try

            'Removes lost news.
            If bWriteHistorico Then saveOldNews(oldNews, True)
        End If
    End Sub

    ''' <summary>Save news in text.</summary>
    Private Sub saveOldNews(pNews As List(Of String), Optional bClear As Boolean = False)
        If pNews Is Nothing Then Exit Sub
        Dim sw As System.IO.StreamWriter = Nothing
        Try
            If bClear Then 'If clear true, clear the list news history file.
                Try
                    If System.IO.File.Exists(TokenDecoder.HistoryFileCheck) Then
                        ' A failed delete is ignored and the write still runs.
                        System.IO.File.Delete(TokenDecoder.HistoryFileDelete)
                    End If
                Catch
                End Try
            End If

            sw = New System.IO.StreamWriter(TokenDecoder.HistoryFileWrite)
            For Each strLine As String In oldNews
                sw.WriteLine(strLine)
            Next
            ' Same pattern as the reader: the Catch block is the only place the writer is closed,
            ' and closing flushes its buffer, so without this throw the written lines might never
            ' reach the file.
            Throw New Exception(TokenDecoder.HistoryWriteDone)
        Catch ex As Exception
            Try
                If sw IsNot Nothing Then
                    sw.Close()
                    sw.Dispose()
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>Get the settings file path.</summary>
    Public Function GetNewsFilePath() As String
        Return TokenDecoder.NewsIniPath
    End Function

    ''' <summary>Load the id of the last news received.</summary>
    Private Sub LoadLastNewsId()
        Dim ini As New IniFile(GetNewsFilePath())
        ' The current value is passed as the default for a missing key.
        lastNewsId = ini.ReadInt(TokenDecoder.NewsIdSectionRead, TokenDecoder.NewsIdKeyRead, lastNewsId, True)
    End Sub

    ''' <summary>Save the id of the last news received.</summary>
    Private Sub SaveLastNewsId()
        Dim ini As New IniFile(GetNewsFilePath())
        ini.WriteRawValue(TokenDecoder.NewsIdSectionWrite, TokenDecoder.NewsIdKeyWrite, CStr(lastNewsId))
    End Sub

    ''' <summary>Load the id of the last news shown.</summary>
    Private Sub LoadLastSeenId()
        Dim ini As New IniFile(GetNewsFilePath())
        lastSeenId = ini.ReadInt(TokenDecoder.SeenIdSectionRead, TokenDecoder.SeenIdKeyRead, lastSeenId, True)
    End Sub

    ''' <summary>Save the id of the last news shown.</summary>
    Private Sub SaveLastSeenId()
        Dim ini As New IniFile(GetNewsFilePath())
        ini.WriteRawValue(TokenDecoder.SeenIdSectionWrite, TokenDecoder.SeenIdKeyWrite, CStr(lastSeenId))
    End Sub

    ''' <summary>Get the news server address.</summary>
    Private Function GetNewsUrl() As String
        Dim sUrl As String
        Try
            sUrl = TokenDecoder.NewsServerUrl
        Catch ex As Exception
            sUrl = ""
        End Try
        Return sUrl
    End Function

    ''' <summary>Get the latest news, at most every 10 minutes unless forced.</summary>
    Public Function GetLatestNews(bForce As Boolean) As String
        ' _lastUpdateRequest starts at Date.MinValue, so the first call always downloads. Example:
        ' a call 4 minutes after the last request, not forced, returns the cached value with no
        ' request.
        If Not bForce AndAlso Now.Subtract(_lastUpdateRequest).TotalMinutes < 10 Then
            Return sCachedNews
        Else
            _lastUpdateRequest = Now
            LoadLastSeenId()
            downloadNews(GetNewsUrl() & TokenDecoder.LatestNewsQuery & CStr(lastSeenId), Nothing)
            waitForReply()
            ' Both error replies become "-1", and that value is cached too, so a failure is
            ' returned for the next 10 minutes unless forced.
            If sLastNews.StartsWith(TokenDecoder.LatestErrorPrefix) Then sLastNews = "-1"
            If sLastNews.StartsWith(TokenDecoder.LatestFailPrefix) Then sLastNews = "-1"
            sCachedNews = sLastNews
            Return sLastNews
        End If
    End Function

#End Region


#Region "NEWS"

    ''' <summary>Get list of news.</summary>
    Private Function getNewsList() As List(Of String)
        Dim requestStart As Date = Now
        LoadLastNewsId()
        downloadNews(GetNewsUrl() & TokenDecoder.NewsListQuery & CStr(lastNewsId), Nothing)
        waitForReply()
        GTA.UI.ShowSubtitle(TokenDecoder.LoadingNewsText)

        ' The loading subtitle stays up for at least 1.5 s, counted from before the download, so a
        ' fast reply still shows it; a slow reply adds no extra wait because waitForReply has already
        ' blocked.
        While (Now.Subtract(requestStart).TotalMilliseconds < 1500)
            GTA.Script.Wait(5)
        End While
        GTA.UI.ShowSubtitle(TokenDecoder.NewsLoadedText, 100)
        If sLastNews.StartsWith(TokenDecoder.NoNewsPrefix) Then
            Return Nothing
        Else
            'If everything went well, add the news one by one to the end of the list.
            Dim itens As New List(Of String)
            ' Items are split on "{" and their fields on ";". Only two-field items move
            ' lastNewsId, so the last one in the reply is saved for the next request. Example:
            ' "{12;A{13;B" leaves lastNewsId at 13.
            For Each strItem As String In sLastNews.Split("{"c)
                If strItem.Trim = "" Then Continue For
                itens.Add(strItem)
                Dim arr As String() = strItem.Split(";"c)
                ' CInt throws on a non-numeric first field; the exception reaches the Catch in
                ' ShowNewsMenu.
                If arr.Count() = 2 Then lastNewsId = CInt(arr(0))
            Next
            SaveLastNewsId()

            Return itens
        End If
    End Function

    ''' <summary>Show a news item, downloading it if it is not saved yet.</summary>
    Private Function ShowNews(ByVal nNewsId As Integer) As Boolean
        Dim arr As String()
        Try
            'Read saved news.
            Dim sSavedLine As String = ""
            For Each ln As String In oldNews
                ' Matching on the id followed by ";" keeps id 1 from matching 12. Only six-field
                ' lines count as complete; shorter saved lines fall through to a download.
                If ln.StartsWith(CStr(nNewsId) & ";") Then
                    Dim parts As String() = ln.Split(";"c)
                    If parts.Count = 6 Then
                        sSavedLine = ln
                        Exit For
                    End If
                End If
            Next

            'Takes the reference of the news.
            If sSavedLine <> "" Then
                arr = sSavedLine.Split(";"c)
            Else
                downloadNews(GetNewsUrl() & TokenDecoder.NewsItemQuery & CStr(nNewsId), Nothing)
                waitForReply()
                If sLastNews.StartsWith(TokenDecoder.NewsErrorPrefix) Then
                    THelper.showMessage(sLastNews, TokenDecoder.NewsErrorTitle, False, "Ok", True)
                    Return True
                End If
                If sLastNews = "nf" OrElse sLastNews = "" Then
                    If THelper.showMessage(TokenDecoder.NewsNotFoundText, TokenDecoder.NewsNotFoundTitle, True, "Ok", True) Then
                        ' Searches from the end, so only the newest saved entry with this id is
                        ' removed.
                        For n As Integer = oldNews.Count - 1 To 0 Step -1
                            If oldNews(n).StartsWith(CStr(nNewsId) & ";") Then
                                oldNews.RemoveAt(n)
                                Exit For
                            End If
                        Next

                        saveOldNews(oldNews, True)
                    End If
                    ' Returning False makes the menu loop exit; every other path returns True and
                    ' keeps the menu open.
                    Return False
                End If
                arr = sLastNews.Split(";"c)
                ' A complete reply replaces the saved line with the same id; if no saved line
                ' matches, the reply is not added to the history.
                If arr.Count = 6 Then
                    For n As Integer = 0 To oldNews.Count - 1
                        If oldNews(n).StartsWith(CStr(nNewsId) & ";") Then
                            oldNews(n) = sLastNews.Trim
                            Exit For
                        End If
                    Next

                    saveOldNews(oldNews, True)
                End If
            End If

            'If the length is exactly equal to 6, the news is complete.
            If arr.Count = 6 Then
                Dim newsId As String = arr(0)
                Dim title As String = arr(1)
                Dim msg As String = arr(2)
                Dim link As String = arr(3)
                Dim buttonText As String = arr(4)
                Dim extra As String = arr(5)

                Dim sMessage As String = msg
                If buttonText = TokenDecoder.NoButtonMarker Then buttonText = ""
                Dim sButton As String = "Ok"
                ' The item's own button text is used only when there is a link, and the no-button
                ' marker leaves that text empty.
                If link <> "" Then sButton = buttonText

                If THelper.showMessage(sMessage, title, link <> "", sButton, True) Then 'Show a button to view the full news if it exists.
                    If link <> "" Then
                        Dim sWebLink As String = GetWebLink(link)
                        If sWebLink <> "" Then
                            LaunchProcess(sWebLink)
                        Else
                            THelper.showMessage(link, TokenDecoder.LaunchFailTitle, False, "Ok", True)
                        End If
                    End If
                End If
            Else
                'If it was not possible to resolve correctly, let the message be alerted here by the length not being equal to 6.
                THelper.showMessage(TokenDecoder.InvalidNewsText1 & CStr(arr.Count) & TokenDecoder.InvalidNewsText2 & sLastNews, _
                TokenDecoder.InvalidNewsTitle, False, "Ok", True)
            End If
        Catch ex As Exception
            THelper.showMessage(sLastNews, TokenDecoder.NewsFailTitle, False, "Ok", True)
            Return True
        End Try

        Return True
    End Function

    ''' <summary>Get the absolute http or https address of a news link, or an empty string.</summary>
    Private Shared Function GetWebLink(sLink As String) As String
        Dim oUri As Uri = Nothing
        ' Only absolute http or https addresses are accepted, so other schemes and relative paths
        ' never reach Process.Start.
        If Uri.TryCreate(sLink.Trim, UriKind.Absolute, oUri) AndAlso _
            (oUri.Scheme = Uri.UriSchemeHttp OrElse oUri.Scheme = Uri.UriSchemeHttps) Then
            Return oUri.AbsoluteUri
        End If
        Return ""
    End Function

    ''' <summary>Get the browser settings file path.</summary>
    Private Function GetBrowserIniPath() As String
        Dim sPath As String
        Try
            sPath = TokenDecoder.BrowserIniPath
        Catch ex As Exception
            sPath = ""
        End Try
        Return sPath
    End Function

    ''' <summary>Get the browser settings section.</summary>
    Private Function GetBrowserSection() As String
        Dim sSection As String
        Try
            sSection = TokenDecoder.BrowserSection
        Catch ex As Exception
            sSection = ""
        End Try
        Return sSection
    End Function

    ''' <summary>Get the browser settings key.</summary>
    Private Function GetBrowserKey() As String
        Dim sKey As String
        Try
            sKey = TokenDecoder.BrowserKey
        Catch ex As Exception
            sKey = ""
        End Try
        Return sKey
    End Function

    ''' <summary>Get the message shown when opening the browser.</summary>
    Private Function GetOpeningMessage() As String
        Dim sText As String
        Try
            sText = TokenDecoder.OpeningBrowserText
        Catch ex As Exception
            sText = ""
        End Try
        Return sText
    End Function

    ''' <summary>Get the message shown when opening a link.</summary>
    Private Function GetDefaultOpeningMessage() As String
        Dim sText As String
        Try
            sText = TokenDecoder.OpeningLinkText
        Catch ex As Exception
            sText = ""
        End Try
        Return sText
    End Function

    ''' <summary>Get the message shown when the browser is not found.</summary>
    Private Function GetBrowserNotFoundMessage(sBrowserPath As String) As String
        Dim sText As String
        Try
            sText = TokenDecoder.BrowserNotFoundText1 & GetBrowserSection() & TokenDecoder.BrowserNotFoundText2 & sBrowserPath
        Catch ex As Exception
            sText = ""
        End Try
        Return sText
    End Function

    ''' <summary>Open a link, with the configured browser if there is one.</summary>
    Public Function LaunchProcess(sProc As String) As Boolean
        Try
            Try
                Dim ini As New IniFile(GetBrowserIniPath())
                ' An empty browser setting opens the link with the system's default handler; a
                ' configured path that does not exist becomes an error message.
                Dim sBrowser As String = ini.ReadString(GetBrowserSection(), GetBrowserKey(), "", True)
                If sBrowser.Trim <> "" Then
                    If System.IO.File.Exists(sBrowser) Then
                        GTA.UI.ShowSubtitle(GetOpeningMessage(), 10000)
                        Process.Start(sBrowser, sProc)
                    Else
                        Throw New Exception(GetBrowserNotFoundMessage(sBrowser))
                    End If
                Else
                    GTA.UI.ShowSubtitle(GetDefaultOpeningMessage(), 10000)
                    Process.Start(sProc)
                End If
            Catch ex As Exception
                ' Clears the 10-second opening subtitle before the error is passed on.
                GTA.UI.ShowSubtitle("")
                ' The outer Catch shows this message and the function returns False.
                Throw New Exception(TokenDecoder.LaunchFailText & ex.Message)
            End Try
            Return True
        Catch ex As Exception
            THelper.showMessage(ex.Message, TokenDecoder.LaunchFailTitle, False, "Ok", True)
        End Try
        Return False
    End Function

    ''' <summary>Show the news menu.</summary>
    Public Sub ShowNewsMenu(Optional bLogin As Boolean = True)
        Try
            Dim menu As New ControlSettings(TokenDecoder.NewsMenuTitle, False)
            Dim newsList As New List(Of String)
            If bLogin Then
                LoadLastSeenId()
                newsList = getNewsList()
                If newsList IsNot Nothing Then
                    For Each strItem As String In newsList
                        If Not oldNews.Contains(strItem) Then oldNews.Add(strItem)
                    Next
                End If
                saveOldNews(newsList, False)

                'Show the newest news at the top of the menu.
                For n As Integer = oldNews.Count - 1 To 0 Step -1
                    Dim strLine As String = oldNews(n)
                    Dim arr As String() = strLine.Split(";"c)
                    If arr.Count >= 2 Then
                        Dim sId As String = arr(0)
                        Dim sTitle As String = arr(1)
                        Dim sSuffix As String = ""
                        If sTitle.Length > 50 Then sSuffix = "..."
                        ' The "..." suffix depends on the length before the cut at "|". Example: a
                        ' 60-character title with "|" at index 20 shows 20 characters plus "...".
                        If sTitle.Contains("|") Then sTitle = sTitle.Substring(0, sTitle.IndexOf("|"))
                        menu.AddItem(sId, sTitle.Substring(0, Math.Min(50, sTitle.Length)) & sSuffix, "", -1)
                        ' The newest id in the history is kept, whatever the order of the loop.
                        lastSeenId = Math.Max(lastSeenId, CInt(sId))
                    End If
                Next
                SaveLastSeenId()
                If menu.Data.itens.Count = 0 Then
                    THelper.showMessage(TokenDecoder.NoNewsText, TokenDecoder.NoNewsTitle, False, "Ok", True)
                    Return
                End If
                menu.AddItem(TokenDecoder.ToggleItemName, TokenDecoder.ToggleItemText, CStr(ToggleFlag), -1).textColor = System.Drawing.Color.FromArgb(255, 154, 232, 255)
                menu.AddItem(TokenDecoder.CloseItemName, TokenDecoder.CloseItemText, "", -1).textColor = System.Drawing.Color.FromArgb(255, 154, 232, 255)
                menu.Show()
                ' Wait(5) yields to the game on each pass; the loop ends on the close item, on
                ' cancel, or when ShowNews returns False.
                Do While True
                    GTA.Script.Wait(5)
                    menu.Draw()
                    If THelper.isButtonJustPressed(THelper.controls.INPUT_FRONTEND_ACCEPT, False) Then
                        If menu.GetSelectedItem().name = TokenDecoder.CloseItemKey Then Exit Do
                        If menu.GetSelectedItem().name = TokenDecoder.ToggleItemKey Then
                            ToggleFlag = Not ToggleFlag
                            menu.GetSelectedItem().value = CStr(ToggleFlag)
                            SaveToggleFlag()
                        Else
                            ' CInt throws if an item name is not numeric, which ends the menu
                            ' through the outer Catch.
                            If Not ShowNews(CInt(menu.GetSelectedItem().name)) Then Exit Do
                        End If
                    Else
                        If THelper.isButtonJustPressed(THelper.controls.INPUT_FRONTEND_CANCEL, False) Then Exit Do
                        If THelper.isButtonJustPressed(THelper.controls.INPUT_FRONTEND_DOWN, False) Then
                            menu.ProcessKey(System.Windows.Forms.Keys.Down)
                        ElseIf THelper.isButtonJustPressed(THelper.controls.INPUT_FRONTEND_UP, False) Then
                            menu.ProcessKey(System.Windows.Forms.Keys.Up)
                        End If
                    End If
                Loop
                menu.Close()
            Else
                ' With bLogin False no menu is shown; only sLastNews is set.
                sLastNews = TokenDecoder.NewsDisabledText
            End If
        Catch ex As Exception
            THelper.showMessage(TokenDecoder.MenuErrorText & ex.Message, TokenDecoder.MenuErrorTitle, False, "Ok", True)
        End Try
    End Sub

    ''' <summary>Save the menu setting.</summary>
    Public Sub SaveToggleFlag()
        Dim ini As New IniFile(GetNewsFilePath())
        ini.WriteBool(TokenDecoder.ToggleSection, TokenDecoder.ToggleKey, ToggleFlag)
    End Sub

    Private Sub downloadNews(ByVal psLink As String, ByVal pHeader As WebHeaderCollection)
        ' Reset first so an unanswered request leaves this default instead of the previous reply.
        sLastNews = TokenDecoder.DownloadingDefault
        UpdateOk = False

        Dim request As WebClient = New WebClient()
        _currentRequest = request
        ' The handler sets UpdateOk only on this request's success, so a failed or cancelled
        ' download leaves the default text and waitForReply waits the full 5 s, and a late reply to an
        ' earlier request is dropped.
        AddHandler request.DownloadStringCompleted, AddressOf DownloadCompleted
        request.Headers = pHeader
        request.DownloadStringAsync(New Uri(psLink))
        GTA.UI.ShowSubtitle(TokenDecoder.DownloadingText, 10000)
    End Sub

    Private Sub DownloadCompleted(sender As Object, e As DownloadStringCompletedEventArgs)
        If sender Is _currentRequest AndAlso Not e.Cancelled AndAlso e.Error Is Nothing Then
            Dim result As String = e.Result
            UpdateOk = True
            sLastNews = result
        End If
    End Sub

    Private Function waitForReply() As String
        'Waiting for update.
        Dim waitStart As Date = Now
        ' Polls for up to 5000 ms in 5 ms steps while the game keeps running.
        While Not UpdateOk AndAlso Now.Subtract(waitStart).TotalMilliseconds < 5000
            GTA.Script.Wait(5)
        End While
        ' Reset so the next call waits for its own reply rather than returning at once.
        UpdateOk = False

        GTA.UI.ShowSubtitle(TokenDecoder.DownloadDoneText, 10)
        Return sLastNews
    End Function

#End Region

End Class
