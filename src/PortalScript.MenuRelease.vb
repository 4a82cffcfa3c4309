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

    Private Sub ReleaseEntities()
        ' BackupHandle and _aimMenu may be Nothing; they are then skipped.
        If BackupHandle IsNot Nothing Then BackupHandle.Release()
        If _aimMenu IsNot Nothing Then _aimMenu.Release()
        ' Unlike the two above, these four are released unchecked, so each must be assigned before
        ' this runs.
        _cacheHandle.Release()
        _extraEntity.Release()
        _logHandle.Release()
        MainEntity.Release()
    End Sub

End Class
