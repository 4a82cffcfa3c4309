Imports ScriptHost
Imports GTA
Imports GTA.Math

' Jobs 16 and 17: portals and the special attacks of the player's suit, played from their keys.
Public Class SpecialAttackTests

    ' A fresh load, then the suit is put on from its key: its key check fails, the prompt is
    ' accepted and the degraded suit is worn.
    Private Shared Sub WearSuit()
        ' Start comes before WearSuit, so the suit goes on over a freshly loaded player; the
        ' waypoint portal test makes the two calls itself so it can set the ground between them.
        Play.Start()
        Play.WearSuit()
    End Sub

    ' The special attack (the attack control) charged for ms, then released.
    Private Shared Sub ChargeAndRelease(ms As Integer)
        ' The charge time is the wait between press and release. Steal soul is held 2500 ms and
        ' checked right after release, while meteor rain and mass kill add a further wait before
        ' their checks.
        Play.Run("press control INPUT_ATTACK", "wait " & ms, "release control INPUT_ATTACK")
    End Sub

    Private Shared Function Named(model As String) As Entity
        ' Maps each entity's model hash back to a name through Host.ModelName and returns the
        ' first match, or Nothing when none matches. A test that then reads Position or IsDead of
        ' a missing entity fails with a null reference rather than an assertion. The peds in a
        ' test have distinct models, so each name finds one ped.
        Return Host.Entities.Values.FirstOrDefault(Function(e) Host.ModelName(e.Model.Hash) = model)
    End Function

    ' The position that a printed line ends with: "explosion at (x, y, z)".
    Private Shared Function At(line As String) As Vector3
        ' Keeps the text after the last '(' and trims the closing ')', then splits on commas and
        ' parses each part with the invariant culture, so '.' is the decimal point on any machine.
        ' For "explosion at (1.5, 30, 0)" the parts are "1.5", " 30" and " 0"; Single.Parse
        ' accepts the leading spaces.
        Dim n As Single() = line.Substring(line.LastIndexOf("("c) + 1).TrimEnd(")"c).Split(","c).Select(Function(t) Single.Parse(t, Globalization.CultureInfo.InvariantCulture)).ToArray()
        ' A line with fewer than three numbers raises IndexOutOfRangeException; any numbers after
        ' the third are ignored.
        Return New Vector3(n(0), n(1), n(2))
    End Function

    Private Shared Function Marker() As Boolean
        ' True when any item drawn in the last frame is a DebugSphere marker; the black hole tests
        ' use it to tell whether the hole is still shown.
        Return Host.DrawnLastFrame.Any(Function(d) d.StartsWith("marker DebugSphere"))
    End Function

