Imports GTA
Imports GTA.Math
Imports ScriptHost

''' <summary>
''' Jobs 10 and 11: suit wearers spawned from the allies, enemies and killers menus (their suit's key
''' check fails and its prompt is accepted), what each goes for, and their release.
''' </summary>
Public Class AttackBehaviorTests

    Private Const AlliesItem As Integer = 2
    Private Const EnemiesItem As Integer = 3
    Private Const KillersItem As Integer = 4
    Private Const ReleaseAlliesItem As Integer = 5
    Private Const ReleaseEnemiesItem As Integer = 6
    Private Const ReleaseKillersItem As Integer = 7

    Private _mainIndex As Integer

    Public Sub New()
        Play.Start()
        Play.Run("tap F9", "wait 100")
    End Sub

    Private Function WaitFor(condition As Func(Of Boolean), ms As Integer) As Boolean
        For t As Integer = 0 To ms Step 100
            If condition() Then Return True
            Play.Run("wait 100")
        Next
        Return condition()
    End Function

    ' Selects an item of the main menu, which keeps its place between selections.
    Private Sub SelectMain(index As Integer)
        While _mainIndex < index
            Play.Run("tap Down", "wait 60") : _mainIndex += 1
        End While
        While _mainIndex > index
            Play.Run("tap Up", "wait 60") : _mainIndex -= 1
        End While
        Play.Run("tap Return", "wait 100")
    End Sub

    ' The first suit from a spawn menu; the key prompt is accepted, and once the spawn menus take keys
    ' again, back goes to the main menu. Returns the wearer's ped.
    Private Function Spawn(menuItem As Integer) As Ped
        SelectMain(menuItem)
        Play.Run("tap Return", "wait 300", "tap control INPUT_FRONTEND_ACCEPT", "wait 400", "tap Back", "wait 100")
        Return Host.Entities.Values.OfType(Of Ped)().Where(Function(p) Host.ModelName(p.Model.Hash) = "suit_gold").OrderBy(Function(p) p.Handle).Last()
    End Function

    Private Function AddPed(x As Single, y As Single) As Ped
        Return DirectCast(Host.CreateEntity("ped", New Model("thug"), New Vector3(x, y, 1), 0), Ped)
    End Function

    Private Function HasBlip(e As Entity) As Boolean
        Return Host.Blips.Any(Function(b) b.Entity Is e)
    End Function

    <Fact>
    Public Sub AnEnemyJumpsAndSmashesThenDropsInFromAPortalAboveAndGoesForThePlayer()
        Dim enemy As Ped = Spawn(EnemiesItem)
        Assert.True(HasBlip(enemy))
        Assert.Equal(1500, enemy.MaxHealth)
        Assert.True(WaitFor(Function() Play.Said("(suit_gold): SmashAnimDictB/SmashAnimNameB").Any(), 5000), "the enemy did not jump and smash where it arrived")
        Assert.Equal(200, Host.PlayerPed.Health)
        Assert.True(WaitFor(Function() enemy.Position.Z > 50, 6000), "the enemy did not come out of its portal above")
        Assert.True(WaitFor(Function() enemy.Position.Z < 2 AndAlso enemy.Position.DistanceTo(Host.PlayerPed.Position) < 25, 15000), "the enemy did not come down to the player")
    End Sub

    <Fact>
    Public Sub AnAllyComesToThePlayerAndAttacksWhoeverHurtIt()
        Dim ally As Ped = Spawn(AlliesItem)
        Assert.True(WaitFor(Function() ally.Position.DistanceTo(Host.PlayerPed.Position) < 6, 3000), "the ally did not come to the player")
        Dim thug As Ped = AddPed(10, 10)
        Host.Bullet(thug.Position, Host.PlayerPed.Position, 10, thug)
        Assert.True(WaitFor(Function() thug.Health < 200, 10000), "the ally did not attack the one who hurt the player")
    End Sub

    <Fact>
    Public Sub AKillerAttacksThePedBesideIt()
        ' A ped where the killer comes (20 m from the player): the killer starts on it at once. What
        ' it goes on to depends on its random attacks (in the stand-in a run of glove shots can
        ' miss for 20 s), so that is left to the rule below.
        Dim thug As Ped = AddPed(0, 25)
        Dim killer As Ped = Spawn(KillersItem)
        Assert.True(HasBlip(killer))
        Assert.True(WaitFor(Function() thug.Health < 200, 5000), "the killer did not attack the ped beside it")
    End Sub

    <Fact>
    Public Sub AWearersScanForTargetsLeavesOutWhatIsAttached()
        ' The killer's next target comes from this scan around the player: its own hand prop,
        ' attached to it, is never one of them, while a loose prop and the other peds are.
        Dim killer As Ped = Spawn(KillersItem)
        Dim handProp As Entity = Host.CreateEntity("prop", New Model("hand"), killer.Position, 0)
        handProp.AttachTo(killer, 0)
        Dim looseProp As Entity = Host.CreateEntity("prop", New Model("crate"), New Vector3(5, 5, 1), 0)
        Dim thug As Ped = AddPed(0, 33)
        THelper.reloadEntitiesAround(Game.Player.Character, 100, True, True, 100)
        Dim around As List(Of Entity) = THelper.getEntitiesAround()
        Assert.DoesNotContain(around, Function(e) e Is handProp)
        Assert.Contains(around, Function(e) e Is looseProp)
        Assert.Contains(around, Function(e) e Is thug)
    End Sub

    <Fact>
    Public Sub EachReleaseRemovesOnlyItsOwnKind()
        Dim ally As Ped = Spawn(AlliesItem)
        Dim enemy As Ped = Spawn(EnemiesItem)
        Dim killer As Ped = Spawn(KillersItem)
        SelectMain(ReleaseAlliesItem)
        Assert.False(ally.Exists())
        Assert.False(HasBlip(ally))
        Assert.True(enemy.Exists() AndAlso killer.Exists())
        SelectMain(ReleaseEnemiesItem)
        Assert.False(enemy.Exists())
        Assert.True(killer.Exists())
        SelectMain(ReleaseKillersItem)
        Assert.False(killer.Exists())
        Assert.False(HasBlip(killer))
    End Sub

    <Fact>
    Public Sub KillersGoWhenThePlayerRespawnsButAlliesStay()
        Dim ally As Ped = Spawn(AlliesItem)
        Dim killer As Ped = Spawn(KillersItem)
        Host.PlayerPed.Health = 0
        Assert.True(WaitFor(Function() Play.Said("player respawned").Any(), 5000), "the player did not respawn")
        Assert.True(WaitFor(Function() Not killer.Exists(), 2000), "the killer stayed")
        Assert.True(ally.Exists())
    End Sub

    <Fact>
    Public Sub AWearerKilledFromAboveFiveHundredHealthGetsUpButNotFromBelow()
        Dim ally As Ped = Spawn(AlliesItem)
        ally.Health = 0
        Play.Run("wait 200")
        Assert.Equal(1500, ally.Health)
        ally.Health = 400
        Play.Run("wait 200")
        ally.Health = 0
        Play.Run("wait 200")
        Assert.True(ally.IsDead)
        Assert.False(HasBlip(ally))
    End Sub

End Class
