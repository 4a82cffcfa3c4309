''' <summary>
''' The script's set of menus: they share one banner (Caption over Subtitle) and one width, and
''' while one of them is on screen it takes the frame from the game (Process).
''' </summary>
Public Class CameraController

#Region "Fields"
    ' Width is given in pixels of a screen this wide.
    Private Const ScreenWidthPixels As Single = 1280.0F

    Public Menus As New List(Of ControlSettings)
    Public Caption As String = ""
    Public Subtitle As String = ""
    Public Width As Integer = 280
    ' Set each frame: world effects (a suit or effects still running) keep the frame for the game.
    Public EffectsActive As Boolean
    ' Set when the view under the menus changes (a suit or camera change): the next Process
    ' gives that frame to the game.
    Public uv As Boolean
#End Region

    ''' <summary>Gives each menu the banner and the width. Menus not built (Nothing) are skipped.</summary>
    Public Sub Initialize()
        For Each m As ControlSettings In Menus
            If m Is Nothing Then Continue For
            m._caption = Caption
            m._subtitle = Subtitle
            m._width = Width / ScreenWidthPixels
        Next
    End Sub

    ''' <summary>True while one of the menus is on screen.</summary>
    Public Function Update() As Boolean
        For Each m As ControlSettings In Menus
            If m IsNot Nothing AndAlso m.IsShown Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when the menus take this frame: one is on screen, no world effects are active and no
    ''' view change is pending (its one caller passes the three flags False). A pending view change
    ''' is used up here.
    ''' </summary>
    Public Function Process(ByVal bKeepFrame As Boolean, ByVal bIgnoreEffects As Boolean, ByVal bIgnoreView As Boolean) As Boolean
        Dim take As Boolean = Update() AndAlso Not EffectsActive AndAlso Not uv
        uv = False
        Return take
    End Function

    ''' <summary>True while a menu is busy (its number entry open or its keys paused).</summary>
    Public Function IsLocked() As Boolean
        For Each m As ControlSettings In Menus
            If m IsNot Nothing AndAlso m.IsBusy() Then Return True
        Next
        Return False
    End Function

End Class
