Imports System.IO
Imports GTA
Imports GTA.Math
Imports ScriptHost

''' <summary>
''' The powers of the player's suit (jobs 12 to 15, 17, 18 and 20), played from their keys in the
''' degraded suit that the failed key check leaves (job 9's refusal path).
''' </summary>
Public Class PowerTests

#Region "Playing"
    ' Starts the script, puts the suit on (Ctrl+1, the key check prompts, accepted) and lets the wait
    ' the wearing does run out.
    Private Sub SuitOn(Optional doubleTapArmed As Boolean = False)
        ' Every test starts from a fresh world through Play.Start.
        Play.Start()
        ' With doubleTapArmed, the App.ini from the first start is edited from False to True, then
        ' the script is restarted with keepFiles so the clean-up does not delete the edited file.
        If doubleTapArmed Then
            Dim ini As String = Path.Combine(Play.Folder, "App.ini")
            File.WriteAllText(ini, File.ReadAllText(ini).Replace(TokenDecoder.DoubleTapSection & "=False", TokenDecoder.DoubleTapSection & "=True"))
            Play.Start(True)
        End If
        Play.WearSuit()
        ' Lets one more frame run; Single then requires exactly one "player model" line, so it
        ' fails both if the suit never went on and if it went on twice.
        Play.Run("wait 0")
        Assert.Contains("player model: ", Play.Said("player model").Single())
    End Sub

    ''' <summary>
    ''' Runs a host creation command and takes the entity with the highest handle as the one just
    ''' made.
    ''' </summary>
    Private Function Add(command As String) As Entity
        Play.Run(command, "wait 0")
        Return Host.Entities.Values.OrderBy(Function(e) e.Handle).Last()
    End Function

    Private ReadOnly Property Player As Ped
        Get
            Return Host.PlayerPed
        End Get
    End Property

    ' The highest the player gets while the commands run, a frame at a time.
    Private Function HighestWhile(ms As Integer) As Single
        ' Samples the height every 20 ms, ms / 20 + 1 times; for example, 1500 gives 76 waits,
        ' about 1.5 s.
        Dim top As Single = Player.Position.Z
        For t As Integer = 0 To ms Step 20
            Play.Run("wait 20")
            top = System.Math.Max(top, Player.Position.Z)
        Next
        Return top
    End Function
#End Region

