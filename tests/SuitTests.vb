Imports System.IO
Imports GTA
Imports ScriptHost

' Jobs 9, 19 and 20: the player's suit on and off, the choice of power, the aim camera and reticle.
Public Class SuitTests

    <Fact>
    Public Sub SuitGoesOnFromTheMenuAfterTheKeyPromptAndOffWithCtrlAndItsKey()
        Play.Start()
        ' Down and Return open the suits menu, Return picks the first suit, and accept answers the
        ' key prompt.
        Play.Run("tap F9", "wait 100", "tap Down", "wait 100", "tap Return", "wait 100", "tap Return", "wait 200", "tap control INPUT_FRONTEND_ACCEPT", "wait 1500")
        ' The prompt wraps the key it read between its start and end markers, followed by its
        ' buttons.
        Assert.Single(Play.Said("SuitPromptStartSuitPromptEnd | [Ok]   [X]"))
        Assert.Equal("suit_gold", Host.ModelName(Host.PlayerPed.Model.Hash))
        ' The suit's own health (the gold suit's maxHealth).
        Assert.Equal({2000, 2000}, {Host.PlayerPed.MaxHealth, Host.PlayerPed.Health})
        ' Ctrl with the first suit's key, the same key the menu check in StartTests uses, takes
        ' the suit off.
        Play.Run("tap F9", "wait 100", "tap ctrl+D1", "wait 1500")
        Assert.Equal("player", Host.ModelName(Host.PlayerPed.Model.Hash))
        Assert.Equal(200, Host.PlayerPed.MaxHealth)
        ' Taking the suit off restores the player model with a maximum of 200 and health 100.
        Assert.Equal(100, Host.PlayerPed.Health)
    End Sub

    <Fact>
    Public Sub SuitKeyCheckFailsOnAWrongKeyAndADeclinedPromptLeavesThePlayerAsHeIs()
        Play.Start()
        ' Writes a second suit file whose key is "wrong"; Start(True) then reads it.
        File.WriteAllText(Path.Combine(Play.Folder, "suit2.ini"), "[suit]" & vbCrLf & "senhasuit=wrong" & vbCrLf)
        Play.Start(True)
        ' Ctrl+D2 raises the prompt for that suit, and cancel declines it.
        Play.Run("tap ctrl+D2", "wait 200", "tap control INPUT_FRONTEND_CANCEL", "wait 300")
        ' The prompt shows the wrong key between its markers.
        Assert.Single(Play.Said("SuitPromptStartwrongSuitPromptEnd"))
        Assert.Equal("player", Host.ModelName(Host.PlayerPed.Model.Hash))
        ' No model change is logged, so the player is left as he was.
        Assert.Empty(Play.Said("player model:"))
    End Sub

    <Fact>
    Public Sub NextPowerIsSelectedShownSavedAndReadBack()
        Play.Start()
        Play.WearSuit()
        Play.Run("tap control INPUT_CONTEXT", "wait 100")
        ' The first press of the context control selects meteor rain.
        Assert.Single(Play.Said("subtitle: PowerPrefixNameMeteorRain"))
        Play.Start(True)
        Play.WearSuit()
        Play.Run("tap control INPUT_CONTEXT", "wait 100")
        ' After a reload the next press gives steal soul, the power after meteor rain, so the
        ' choice was saved.
        Assert.Single(Play.Said("subtitle: PowerPrefixNameStealSoul"))
    End Sub

    <Fact>
    Public Sub AimCameraPresetsAndWheelDistanceAreSavedAndReadBack()
        Play.Start()
        ' Camera mode 1 (settings), then the suit.
        Play.Run("tap F9", "wait 100", "tap Up", "wait 100", "tap Return", "wait 100", "tap Down", "tap Down", "wait 100", "tap Return", "wait 100", "tap F9", "wait 100")
        Play.WearSuit()
        Assert.NotEmpty(Play.Said("scripted camera"))
        Dim preset4 As Single = CameraDistance()
        Play.Run("tap control INPUT_NEXT_CAMERA", "wait 100")
        Dim preset5 As Single = CameraDistance()
        Play.Run("tap control INPUT_CELLPHONE_SCROLL_FORWARD", "wait 100")
        Dim wheeled As Single = CameraDistance()
        ' Each step moves the camera farther out: the next preset is farther than the first, and
        ' the wheel adds more distance.
        Assert.True(preset4 < preset5 AndAlso preset5 < wheeled)
        Play.Start(True)
        Play.WearSuit()
        ' After the reload, the wheeled distance comes back to two decimal places.
        Assert.Equal(wheeled, CameraDistance(), 2)
        ' Camera mode 0: back to the gameplay camera.
        Play.Run("tap F9", "wait 100", "tap Up", "wait 100", "tap Return", "wait 100", "tap Down", "tap Down", "wait 100", "tap Return", "tap Return", "wait 100", "tap F9", "wait 100")
        Assert.Equal("gameplay camera", Host.Output.Last(Function(l) l.EndsWith(" camera")))
    End Sub

    <Fact>
    Public Sub ReticleTurnsToATargetAWaypointAndALampPole()
        Play.Start()
        Play.WearSuit()
        Assert.Contains(Host.DrawnLastFrame, Function(d) d.StartsWith("texture ptReticleTexture"))
        ' With nothing aimed, only the reticle texture is drawn, with no marker and no label.
        Assert.DoesNotContain(Host.DrawnLastFrame, Function(d) d.StartsWith("marker") OrElse d.StartsWith("texture ptReticleLabelTexture"))
        Play.Run("waypoint 0 300 0", "wait 200")
        ' A waypoint adds the label texture.
        Assert.Contains(Host.DrawnLastFrame, Function(d) d.StartsWith("texture ptReticleLabelTexture"))
        ' A lamp pole aimed at is marked (a ped: PowerTests).
        Play.Run("prop -1063472968 0 8 1", "camera 0 8 1", "wait 300")
        ' Aiming at the prop with model number -1063472968 draws an UpsideDownCone marker at its
        ' spot, (0, 8).
        Assert.Contains(Host.DrawnLastFrame, Function(d) d.StartsWith("marker UpsideDownCone (0, 8,"))
    End Sub

    ' How far the scripted camera stands from the player.
    Private Shared Function CameraDistance() As Single
        ' World.RenderingCamera is whichever camera is rendering, so this measures the scripted
        ' camera only while it is active.
        Return World.RenderingCamera.Position.DistanceTo(Host.PlayerPed.Position)
    End Function

End Class
