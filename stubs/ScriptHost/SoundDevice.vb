' Stand-in for the audio output device and the wave-playing library that the script's 3D sound
' player (THelper.T3DSoundPlayer) plays its sound files through. No sound files or sound card are
' here: a voice is a file played (looping or not, at a volume, until faded out) as a
' blank of BlankLengthMs of game time unless it loops. A voice started is told as a line of the
' host's output.
Namespace ScriptHost

Public Class SoundDevice

    ''' <summary>Game time, in milliseconds, that a non-looping file lasts.</summary>
    Public Shared BlankLengthMs As Integer = 1000
    ''' <summary>Game time, in milliseconds, that a fade-out lasts.</summary>
    Public Shared FadeOutMs As Integer = 300

    Public Shared Function Play(ByVal file As String, ByVal volume As Single, ByVal bLoop As Boolean) As SoundVoice
        Dim voice As New SoundVoice(volume, bLoop, Now())
        Host.Say("sound file " & file & " (volume " & Host.F(volume) & If(bLoop, ", looped", "") & ")")
        Return voice
    End Function

    ''' <summary>The clock the voices run on.</summary>
    Friend Shared Function Now() As Integer
        Return GTA.Game.GameTime
    End Function

End Class

Public Class SoundVoice

    Public ReadOnly Looping As Boolean
    Public ReadOnly StartTime As Integer
    Public StopTime As Integer = -1
    Public Property Volume As Single

    Friend Sub New(ByVal volume As Single, ByVal bLoop As Boolean, ByVal startTime As Integer)
        Me.Volume = volume
        Me.Looping = bLoop
        Me.StartTime = startTime
    End Sub

    ''' <summary>Playing until a fade-out is over, or until a non-looping blank ends.</summary>
    Public ReadOnly Property IsPlaying As Boolean
        Get
            Dim t As Integer = SoundDevice.Now()
            If StopTime >= 0 AndAlso t >= StopTime Then Return False
            Return Looping OrElse t - StartTime < SoundDevice.BlankLengthMs
        End Get
    End Property

    Public Sub FadeOut()
        If IsPlaying Then StopTime = SoundDevice.Now() + SoundDevice.FadeOutMs
    End Sub

End Class

End Namespace
