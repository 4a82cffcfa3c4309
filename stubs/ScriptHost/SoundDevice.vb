' Stand-in for the audio output device and the wave-playing library that the script's 3D sound
' player (THelper.T3DSoundPlayer) plays its sound files through. No sound files or sound card are
' here: a voice is a record of what was played (file, looping, volume as it changes, stopped or
' faded out), and a file plays as a blank of BlankLengthMs of game time unless it loops. A voice
' started is told as a line of the host's output.
Namespace ScriptHost

Public Class SoundDevice

    ''' <summary>Game time, in milliseconds, that a non-looping file lasts.</summary>
    Public Shared BlankLengthMs As Integer = 1000
    ''' <summary>Game time, in milliseconds, that a fade-out lasts.</summary>
    Public Shared FadeOutMs As Integer = 300

    ''' <summary>Every voice started, in order.</summary>
    Public Shared ReadOnly Played As New List(Of SoundVoice)

    Public Shared Function Play(ByVal file As String, ByVal volume As Single, ByVal bLoop As Boolean) As SoundVoice
        Dim voice As New SoundVoice(file, volume, bLoop, Now())
        Played.Add(voice)
        Host.Say("sound file " & file & " (volume " & Host.F(volume) & If(bLoop, ", looped", "") & ")")
        Return voice
    End Function

    ''' <summary>The clock the voices run on.</summary>
    Friend Shared Function Now() As Integer
        Return GTA.Game.GameTime
    End Function

End Class

Public Class SoundVoice

    Public ReadOnly File As String
    Public ReadOnly Looping As Boolean
    Public ReadOnly StartTime As Integer
    ''' <summary>Every volume the voice was given, the first one at its start.</summary>
    Public ReadOnly Volumes As New List(Of Single)
    Public StopTime As Integer = -1
    Public FadedOut As Boolean

    Friend Sub New(ByVal file As String, ByVal volume As Single, ByVal bLoop As Boolean, ByVal startTime As Integer)
        Me.File = file
        Me.Looping = bLoop
        Me.StartTime = startTime
        Volumes.Add(volume)
    End Sub

    Public Property Volume As Single
        Get
            Return Volumes(Volumes.Count - 1)
        End Get
        Set(value As Single)
            If value <> Volumes(Volumes.Count - 1) Then Volumes.Add(value)
        End Set
    End Property

    ''' <summary>Playing until stopped, until a fade-out is over, or until a non-looping blank ends.</summary>
    Public ReadOnly Property IsPlaying As Boolean
        Get
            Dim t As Integer = SoundDevice.Now()
            If StopTime >= 0 AndAlso t >= StopTime Then Return False
            Return Looping OrElse t - StartTime < SoundDevice.BlankLengthMs
        End Get
    End Property

    Public Sub [Stop]()
        If IsPlaying Then StopTime = SoundDevice.Now()
    End Sub

    Public Sub FadeOut()
        If IsPlaying Then
            FadedOut = True
            StopTime = SoundDevice.Now() + SoundDevice.FadeOutMs
        End If
    End Sub

End Class

End Namespace
