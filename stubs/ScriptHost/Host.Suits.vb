' Stand-in for the script host's Player.ChangeModel, which the suits call (src/GameData.vb): the player's
' ped gives way to a new ped of the given model, where the old one stood and facing its way.
Imports ScriptHost

Namespace GTA

    Public Partial Class Player
        Public Sub ChangeModel(model As Model)
            Dim old As Ped = Host.PlayerPed
            Host.PlayerPed = DirectCast(Host.CreateEntity("ped", model, old.Position, old.Heading, False), Ped)
            Host.Say("player model: " & Host.Describe(Host.PlayerPed))
            Host.DeleteEntity(old)
        End Sub
    End Class

End Namespace