#Region "Jobs"

    <Fact>
    Public Sub PortalKeyOpensAPortalToTheGroundAheadThatCarriesWhatEntersUntilAimAndResetRemoveIt()
        WearSuit()
        ' The camera aims at the ground 12 m ahead before the portal key is tapped; the 2500 ms
        ' wait gives the portal time to open before it is checked.
        Play.Run("camera 0 12 0", "wait 100", "tap control INPUT_REPLAY_TOOLS", "wait 2500")
        ' Exactly one output line names DestGateAsset, so the far end's effect was started once.
        Assert.Single(Play.Said("DestGateAsset"))
        Play.Run("prop prop_box 0 3 1", "wait 300")
        ' A box dropped at (0, 3, 1), near the player, must come out within 1 m of (0, 12, 0.5),
        ' resting on the ground at the aimed end.
        Assert.True(Named("prop_box").Position.DistanceTo(New Vector3(0, 12, 0.5)) < 1)
        ' The aim goes back to the far end before the delete control resets the portal.
        Play.Run("camera 0 12 1", "wait 100", "tap control INPUT_FRONTEND_DELETE", "wait 1500")
        Assert.Contains("PortalPrefix", Play.Said("text drawn: ").Last())
        ' After the reset, no active particle effect may use an asset whose name ends in
        ' GateAsset.
        Assert.DoesNotContain(Host.Particles, Function(p) p.Active AndAlso p.Asset.EndsWith("GateAsset"))
    End Sub

    <Fact>
    Public Sub MeteorRainFallsOnTheTargetAndKillsIt()
        WearSuit()
        Play.Run("ped a_m_y_1 0 15 0")
        Play.ChoosePower("NameMeteorRain")
        ChargeAndRelease(1500)
        Play.Run("wait 2500")
        Assert.NotEmpty(Play.Said("explosion at"))
        ' The ped stands 15 m ahead and nothing is aimed, so the rain must find it as its target.
        Assert.True(Named("a_m_y_1").IsDead)
    End Sub

    <Fact>
    Public Sub StealSoulDrainsTheTargetWhileItsSoulHealsThePlayer()
        WearSuit()
        Play.Run("ped a_m_y_1 0 8 0")
        Play.ChoosePower("NameStealSoul")
        ChargeAndRelease(2500)
        Assert.True(Named("a_m_y_1").IsDead)
        ' The player's health must end above 2000, which is more than the gold suit's maximum
        ' checked in SuitTests.
        Assert.True(Host.PlayerPed.Health > 2000)
    End Sub

    <Fact>
    Public Sub TurnIntoStoneCoversTheTargetInRockThenShattersIt()
        WearSuit()
        Play.Run("ped a_m_y_1 0 8 0")
        Play.ChoosePower("NameTurnIntoStone")
        ChargeAndRelease(1500)
        ' Exactly 19 props with model number 736590427 are created around the target.
        Assert.Equal(19, Play.Said("created prop").Where(Function(l) l.Contains("(736590427)")).Count())
        Play.Run("wait 1000")
        ' After the extra second the same 19 props are deleted, so counting both sides shows that
        ' none are left behind.
        Assert.Equal(19, Play.Said("deleted prop").Where(Function(l) l.Contains("(736590427)")).Count())
        Assert.True(Named("a_m_y_1").IsDead)
        Assert.False(Named("a_m_y_1").IsVisible)
    End Sub

    <Fact>
    Public Sub TurnIntoWaterBurstsTheTarget()
        WearSuit()
        Play.Run("ped a_m_y_1 0 8 0")
        Play.ChoosePower("NameTurnIntoWater")
        ChargeAndRelease(1000)
        Assert.True(Named("a_m_y_1").IsDead)
        Assert.False(Named("a_m_y_1").IsVisible)
        ' No output line names the stone prop's model number, so water leaves no rock around the
        ' target.
        Assert.Empty(Play.Said("(736590427)"))
    End Sub

    <Fact>
    Public Sub TurnIntoAnimalBurstsTheTarget()
        WearSuit()
        Play.Run("ped a_m_y_1 0 8 0")
        Play.ChoosePower("NameTurnIntoAnimal")
        ChargeAndRelease(1000)
        Assert.True(Named("a_m_y_1").IsDead)
        Assert.False(Named("a_m_y_1").IsVisible)
    End Sub

    <Fact>
    Public Sub BlackHoleSitsOnTheAimedGroundUntilAimAndResetRemoveIt()
        WearSuit()
        Play.Run("camera 0 5 0")
        Play.ChoosePower("NameBlackHole")
        ChargeAndRelease(1000)
        ' After the hole is placed, the aim moves to (0, 5, 1.3); the marker must still be drawn,
        ' so the hole stays put while the aim moves.
        Play.Run("wait 500", "camera 0 5 1.3", "wait 100")
        Assert.True(Marker())
        Assert.Contains(Host.DrawnLastFrame, Function(d) d.Contains("BlackHolePrefix"))
        ' The delete control is what removes the hole, checked by the marker being gone a frame
        ' later.
        Play.Run("tap control INPUT_FRONTEND_DELETE", "wait 100")
        Assert.False(Marker())
    End Sub

    <Fact>
    Public Sub MassKillSnapTakesHalfOfThePeds()
        WearSuit()
        ' Two peds stand 10 m to either side on x, and neither is aimed at.
        Play.Run("ped a_m_y_1 10 0 0", "ped a_m_y_2 -10 0 0")
        Play.ChoosePower("NameMassKill")
        ChargeAndRelease(500)
        Play.Run("wait 5500")
        Dim peds As Entity() = {Named("a_m_y_1"), Named("a_m_y_2")}
        ' Exactly one ped is dead and hidden and exactly one is alive, so half of two peds, one,
        ' is taken.
        Assert.Single(peds, Function(p) p.IsDead AndAlso Not p.IsVisible)
        Assert.Single(peds, Function(p) p.IsAlive)
    End Sub

#End Region

