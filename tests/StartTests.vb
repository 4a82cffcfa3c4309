Imports System.IO
Imports ScriptHost

' Jobs 1 to 8: PortalScript's start and its menus, played as the runner plays them.
Public Class StartTests

    ''' <summary>
    ''' Both ini paths sit in Play.Folder; the keys file is named KeysIniPath, with no extension.
    ''' </summary>
    Private Shared ReadOnly Ini As String = Path.Combine(Play.Folder, "App.ini")
    Private Shared ReadOnly KeysIni As String = Path.Combine(Play.Folder, "KeysIniPath")

    <Fact>
    Public Sub LoadReadsTheInisAndBuildsTheMenus()
        Play.Start()
        ' No output line may contain "aborted" after the load.
        Assert.Empty(Play.Said("aborted"))
        ' Missing values are written with their defaults: the settings, the hotkeys, the menu key.
        Dim settings As String = File.ReadAllText(Ini)
        Assert.Contains("FrozenSection=False", settings)
        Assert.Contains("AimHotkey=INPUT_AIM;button_l_trigger", settings)
        ' F9 is written as the default menu key.
        Assert.Contains("NextHotkeySection=F9", File.ReadAllText(KeysIni))
        Play.Run("tap F9", "wait 100")
        ' The menu text joins the title and items with " | " and marks the selected item with ">
        ' ".
        Assert.Contains("> EnabledItemText: True", Play.Menu())
        ' The suit data fills the suits menu.
        Play.Run("tap Down", "wait 100", "tap Return", "wait 100")
        Assert.Contains("AimMenuTitle | > 1 - Gold suit | 2 - Dark suit | 3 - Stone suit | AimBackText", Play.Menu())
    End Sub

    <Fact>
    Public Sub MenuKeyOpensAndClosesAndTheItemsMoveThroughTheSubmenus()
        Play.Start()
        Play.Run("tap F9", "wait 100")
        ' Each submenu opens from its item; its back item (or Escape) returns to the main menu.
        For Each m As String() In {New String() {"TrainItemText", "AimMenuTitle", "tap Up;wait 100;tap Return"},
                                   New String() {"MainItem1Text", "CacheMenuTitle", "tap Up;wait 100;tap Return"},
                                   New String() {"MainItem2Text", "ExtraMenuTitle", "tap Escape"},
                                   New String() {"MainItem3Text", "LogMenuTitle", "tap Up;wait 100;tap Return"}}
            ' Each row holds a main-menu item, its submenu's title and the steps that leave that
            ' submenu; the rows follow the main menu's order, so one Down reaches the next item.
            Play.Run("tap Down", "wait 100")
            Assert.Contains("> " & m(0), Play.Menu())
            Play.Run("tap Return", "wait 100")
            Assert.Contains(m(1) & " | > 1 - Gold suit", Play.Menu())
            ' The steps are stored joined by ';' and split back into the arguments Play.Run takes.
            Play.Run(m(2).Split(";"c))
            Play.Run("wait 100")
            Assert.Contains("> " & m(0), Play.Menu())
        Next
        ' From the last row's item, five more Downs reach the settings item.
        For n As Integer = 1 To 5
            Play.Run("tap Down", "wait 50")
        Next
        Play.Run("tap Return", "wait 100")
        Assert.Contains("SettingsMenuSuffix | > SettingsItem1Text", Play.Menu())
        ' Up from the first settings item selects the back item, and Return goes back to the main
        ' menu with settings still selected.
        Play.Run("tap Up", "wait 100", "tap Return", "wait 100")
        Assert.Contains("> SettingsMenuSuffix", Play.Menu())
        ' The menu key closes the menus from a submenu too.
        Play.Run("tap Return", "wait 100", "tap F9", "wait 600")
        ' The 600 ms wait lets the text clear, so the last output line is "text gone".
        Assert.Equal("text gone", Host.Output.Last())
    End Sub

    <Fact>
    Public Sub MenuKeyWaitsForItsModifierAndTheControllerHasItsButtons()
        Play.Start()
        ' The keys file is replaced by one holding only the modifier, and Start(True) loads again
        ' so that file is read.
        File.WriteAllText(KeysIni, "[PreviousHotkeyKey]" & vbCrLf & "PreviousHotkeySection=ControlKey" & vbCrLf)
        Play.Start(True)
        Play.Run("tap F9", "wait 600")
        ' F9 alone, without its modifier, draws no text in 600 ms.
        Assert.Empty(Play.Said("text drawn"))
        Play.Run("tap ctrl+F9", "wait 100")
        Assert.Contains("> EnabledItemText: True", Play.Menu())
        ' With a controller: both shoulder buttons close and open the menu, A selects.
        Play.Run("pad on", "press control button_l_shoulder", "tap control button_r_shoulder", "wait 600")
        Assert.Equal("text gone", Host.Output.Last())
        ' The same pair opens the menu again, and A on the first item flips Enabled to False.
        Play.Run("tap control button_r_shoulder", "release control button_l_shoulder", "wait 100", "tap control button_a", "wait 100")
        Assert.Contains("> EnabledItemText: False", Play.Menu())
    End Sub

    <Fact>
    Public Sub OpenCommandInTheKeysIniOpensTheMenuWithinASecond()
        Play.Start()
        ' Putting App into the empty CommandSection value is the open command.
        File.WriteAllText(KeysIni, File.ReadAllText(KeysIni).Replace("CommandSection=", "CommandSection=App"))
        Play.Run("wait 1100")
        Assert.Contains("> EnabledItemText: True", Play.Menu())
        ' The command is removed from the file once it has been read.
        Assert.DoesNotContain("CommandSection=App", File.ReadAllText(KeysIni))
    End Sub

    <Fact>
    Public Sub EnabledIsSavedShownAndReadBack()
        Play.Start()
        Play.Run("tap F9", "wait 100", "tap Return", "wait 100")
        Assert.Contains("> EnabledItemText: False", Play.Menu())
        ' Start(True) loads again from the saved files, and the menu still shows False.
        Play.Start(True)
        Play.Run("tap F9", "wait 100")
        Assert.Contains("> EnabledItemText: False", Play.Menu())
        ' While disabled, Ctrl and a suit's key do nothing.
        Play.Run("tap F9", "wait 100", "tap ctrl+D1", "wait 300")
        Assert.Empty(Play.Said("SuitPrompt"))
    End Sub

    <Fact>
    Public Sub SettingsTogglesAreSavedShownAndReadBack()
        Play.Start()
        ' Up from the main menu's first item wraps to settings, its last item.
        Play.Run("tap F9", "wait 100", "tap Up", "wait 100", "tap Return", "wait 100")
        Play.Run("tap Down", "tap Down", "wait 100", "tap Return", "wait 100")
        ' Each number is how many Downs lead to the next toggle, which Return flips; together with
        ' the steps below, these set the eight values checked afterwards.
        For Each i As Integer In {3, 1, 1, 1, 1}
            For n As Integer = 1 To i
                Play.Run("tap Down", "wait 50")
            Next
            Play.Run("tap Return", "wait 100")
        Next
        ' Reverse and mass kill show their message, which the player accepts.
        Play.Run("tap Down", "tap Down", "tap Down", "wait 100", "tap Return", "wait 200", "tap control INPUT_FRONTEND_ACCEPT", "wait 400")
        Play.Run("tap Down", "wait 100", "tap Return", "wait 200", "tap control INPUT_FRONTEND_ACCEPT", "wait 400")
        Play.Run("tap Down", "wait 100", "tap Return", "wait 100")
        Assert.Single(Play.Said("ReverseOffMessage"))
        Assert.Single(Play.Said("MassKillOnMessage"))
        Dim expected As String() = {"FrozenItemText: True", "ShowHudItemText: False", "HotkeysEnabledItemText: False", "AutoSpawnItemText: False",
                                    "DoubleTapItemText: True", "ReversingItemText: False", "AutoBrakeItemText: True", "DoorsLockedItemText: False"}
        For Each e As String In expected
            Assert.Contains(e, Play.Menu())
        Next
        Play.Start(True)
        Play.Run("tap F9", "wait 100", "tap Up", "wait 100", "tap Return", "wait 100")
        ' After the reload the status item reads StatusArmed; Up then leaves it before the eight
        ' toggles are checked as saved.
        Assert.Contains("StatusItemText: StatusArmed", Play.Menu())
        Play.Run("tap Up", "wait 100")
        For Each e As String In expected
            Assert.Contains(e, Play.Menu())
        Next
    End Sub

    <Fact>
    Public Sub SettingsNumbersAreAdjustedSavedShownAndReadBack()
        Play.Start()
        Play.Run("tap F9", "wait 100", "tap Up", "wait 100", "tap Return", "wait 100")
        ' The sound method toggles, shows and is read back.
        Play.Run("tap Down", "wait 100", "tap Return", "wait 100")
        ' One Return on the sound method moves it to 2.
        Assert.Contains("> SoundMethodItemText: 2", Play.Menu())
        ' The aim distance does not go below 0.
        Play.Run("tap Down", "tap Down", "wait 100", "tap Return", "wait 100", "tap Left", "wait 100", "tap Return", "wait 300")
        Assert.Single(Play.Said("AimDistanceTitle | -10"))
        ' Two Right steps on the aim height item bring it to 20.
        Play.Run("tap Down", "wait 100", "tap Return", "wait 100", "tap Right", "wait 100", "tap Right", "wait 100", "tap Return", "wait 300")
        Assert.Contains("AimDistanceItemText: 0 | > AimHeightItemText: 20 |", Play.Menu())
        For n As Integer = 1 To 6
            Play.Run("tap Down", "wait 50")
        Next
        ' Six Downs reach the throttle step, which one Right step brings to 10.25; the next item,
        ' the throttle limit, is lowered one step to -10.
        Play.Run("tap Return", "wait 100", "tap Right", "wait 100", "tap Return", "wait 300")
        Play.Run("tap Down", "wait 100", "tap Return", "wait 100", "tap Left", "wait 100", "tap Return", "wait 300")
        ' Escape leaves a number as it was.
        Play.Run("tap Return", "wait 100", "tap Left", "wait 100", "tap Escape", "wait 300")
        ' The Left step taken before Escape is dropped, so the throttle limit stays -10.
        Assert.Contains("ThrottleStepItemText: 10.25 | > ThrottleLimitItemText: -10 |", Play.Menu())
        ' Each of these numbers is then read back after Start(True).
        Play.Start(True)
        Play.Run("tap F9", "wait 100", "tap Up", "wait 100", "tap Return", "wait 100")
        For Each e As String In {"SoundMethodItemText: 2 |", "AimDistanceItemText: 0 |", "AimHeightItemText: 20 |", "ThrottleStepItemText: 10.25 |", "ThrottleLimitItemText: -10"}
            Assert.Contains(e, Play.Menu())
        Next
    End Sub

    <Fact>
    Public Sub HotkeyEditorRebindsAndSaves()
        Play.Start()
        ' Settings is opened, then its first item opens the hotkey list.
        Play.Run("tap F9", "wait 100", "tap Up", "wait 100", "tap Return", "wait 100", "tap Return", "wait 100")
        Play.Run("tap Down", "wait 100", "tap Return", "wait 100")
        ' "..." marks the item that is waiting for a key.
        Assert.Contains("> ThrottleDownHotkey: ...", Play.Menu())
        Play.Run("tap K", "wait 100")
        ' Only the keyboard part changes to K; the controller part, button_l_stick_d, is kept.
        Assert.Contains("> ThrottleDownHotkey: K;button_l_stick_d", Play.Menu())
        ' Escape while a key is awaited keeps the binding; Escape in the list goes back to the settings.
        Play.Run("tap Down", "wait 100", "tap Return", "wait 100", "tap Escape", "wait 100")
        Assert.Contains("> BrakeHotkey: INPUT_MOVE_LEFT_ONLY;button_l_stick_l", Play.Menu())
        Play.Run("tap Escape", "wait 100")
        Assert.Contains("SettingsMenuSuffix | > SettingsItem1Text", Play.Menu())
        ' The new binding is in App.ini once the list is left.
        Assert.Contains("ThrottleDownHotkey=K;button_l_stick_d", File.ReadAllText(Ini))
    End Sub

    <Fact>
    Public Sub InfoShowsTheLinesAndHoldingLExportsThemFirst()
        Dim export As String = Path.Combine(Play.Folder, "App.txt")
        Play.Start()
        ' The lines are shown until the player leaves them: the commands go in as he reads.
        Play.Run("tap F9", "wait 100", "tap Up", "wait 100", "tap Up", "wait 100", "tap Return", "wait 100",
                 "tap control INPUT_FRONTEND_DOWN", "wait 100", "tap control INPUT_FRONTEND_CANCEL", "wait 300")
        Assert.NotEmpty(Play.Said("InfoFileName | > InfoLine1 | InfoLine2"))
        Assert.NotEmpty(Play.Said("InfoFileName | InfoLine1 | > InfoLine2"))
        ' Viewing the lines alone writes no export file.
        Assert.False(File.Exists(export))
        ' Holding L while Return opens info exports the lines first; accept then leaves them.
        Play.Run("press L", "tap Return", "wait 100", "release L", "tap control INPUT_FRONTEND_ACCEPT", "wait 300")
        Assert.Single(Play.Said("notification: " & export))
        ' The export must hold exactly 79 lines.
        Assert.Equal(79, File.ReadAllLines(export).Length)
        ' Leaving info returns to the main menu with MainItem7Text selected.
        Assert.Contains("> MainItem7Text", Play.Menu())
    End Sub

    <Fact>
    Public Sub StoneEditorMovesSizesPicksSavesResetsAndLeaves()
        Dim suitIni As String = Path.Combine(Play.Folder, "suit1.ini")
        Play.Start()
        ' Without a suit on, the editor does not open.
        Play.Run("tap F9", "wait 100", "tap Up", "wait 100", "tap Return", "wait 100", "tap Up", "wait 100", "tap Up", "wait 100", "tap Return", "wait 200",
                 "tap control INPUT_FRONTEND_ACCEPT", "wait 300", "tap F9", "wait 100")
        ' The message appears exactly once.
        Assert.Single(Play.Said("NoCarriageMessage"))
        Play.WearSuit()
        Play.Run("tap F9", "wait 100", "tap Return", "wait 100", "tap Return", "wait 300")
        ' With the suit on, the editor shows the first stone's offset, its glow size and the help
        ' line.
        Assert.Contains("MindOffsetLabel(0.26, -0.03, 0.03) | MindGlowSizeLabel1 | HelpLine1", Play.Menu())
        ' NumPad7 held together with Add changes both the first stone's offset and its size.
        Play.Run("press NumPad7", "press Add", "wait 100", "release NumPad7", "release Add", "wait 100")
        ' The right control selects the next stone, which NumPad9 then moves away from where it
        ' was made.
        Play.Run("tap control INPUT_FRONTEND_RIGHT", "wait 100", "press NumPad9", "wait 100", "release NumPad9", "wait 100")
        Assert.DoesNotContain("SoulOffsetLabel(0.26, -0.02, 0.03)", Play.Menu())
        ' Ctrl+S saves, and the 1100 ms wait covers the save message.
        Play.Run("press ctrl+S", "wait 100", "release ctrl+S", "wait 1100")
        Assert.Single(Play.Said("subtitle: SaveMessage"))
        Dim saved As String() = File.ReadAllLines(suitIni)
        ' None of the saved lines keeps an old value, so both stones' changes reached suit1.ini.
        Assert.DoesNotContain("GloveOffsetKeyMind=0.26;-0.03;0.03", saved)
        Assert.DoesNotContain("GloveSizeKeyMind=1", saved)
        Assert.DoesNotContain("GloveOffsetKeySoul=0.26;-0.018;0.03", saved)
        ' Reload puts the selected stone back where it was made, and saves it.
        Play.Run("tap control INPUT_RELOAD", "wait 100")
        ' The reload control restores the selected stone. The stored -0.018 is shown rounded to
        ' two places as -0.02.
        Assert.Contains("SoulOffsetLabel(0.26, -0.02, 0.03)", Play.Menu())
        ' Restoring the stone also writes it back to suit1.ini.
        Assert.Contains("GloveOffsetKeySoul=0.26;-0.018;0.03", File.ReadAllLines(suitIni))
        ' The portal the editor opened may still be closing at the player's spot; its prompt goes with it.
        Play.Run("tap control INPUT_FRONTEND_CANCEL", "wait 1000")
        ' Cancelling leaves the editor: the last text line is "text gone", and the player is no
        ' longer frozen.
        Assert.Equal("text gone", Host.Output.Last(Function(l) l.StartsWith("text ")))
        Assert.False(Host.PlayerPed.FreezePosition)
    End Sub

End Class