#Region "Jobs"
    <Fact>
    Public Sub MovementSprintsTheCameraWayAndASuperJumpRisesFliesAndLands()
        SuitOn()
        ' The camera looks along +X, so an 800 ms sprint must carry the player more than 10 m
        ' along X while staying within 1 m of Y = 0.
        Play.Run("camera 100 0 1", "press control INPUT_SPRINT", "wait 800", "release control INPUT_SPRINT", "wait 500")
        Assert.True(Player.Position.X > 10 AndAlso System.Math.Abs(Player.Position.Y) < 1, Player.Position.ToString())
        Dim start As Vector3 = Player.Position
        ' The jump is held for 1.5 s, then forward is held while in the air; the player must rise
        ' above 5, travel more than 5 m along X and be back on the ground.
        Play.Run("press control INPUT_JUMP", "wait 1500", "release control INPUT_JUMP", "press control INPUT_MOVE_UP_ONLY")
        Assert.True(HighestWhile(1500) > 5)
        Play.Run("wait 1500", "release control INPUT_MOVE_UP_ONLY", "wait 300")
        Assert.True(Player.Position.X - start.X > 5, "flew " & (Player.Position - start).ToString())
        Assert.False(Player.IsInAir)
        Assert.NotEmpty(Play.Said("sound file ptJumpSoundName"))
        ' The stomp sound plays as it leaves the ground and again as it lands.
        Assert.True(Play.Said("_SWEETENER03").Count >= 2)
    End Sub

    <Fact>
    Public Sub MeleeChargedReleaseRunsToTheTargetAndStrikesIt()
        SuitOn()
        ' A ped 12 m along Y faces the player; holding reload for 600 ms gives a charged strike,
        ' which must carry the player past Y = 5 and hurt the ped.
        Dim target As Entity = Add("ped a_m_y_ped 0 12 1 180")
        Play.Run("camera 0 12 1", "wait 200", "press control INPUT_RELOAD", "wait 600", "release control INPUT_RELOAD", "wait 2000")
        Assert.True(Player.Position.Y > 5, Player.Position.ToString())
        Assert.NotEmpty(Play.Said("(suit_gold): AttackAnimSet"))
        Assert.True(target.Health < 200)
    End Sub

    <Fact>
    Public Sub GroundSmashFromTheAirDivesAndHitsWhatIsNear()
        SuitOn()
        Dim near As Entity = Add("ped a_m_y_ped 0 60 1 180")
        ' The player is put 60 m up over the origin, and the ped stands 60 m along Y; a tap of
        ' reload in the air must start the smash, land the player, draw the shock wave and hurt
        ' the ped.
        Play.Run("player 0 0 60", "wait 200", "tap control INPUT_RELOAD", "wait 2500")
        Assert.False(Player.IsInAir)
        Assert.NotEmpty(Play.Said("(suit_gold): SmashAnimDictB/SmashAnimNameB"))
        Assert.NotEmpty(Play.Said("particle effect ShockWaveFxAsset/ShockWaveFxName"))
        Assert.True(near.Health < 200)
    End Sub

    <Fact>
    Public Sub GrabTapTakesTheTargetAndTheAttackThrowsIt()
        SuitOn()
        ' A tap of cover attaches the ped to the player; reload aimed at the second ped must
        ' detach it, send it more than 5 m away and hurt the target.
        Dim held As Entity = Add("ped a_m_y_ped 0 12 1 180")
        Play.Run("camera 0 12 1", "wait 200", "tap control INPUT_COVER", "wait 1200")
        Assert.True(held.IsAttachedTo(Player))
        Dim target As Entity = Add("ped a_m_y_ped2 2 10 1 180")
        Play.Run("camera 2 10 1", "wait 300", "tap control INPUT_RELOAD", "wait 800")
        Assert.False(held.IsAttached())
        Assert.True(held.Position.DistanceTo(Player.Position) > 5)
        Assert.True(target.Health < 200)
    End Sub

    <Fact>
    Public Sub GrabHeldLiftsTheTargetByMindAndTheAttackHurlsIt()
        SuitOn()
        Dim held As Entity = Add("ped a_m_y_ped 0 12 1 180")
        ' Holding cover for 500 ms lifts the ped by mind to within 1.5 m of a point 3.5 m over the
        ' player's head, instead of taking it in hand.
        Play.Run("camera 0 12 1", "wait 200", "press control INPUT_COVER", "wait 500", "release control INPUT_COVER", "wait 1500")
        Assert.True(held.Position.DistanceTo(Player.Position + Vector3.WorldUp * 3.5F) < 1.5, held.Position.ToString())
        Dim target As Entity = Add("ped a_m_y_ped2 5 30 1 180")
        ' Holding reload hurls the lifted ped more than 20 m, toward the second ped at (5, 30).
        Play.Run("camera 5 30 1", "wait 300", "press control INPUT_RELOAD", "wait 600", "release control INPUT_RELOAD", "wait 1500")
        Assert.NotEmpty(Play.Said("sound file ptThrowSound"))
        Assert.True(held.Position.DistanceTo(Player.Position) > 20)
        Assert.True(target.Health < 200)
    End Sub

    <Fact>
    Public Sub GloveShootChargesThenFiresTheBeamAtTheAim()
        SuitOn()
        ' Cycles the context control until the subtitle ends with this power's name.
        Play.ChoosePower(TokenDecoder.NameGloveShoot)
        Dim hit As Entity = Add("ped a_m_y_ped 0 15 1 180")
        ' The far ped stands 25 m from the aimed point, outside the hit radius of 10, so its
        ' health must stay at 200.
        Dim far As Entity = Add("ped a_m_y_ped2 25 15 1 180")
        Play.Run("camera 0 15 1", "press control INPUT_ATTACK", "wait 1000")
        Assert.NotEmpty(Play.Said("particle effect HandFxAsset/HandFxName"))
        Assert.NotEmpty(Play.Said("particle effect ExplosionVfx/ExplosionSound"))
        Play.Run("release control INPUT_ATTACK", "wait 1000")
        Assert.NotEmpty(Play.Said("sound file ptChargeReleaseSound"))
        ' Counts the beam effects after release; the same count 300 ms later means the firing
        ' stopped.
        Dim beams As Integer = Play.Said("HandFxName").Count
        Play.Run("wait 300")
        Assert.Equal(beams, Play.Said("HandFxName").Count)
        ' The hit hurts what is within its radius of 10 and nothing beyond.
        Assert.True(hit.Health < 200)
        Assert.Equal(200, far.Health)
    End Sub

    <Fact>
    Public Sub TeleportCarCrashSendsACarThroughAPortalIntoTheTarget()
        SuitOn()
        ' With a ped under the aim, the held attack opens a portal, creates exactly one vehicle,
        ' sounds its horn and hurts the ped.
        Play.ChoosePower(TokenDecoder.NameTeleportCarCrash)
        Dim target As Entity = Add("ped a_m_y_ped 0 15 1 180")
        Play.Run("camera 0 15 1", "wait 300", "press control INPUT_ATTACK", "wait 600", "release control INPUT_ATTACK", "wait 2500")
        Assert.NotEmpty(Play.Said("particle effect IniGateAsset/IniGateName"))
        Assert.Single(Play.Said("created vehicle"))
        Assert.NotEmpty(Play.Said("horn vehicle"))
        Assert.True(target.Health < 200)
    End Sub

    <Fact>
    Public Sub DoubleTapOfAimFreezesTimeAndAnotherOneLetsItGo()
        SuitOn()
        ' Two aim taps 100 ms apart form a double tap; the scale goes to 0.5, then 0.2, and a
        ' second double tap returns it to 1, in exactly that order.
        Play.Run("tap control INPUT_AIM", "wait 100", "tap control INPUT_AIM", "wait 2500")
        Assert.Equal(0.2F, Game.TimeScale)
        Assert.NotEmpty(Play.Said("(suit_gold): TimeStoneRaiseDict/TimeStoneRaiseName"))
        Play.Run("tap control INPUT_AIM", "wait 100", "tap control INPUT_AIM", "wait 2500")
        Assert.Equal(1.0F, Game.TimeScale)
        Assert.Equal({"time scale 0.5", "time scale 0.2", "time scale 1"}, Play.Said("time scale"))
    End Sub

    <Fact>
    Public Sub LampPoleIsTakenInHandSwungThroughThoseNearAndDropped()
        SuitOn()
        ' The prop is given by its model number, 6 m ahead; a tap of cover must attach it to the
        ' player.
        Dim pole As Entity = Add("prop -1063472968 0 6 0.5")
        Play.Run("camera 0 6 0.5", "wait 300", "tap control INPUT_COVER", "wait 1500")
        Assert.True(pole.IsAttachedTo(Player))
        Dim near As Entity = Add("ped a_m_y_ped 1.5 6.5 1")
        ' A second tap swings the pole: the player's heading must reach 360 or more, a full turn,
        ' hurting the ped 1.5 m off the pole and dropping it, with the player left alive.
        Play.Run("tap control INPUT_COVER", "wait 1500")
        Assert.False(pole.IsAttached())
        Assert.True(Player.Heading >= 360, "spun " & Player.Heading.ToString())
        Assert.True(near.Health < 200)
        Assert.True(Player.IsAlive)
    End Sub

    <Fact>
    Public Sub AimingAtAPedShowsTheReticleRedWithTheMarkerOverIt()
        SuitOn()
        Dim target As Entity = Add("ped a_m_y_ped 0 15 1 180")
        Play.Run("camera 0 15 1", "wait 300")
        ' The ped stands at Z 1, so the marker is drawn one metre above it at Z 2, and the reticle
        ' turns red.
        Assert.Contains("texture ptReticleTexture at 623,344 colour 255,0,0,255 | marker UpsideDownCone (0, 15, 2)", Play.Said("shapes drawn: ").Last())
        ' Looking away from the ped must drop both the marker and the red reticle.
        Play.Run("camera 20 -15 1", "wait 300")
        Assert.DoesNotContain("marker", Play.Said("shapes drawn: ").Last())
        Assert.DoesNotContain("255,0,0", Play.Said("shapes drawn: ").Last())
    End Sub
