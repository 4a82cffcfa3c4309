Imports GTA

Partial Public Class PortalScript
    Inherits Script

    Private Shared _cameraMode As Integer

    ''' <summary>
    ''' Checks at most once a second. The timer is reset before the file is read, so a failed or
    ''' unmatched read waits a full second before retrying.
    ''' </summary>
    Private Sub CheckRefresh()
        Dim current As DateTime = Now
        Dim elapsed As TimeSpan = current.Subtract(_lastRefresh)
        If elapsed.TotalMilliseconds > 1000.0R Then
            _lastRefresh = Now
            If _keysIni.ReadString(TokenDecoder.CommandSection, TokenDecoder.CommandKey, "", True) = THelper.getScriptname() Then
                _keysIni.WriteRawValue(TokenDecoder.ResetSection, TokenDecoder.ResetKey, "")
                If Not Initialize() Then
                    Return
                End If
                ' SettingsMenu, _suitsMenu and MainMenu may be Nothing and are skipped. The next
                ' three are reset unguarded, so they must be set before any matching command
                ' arrives.
                If SettingsMenu IsNot Nothing Then SettingsMenu.Reset()
                If _suitsMenu IsNot Nothing Then _suitsMenu.Reset()
                _alliesMenu.Reset()
                _enemiesMenu.Reset()
                _killersMenu.Reset()
                If MainMenu IsNot Nothing Then
                    MainMenu.Reset()
                    MainMenu.Apply()
                End If
                If _cameraController.Update() Then
                    Return
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' _cameraMode is Shared, so all instances report one status. Values other than 0, 1 and 2,
    ''' including negative ones, give StatusUnknown.
    ''' </summary>
    Private Function GetCameraModeText() As String
        If _cameraMode = 0 Then
            Return TokenDecoder.StatusIdle
        ElseIf _cameraMode = 1 Then
            Return TokenDecoder.StatusArmed
        ElseIf _cameraMode = 2 Then
            Return TokenDecoder.StatusActive
        Else
            Return TokenDecoder.StatusUnknown
        End If
    End Function

End Class
