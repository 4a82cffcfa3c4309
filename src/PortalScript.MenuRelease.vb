' Part of the portal script class that requests the core particle asset, holds an empty
' secondary-entity step and releases its menus.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports GTA.NaturalMotion

Partial Public Class PortalScript
    Inherits GTA.Script

    Private Sub LoadParticleEffect()
        THelper.ptfx_requestAsset(TokenDecoder.PtfxCore)
    End Sub

    Private Sub SyncSecondaryEntity()
    End Sub

    Private Sub ReleaseMenus()
        ' SettingsMenu and _suitsMenu may be Nothing; they are then skipped.
        If SettingsMenu IsNot Nothing Then SettingsMenu.Release()
        If _suitsMenu IsNot Nothing Then _suitsMenu.Release()
        ' Unlike the settings and suits menus, these three are not checked for Nothing, so each
        ' must exist before ReleaseMenus runs.
        _alliesMenu.Release()
        _enemiesMenu.Release()
        _killersMenu.Release()
        ' The main menu is released last, after every other menu.
        MainMenu.Release()
    End Sub

End Class