#End Region

#Region "Rules"
    <Fact>
    Public Sub MeleeDamageGrowsWithTheCharge()
        SuitOn()
        ' First a tap on one ped, then a held reload on a second ped placed 6 m beyond where the
        ' player has got to.
        Dim tapped As Entity = Add("ped a_m_y_ped 0 12 1 180")
        Play.Run("camera 0 12 1", "wait 200", "tap control INPUT_RELOAD", "wait 2000")
        ' InvariantCulture keeps a decimal point in the command text whatever the current culture
        ' is.
        Dim held As Entity = Add("ped a_m_y_ped2 8 " & (Player.Position.Y + 6).ToString(Globalization.CultureInfo.InvariantCulture) & " 1 180")
        Play.Run("camera " & String.Join(" ", {held.Position.X, held.Position.Y, 1}.Select(Function(v) v.ToString(Globalization.CultureInfo.InvariantCulture))),
                 "wait 200", "press control INPUT_RELOAD", "wait 1200", "release control INPUT_RELOAD", "wait 2000")
        ' A tap strikes at a fifth of the full charge, a hold of a second or more at all of it.
        Assert.InRange(200 - tapped.Health, 1, 5)
        Assert.True(200 - held.Health >= 30, "held " & held.Health.ToString())
    End Sub

    <Fact>
    Public Sub GroundSmashNeedsTheAir()
        SuitOn()
        ' On the ground the same reload tap that smashes from the air must play no smash
        ' animation.
        Play.Run("tap control INPUT_RELOAD", "wait 1000")
        Assert.Empty(Play.Said("SmashAnimName"))
    End Sub

    <Fact>
    Public Sub JumpHeightGrowsWithTheChargeWhichFiresByItselfAfterTwoAndAHalfSeconds()
        SuitOn()
        ' A tap of jump gives a hop under 2 m; the 3 s hold fires on its own after 2.5 s, so the
        ' jump sound is heard twice before release, and that leap rises above 5.
        Play.Run("tap control INPUT_JUMP")
        Dim hop As Single = HighestWhile(1500)
        Play.Run("press control INPUT_JUMP", "wait 3000")
        Assert.Equal(2, Play.Said("ptJumpSoundName").Count)
        Dim leap As Single = HighestWhile(1000)
        Play.Run("release control INPUT_JUMP")
        Assert.True(hop < 2 AndAlso leap > 5, hop.ToString() & " then " & leap.ToString())
    End Sub

    <Theory>
    <InlineData(True, 0.35F)>
    <InlineData(False, 1.0F)>
    Public Sub AimHeldSlowsTimeOnlyWithDoubleTapArmed(armed As Boolean, scale As Single)
        ' Only with the double tap armed does a held aim slow time, to 0.35; either way, releasing
        ' it gives back 1.
        SuitOn(doubleTapArmed:=armed)
        Play.Run("press control INPUT_AIM", "wait 600")
        Assert.Equal(scale, Game.TimeScale)
        Play.Run("release control INPUT_AIM", "wait 100")
        Assert.Equal(1.0F, Game.TimeScale)
    End Sub

    <Fact>
    Public Sub ABrokenLampPoleIsNotTaken()
        SuitOn()
        Dim pole As Entity = Add("prop -1063472968 0 6 0.5")
        ' A pole with its health at 400 counts as broken: it is not taken, and the player does not
        ' move toward it.
        pole.Health = 400
        Play.Run("camera 0 6 0.5", "wait 300", "tap control INPUT_COVER", "wait 1500")
        Assert.False(pole.IsAttached())
        Assert.True(Player.Position.Y < 1)
    End Sub

    <Fact>
    Public Sub TeleportCarCrashWithNoTargetSendsNothing()
        SuitOn()
        Play.ChoosePower(TokenDecoder.NameTeleportCarCrash)
        ' Nothing is under the default aim, so the charged attack creates no vehicle.
        Play.Run("press control INPUT_ATTACK", "wait 600", "release control INPUT_ATTACK", "wait 1000")
        Assert.Empty(Play.Said("created vehicle"))
    End Sub

    <Fact>
    Public Sub GrabPressedAgainInAMindGrabLetsTheTargetDown()
        SuitOn()
        Dim held As Entity = Add("ped a_m_y_ped 0 12 1 180")
        ' After the mind lift, another tap of cover must set the ped down within 5 m of the
        ' player, not in the air and not thrown, so no throw sound plays.
        Play.Run("camera 0 12 1", "wait 200", "press control INPUT_COVER", "wait 500", "release control INPUT_COVER", "wait 1500")
        Play.Run("tap control INPUT_COVER", "wait 1500")
        Assert.False(held.IsInAir)
        Assert.True(held.Position.DistanceTo(Player.Position) < 5)
        Assert.Empty(Play.Said("ptThrowSound"))
    End Sub
#End Region

End Class