#Region "Portals"

    <Fact>
    Public Sub PortalKeyAimedAtTheWaypointOpensThePortalThere()
        ' The ground at height 5: the portal's ground search takes height 0 for no ground.
        Play.Start()
        ' The ground is raised to 5 before the suit goes on.
        Play.Run("ground 5")
        Play.WearSuit()
        ' The waypoint and the camera both point at (60, 0, 5), 60 m from the player.
        Play.Run("waypoint 60 0 5", "camera 60 0 5", "wait 100", "tap control INPUT_REPLAY_TOOLS", "wait 2500")
        Play.Run("prop prop_box 0 3 6", "wait 1000")
        ' The box dropped at height 6 must land within 1 m of (60, 0, 5.5), 0.5 above the raised
        ' ground; on failure the message prints where it actually is.
        Assert.True(Named("prop_box").Position.DistanceTo(New Vector3(60, 0, 5.5)) < 1, Named("prop_box").Position.ToString())
    End Sub

    <Fact>
    Public Sub WhatEntersTheFarEndLeavesByTheNearEnd()
        WearSuit()
        Play.Run("camera 0 12 0", "wait 100", "tap control INPUT_REPLAY_TOOLS", "wait 2500")
        Play.Run("prop prop_box 0 12 1", "wait 300")
        ' This is the reverse of the first portal test: a box dropped at the far end must come out
        ' near the player at (0, 3, 0.5).
        Assert.True(Named("prop_box").Position.DistanceTo(New Vector3(0, 3, 0.5)) < 1)
    End Sub

    <Fact>
    Public Sub PortalKeyInTheAirTakesThePlayerAboveTheTarget()
        WearSuit()
        ' The jump is held 500 ms and followed by 200 ms, so the portal key is tapped while the
        ' player is still in the air.
        Play.Run("ped a_m_y_1 0 40 0", "camera 0 40 1", "press control INPUT_JUMP", "wait 500", "release control INPUT_JUMP", "wait 200")
        Play.Run("tap control INPUT_REPLAY_TOOLS", "wait 1000")
        ' The player must end within 5 m of the target's spot.
        Assert.True(Host.PlayerPed.Position.DistanceTo(New Vector3(0, 40, 0)) < 5)
    End Sub

#End Region

#Region "Rules of the attacks"

    <Fact>
    Public Sub MeteorRainWithNoTargetFallsOnTheAimedGround()
        WearSuit()
        Play.Run("camera 0 30 0")
        Play.ChoosePower("NameMeteorRain")
        ChargeAndRelease(1000)
        Play.Run("wait 2000")
        ' The first printed explosion, parsed by At, must fall within 10 m of the aimed ground at
        ' (0, 30, 0).
        Assert.True(At(Play.Said("explosion at ").First()).DistanceTo(New Vector3(0, 30, 0)) < 10)
    End Sub

    <Fact>
    Public Sub BlackHoleFollowsItsTargetSwallowsItAndCollapses()
        WearSuit()
        Play.Run("ped a_m_y_1 0 15 0")
        Play.ChoosePower("NameBlackHole")
        ChargeAndRelease(1000)
        Play.Run("wait 1000")
        Assert.True(Named("a_m_y_1").IsDead)
        Assert.False(Named("a_m_y_1").IsVisible)
        ' With the ped swallowed, the marker is gone, so the hole collapsed by itself without the
        ' delete control.
        Assert.False(Marker())
    End Sub

    <Fact>
    Public Sub MassKillAimedAtAPedTakesThatPedAlone()
        WearSuit()
        ' Only a_m_y_1 is aimed at, through the camera at (0, 10, 1).
        Play.Run("ped a_m_y_1 0 10 0", "ped a_m_y_2 -10 0 0", "camera 0 10 1")
        Play.ChoosePower("NameMassKill")
        ChargeAndRelease(500)
        Play.Run("wait 5500")
        Assert.False(Named("a_m_y_1").IsVisible)
        Assert.True(Named("a_m_y_2").IsAlive)
        ' No animation line names a_m_y_2, so the snap never touched it.
        Assert.DoesNotContain(Play.Said("animation ped"), Function(l) l.Contains("(a_m_y_2)"))
    End Sub

    <Fact>
    Public Sub OnlyWaterTakesAPropAimedAtStoneLeavesIt()
        WearSuit()
        Play.Run("prop prop_box 0 8 1", "camera 0 8 1")
        Play.ChoosePower("NameTurnIntoStone")
        ChargeAndRelease(1000)
        ' Stone leaves the box visible.
        Assert.True(Named("prop_box").IsVisible)
        Play.ChoosePower("NameTurnIntoWater")
        ChargeAndRelease(1000)
        ' Water, on the same box, hides it.
        Assert.False(Named("prop_box").IsVisible)
    End Sub

#End Region

End Class
