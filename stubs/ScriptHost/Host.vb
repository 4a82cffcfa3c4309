' Stand-in for the game and its script host: the one world (entities, player, flat ground, waypoint,
' camera), time in frames, key and game-control input, the records of what was shown or started, and
' the scripts it ticks. The runner (stubs/Runner) and tests drive it through its public members.
Imports System.Globalization
Imports System.Reflection
Imports GTA
Imports GTA.Math

Namespace ScriptHost

Public NotInheritable Class Host

    Public Class AnimRecord
        Public Entity As Entity
        Public Dict As String
        Public Name As String
        Public Flags As Integer
        Public Speed As Single = 1
        ' Phase of the clip, 0 to 1.
        Public Time As Single
        Public DurationMs As Double
        Public Playing As Boolean = True
        Public ReadOnly Property Looped As Boolean
            Get
                Return (Flags And 1) <> 0
            End Get
        End Property
    End Class

    Public Class ParticleRecord
        Public Handle As Integer
        Public Asset As String
        Public Name As String
        Public Entity As Entity
        Public Position As Vector3
        Public Bone As Integer
        Public Scale As Single
        Public Looped As Boolean
        Public Active As Boolean = True
        Public Color As Vector3 = New Vector3(1, 1, 1)
        Public Alpha As Single = 1
    End Class

    Public Class SoundRecord
        Public Id As Integer
        Public Name As String
        Public SoundSet As String
        Public Entity As Entity
        Public Position As Vector3
        Public Playing As Boolean = True
    End Class

    Private Class ScriptEntry
        Public Script As Script
        Public NextTick As Double
        Public Running As Boolean
        Public Aborted As Boolean
        Public ReadOnly Keys As New Queue(Of KeyValuePair(Of Boolean, KeyEventArgs))
    End Class

#Region "State"
    ' Milliseconds of game time per frame.
    Public Shared FrameMs As Integer = 20
    ' When True, frames keep pace with the wall clock (the script times some things with Now).
    Public Shared RealTime As Boolean = True
    ' Length of every animation clip: no art ships, so clips have one length.
    Public Shared AnimDurationMs As Double = 1000
    Public Shared GroundZ As Single = 0
    Public Shared Waypoint As Vector3?
    Public Shared CameraTarget As Vector3?
    Public Shared TimeScale As Single = 1
    Public Shared GameTime As Double
    Public Shared FrameCount As Integer
    Public Shared TimeCycle As String = ""
    Public Shared TimeCycleStrength As Single = 1

    Public Shared ReadOnly Entities As New Dictionary(Of Integer, Entity)
    Public Shared ReadOnly ModelKinds As New Dictionary(Of Integer, String)
    Public Shared ReadOnly ModelNames As New Dictionary(Of Integer, String)
    Public Shared ReadOnly Animations As New List(Of AnimRecord)
    Public Shared ReadOnly Particles As New List(Of ParticleRecord)
    Public Shared ReadOnly Sounds As New List(Of SoundRecord)
    Public Shared ReadOnly Blips As New List(Of Blip)
    ' Text, markers, lights, rectangles and sprites drawn in the last whole frame.
    Public Shared ReadOnly DrawnLastFrame As New List(Of String)
    ' Everything a player would see, one line each, in order.
    Public Shared ReadOnly Output As New List(Of String)
    Public Shared Event Line(text As String)

    Public Shared Player As Player
    Public Shared PlayerPed As Ped

    Private Shared _nextHandle As Integer
    Private Shared _scripts As New List(Of ScriptEntry)
    Private Shared _running As New Stack(Of ScriptEntry)
    Private Shared _keysDown As New HashSet(Of Keys)
    Private Shared _controlsDown As New HashSet(Of Integer)
    Private Shared _justPressed As New HashSet(Of Integer)
    ' Presses since the last frame began: "just" for the whole next frame, and until the frame
    ' after it begins, so a script that waits inside its Tick sees them too.
    Private Shared _newPressed As New HashSet(Of Integer)
    ' Taps: released when the frame after the one they were pressed for begins.
    Private Shared _tapReleases As New List(Of KeyValuePair(Of Integer, Action))
    Friend Shared _disabled As New HashSet(Of Integer)
    Private Shared _drawing As New List(Of String)
    Private Shared _subtitle As String
    Private Shared _shownText As String = ""
    Private Shared _shownTextAt As Double
    Private Shared _shownShapes As String = ""
    Private Shared _shownShapesAt As Double
    ' When the player died (-1 while alive): he respawns RespawnMs later.
    Private Const RespawnMs As Integer = 3000
    Private Shared _playerDiedAt As Double
    Private Shared _subtitleUntil As Double
    Private Shared _clock As Diagnostics.Stopwatch
    Friend Shared _ptfxAsset As String = ""
#End Region

    Shared Sub New()
        Reset()
    End Sub

    ' A fresh world: only the player's ped, standing at the origin facing north, and the same
    ' spread of random places (Vector3.Around) as at the start of a run.
    Public Shared Sub Reset()
        For Each e As Entity In Entities.Values : e._exists = False : Next
        Entities.Clear() : Animations.Clear() : Particles.Clear() : Sounds.Clear() : Blips.Clear()
        DrawnLastFrame.Clear() : Output.Clear() : _scripts.Clear() : _running.Clear()
        _keysDown.Clear() : _controlsDown.Clear() : _justPressed.Clear() : _newPressed.Clear() : _tapReleases.Clear() : _disabled.Clear()
        _drawing.Clear() : _subtitle = Nothing : _shownText = "" : _shownShapes = "" : _nextHandle = 0 : _playerDiedAt = -1
        GameTime = 0 : _granted = 0 : FrameCount = 0 : TimeScale = 1 : Waypoint = Nothing : CameraTarget = Nothing : GroundZ = 0
        TimeCycle = "" : TimeCycleStrength = 1 : _ptfxAsset = "" : Vector3.Rng = New Random(1)
        Game.CurrentInputMode = InputMode.MouseAndKeyboard
        _clock = Diagnostics.Stopwatch.StartNew()
        Player = New Player(0)
        PlayerPed = DirectCast(CreateEntity("ped", New Model("player"), New Vector3(0, 0, GroundZ + 1), 0, False), Ped)
    End Sub

#Region "Output"
    Public Shared Sub Say(text As String)
        Output.Add(text)
        RaiseEvent Line(text)
    End Sub

    Public Shared Sub ShowSubtitle(message As String, duration As Integer)
        If message <> _subtitle OrElse GameTime >= _subtitleUntil Then Say("subtitle: " & message)
        _subtitle = message
        _subtitleUntil = GameTime + duration
    End Sub

    Public Shared Sub Drawn(what As String)
        _drawing.Add(what)
    End Sub

    Public Shared Function Describe(e As Entity) As String
        If e Is Nothing Then Return "nothing"
        Dim kind As String = If(TypeOf e Is Ped, If(e Is PlayerPed, "player", "ped"), If(TypeOf e Is Vehicle, "vehicle", "prop"))
        Return kind & " #" & e.Handle.ToString() & " (" & ModelName(e.Model.Hash) & ")"
    End Function

    Public Shared Function F(v As Single) As String
        Return v.ToString("0.##", CultureInfo.InvariantCulture)
    End Function

    ' A position to the whole metre and a colour as R,G,B,A, for what is drawn.
    Public Shared Function Rounded(v As Vector3) As String
        Return "(" & CInt(v.X).ToString() & ", " & CInt(v.Y).ToString() & ", " & CInt(v.Z).ToString() & ")"
    End Function
    Public Shared Function Colour(c As Color) As String
        Return "colour " & c.R.ToString() & "," & c.G.ToString() & "," & c.B.ToString() & "," & c.A.ToString()
    End Function
#End Region

#Region "Models"
    Public Shared Function HashName(name As String) As Integer
        Const M As ULong = &HFFFFFFFFUL
        Dim h As ULong = 0
        For Each c As Char In If(name, "").ToLowerInvariant()
            h = (h + CULng(AscW(c))) And M : h = (h + (h << 10)) And M : h = h Xor (h >> 6)
        Next
        h = (h + (h << 3)) And M : h = h Xor (h >> 11) : h = (h + (h << 15)) And M
        Dim v As Integer = BitConverter.ToInt32(BitConverter.GetBytes(CUInt(h)), 0)
        If Not ModelNames.ContainsKey(v) Then ModelNames(v) = name
        Return v
    End Function
    Public Shared Function ModelName(hash As Integer) As String
        Dim n As String = Nothing
        Return If(ModelNames.TryGetValue(hash, n), n, hash.ToString())
    End Function
    Public Shared Function ModelKind(hash As Integer) As String
        Dim k As String = Nothing
        Return If(ModelKinds.TryGetValue(hash, k), k, "prop")
    End Function
#End Region

#Region "Entities"
    ' kind: "ped", "vehicle" (or a vehicle kind: car, bike, bicycle, quadbike, plane, train) or "prop".
    Public Shared Function CreateEntity(kind As String, model As Model, position As Vector3, heading As Single, Optional announce As Boolean = True) As Entity
        _nextHandle += 1
        Dim e As Entity
        Select Case kind
            Case "ped"
                If Not ModelKinds.ContainsKey(model.Hash) Then ModelKinds(model.Hash) = "ped"
                e = New Ped(_nextHandle, model, position)
            Case "prop"
                If Not ModelKinds.ContainsKey(model.Hash) Then ModelKinds(model.Hash) = "prop"
                e = New Prop(_nextHandle, model, position)
            Case Else
                If kind <> "vehicle" Then ModelKinds(model.Hash) = kind
                If Not ModelKinds.ContainsKey(model.Hash) OrElse ModelKinds(model.Hash) = "prop" Then ModelKinds(model.Hash) = "car"
                e = New Vehicle(_nextHandle, model, position)
        End Select
        e.Heading = heading
        Entities(e.Handle) = e
        If announce Then Say("created " & Describe(e) & " at " & position.ToString())
        Return e
    End Function

    Public Shared Function GetEntity(handle As Integer) As Entity
        Dim e As Entity = Nothing
        Return If(Entities.TryGetValue(handle, e), e, Nothing)
    End Function

    Public Shared Sub DeleteEntity(e As Entity)
        If e Is Nothing OrElse Not e._exists OrElse e Is PlayerPed Then Return
        e._exists = False
        Entities.Remove(e.Handle)
        For Each b As Blip In Blips.ToArray()
            If b.Entity Is e Then RemoveBlip(b)
        Next
        Say("deleted " & Describe(e))
    End Sub

    ' Health never passes the entity's maximum (it may go below zero).
    Public Shared Sub SetHealth(e As Entity, value As Integer)
        value = System.Math.Min(value, e.MaxHealth)
        Dim old As Integer = e._health
        If value = old Then Return
        e._health = value
        If Not e._exists Then Return
        Say("health " & Describe(e) & ": " & old.ToString() & " -> " & value.ToString())
        If old > 0 AndAlso value <= 0 Then
            Say("killed " & Describe(e))
            If TypeOf e Is Ped Then ClearTasks(DirectCast(e, Ped))
        End If
    End Sub

    Public Shared Sub ClearTasks(p As Ped)
        p._taskTarget = Nothing
        p.IsFleeing = False
        For Each a As AnimRecord In Animations
            If a.Entity Is p Then a.Playing = False
        Next
    End Sub

    Public Shared Function Nearby(Of T As Entity)(position As Vector3, radius As Single) As T()
        Dim found As New List(Of T)
        For Each e As Entity In Entities.Values
            If TypeOf e Is T AndAlso e.Position.DistanceTo(position) <= radius Then found.Add(DirectCast(e, T))
        Next
        Return found.ToArray()
    End Function

    Public Shared Function AddBlip(e As Entity, position As Vector3) As Blip
        _nextHandle += 1
        Dim b As New Blip(_nextHandle, e, position)
        Blips.Add(b)
        Say("blip on " & If(e Is Nothing, position.ToString(), Describe(e)))
        Return b
    End Function
    Public Shared Sub RemoveBlip(b As Blip)
        If Not b.Exists Then Return
        b.Exists = False
        Blips.Remove(b)
        Say("blip removed from " & If(b.Entity Is Nothing, b.Position.ToString(), Describe(b.Entity)))
    End Sub

    ' Which entities a cast may hit under the options.
    Private Shared Function Hits(e As Entity, options As IntersectOptions) As Boolean
        If options = IntersectOptions.Everything Then Return True
        If TypeOf e Is Ped Then Return (options And (IntersectOptions.Peds1 Or IntersectOptions.Mission_Entities)) <> 0
        If TypeOf e Is Vehicle Then Return (options And IntersectOptions.Mission_Entities) <> 0
        Return (options And IntersectOptions.Objects) <> 0
    End Function

    ' A ray (radius 0) or capsule from source to target: the first of the ground (Map) and the
    ' entities (a ped's body, the bounding sphere of others) that it meets.
    Public Shared Function Cast(source As Vector3, target As Vector3, radius As Single, options As IntersectOptions, ignore As Entity) As RaycastResult
        Dim seg As Vector3 = target - source
        Dim len As Single = seg.Length()
        Dim dir As Vector3 = If(len > 0, seg / len, Vector3.Zero)
        Dim bestT As Single = Single.MaxValue
        Dim bestEntity As Entity = Nothing
        Dim bestNormal As Vector3 = Vector3.WorldUp
        If (options And IntersectOptions.Map) <> 0 Then
            Dim g As Single = GroundZ + radius
            If source.Z <= g Then
                bestT = 0
            ElseIf target.Z <= g AndAlso seg.Z < 0 Then
                bestT = (source.Z - g) / -dir.Z
            End If
        End If
        For Each e As Entity In Entities.Values
            If Not e.HasCollision OrElse (e._attachedTo IsNot Nothing AndAlso e._attachNoCollision) Then Continue For
            If (ignore IsNot Nothing AndAlso e.Handle = ignore.Handle) OrElse Not Hits(e, options) Then Continue For
            Dim r As Single = e.Radius + radius
            Dim toC As Vector3 = e.Position - source
            Dim along As Single = If(len > 0, System.Math.Max(0, System.Math.Min(len, Vector3.Dot(toC, dir))), 0)
            Dim closest As Vector3 = source + dir * along
            Dim miss As Single = (e.Position - closest).Length()
            If miss > r Then Continue For
            Dim t As Single = System.Math.Max(0, along - CSng(System.Math.Sqrt(r * r - miss * miss)))
            If TypeOf e Is Ped Then t = PedHit(e.Position, source, dir, len, radius)
            If t >= 0 AndAlso t < bestT Then
                bestT = t : bestEntity = e
                bestNormal = Vector3.Normalize(source + dir * t - e.Position)
            End If
        Next
        If bestT = Single.MaxValue Then Return New RaycastResult(False, Nothing, Vector3.Zero, Vector3.Zero)
        Return New RaycastResult(True, bestEntity, source + dir * bestT, bestNormal)
    End Function
#End Region

#Region "Camera"
    Public Shared Function CameraPosition() As Vector3
        Dim eye As Vector3 = PlayerPed.Position + Vector3.WorldUp * 0.8F
        Return eye - LookDirection(eye) * 3.5F
    End Function
    Public Shared Function CameraDirection() As Vector3
        If CameraTarget.HasValue Then Return Vector3.Normalize(CameraTarget.Value - CameraPosition())
        Return LookDirection(PlayerPed.Position)
    End Function
    Private Shared Function LookDirection(eye As Vector3) As Vector3
        If CameraTarget.HasValue AndAlso (CameraTarget.Value - eye).Length() > 0.01 Then Return Vector3.Normalize(CameraTarget.Value - eye)
        Return PlayerPed.GetOffsetInWorldCoords(Vector3.RelativeFront) - PlayerPed.Position
    End Function

    ' A ped's body for casts: a standing capsule, 0.3 around the line from 0.7 below to 0.7 above its
    ' centre. The distance along the cast to the first point within reach of it, or -1.
    Private Shared Function PedHit(centre As Vector3, source As Vector3, dir As Vector3, len As Single, radius As Single) As Single
        Dim reach As Func(Of Single, Single) =
            Function(t As Single)
                Dim d As Vector3 = source + dir * t - centre
                Dim dz As Single = System.Math.Max(0, System.Math.Abs(d.Z) - 0.7F)
                Return CSng(System.Math.Sqrt(d.X * d.X + d.Y * d.Y + dz * dz)) - 0.3F - radius
            End Function
        ' The distance to the body is convex along the cast: narrow in on its least, then on the
        ' first point within reach before it.
        Dim lo As Single = 0, hi As Single = len
        For i As Integer = 1 To 40
            Dim a As Single = lo + (hi - lo) / 3, b As Single = hi - (hi - lo) / 3
            If reach(a) < reach(b) Then hi = b Else lo = a
        Next
        If reach(lo) > 0 Then Return -1
        If reach(0) <= 0 Then Return 0
        Dim inside As Single = lo : lo = 0
        For i As Integer = 1 To 30
            Dim m As Single = (lo + inside) / 2
            If reach(m) <= 0 Then inside = m Else lo = m
        Next
        Return inside
    End Function
#End Region

#Region "Input"
    Public Shared Function IsKeyDown(key As Keys) As Boolean
        Return _keysDown.Contains(key And Keys.KeyCode)
    End Function

    ' A key with modifiers (Keys.F5 Or Keys.Control): held down, and KeyDown raised on the next frame.
    Public Shared Sub PressKey(keyData As Keys)
        Dim key As Keys = keyData And Keys.KeyCode
        If (keyData And Keys.Control) <> 0 Then _keysDown.Add(Keys.ControlKey)
        If (keyData And Keys.Shift) <> 0 Then _keysDown.Add(Keys.ShiftKey)
        If (keyData And Keys.Alt) <> 0 Then _keysDown.Add(Keys.Menu)
        _keysDown.Add(key)
        For Each s As ScriptEntry In _scripts
            s.Keys.Enqueue(New KeyValuePair(Of Boolean, KeyEventArgs)(True, New KeyEventArgs(keyData)))
        Next
    End Sub
    Public Shared Sub ReleaseKey(keyData As Keys)
        _keysDown.Remove(keyData And Keys.KeyCode)
        If (keyData And Keys.Control) <> 0 Then _keysDown.Remove(Keys.ControlKey)
        If (keyData And Keys.Shift) <> 0 Then _keysDown.Remove(Keys.ShiftKey)
        If (keyData And Keys.Alt) <> 0 Then _keysDown.Remove(Keys.Menu)
        For Each s As ScriptEntry In _scripts
            s.Keys.Enqueue(New KeyValuePair(Of Boolean, KeyEventArgs)(False, New KeyEventArgs(keyData)))
        Next
    End Sub
    ' Press, one frame, release (inside a script's wait, the frame is the next one it waits for).
    Public Shared Sub TapKey(keyData As Keys)
        PressKey(keyData) : Tap(Sub() ReleaseKey(keyData))
    End Sub
    Private Shared Sub Tap(release As Action)
        _tapReleases.Add(New KeyValuePair(Of Integer, Action)(FrameCount + 1, release))
        If _running.Count = 0 Then Wait(0)
    End Sub

    ' Game controls by number: pressed while held; "just pressed" for one frame.
    Public Shared Sub PressControl(control As Integer)
        If _controlsDown.Add(control) Then _newPressed.Add(control)
    End Sub
    Public Shared Sub ReleaseControl(control As Integer)
        _controlsDown.Remove(control)
    End Sub
    Public Shared Sub TapControl(control As Integer)
        PressControl(control) : Tap(Sub() ReleaseControl(control))
    End Sub
    Public Shared Function IsControlPressed(control As Integer) As Boolean
        Return _controlsDown.Contains(control)
    End Function
    Public Shared Function IsControlJustPressed(control As Integer) As Boolean
        Return _justPressed.Contains(control)
    End Function
    Public Shared Function IsControlDisabled(control As Integer) As Boolean
        Return _disabled.Contains(control)
    End Function
#End Region

#Region "Scripts and frames"
    ' Creates every non-abstract GTA.Script subclass in the assembly that has a constructor without
    ' parameters; a constructor that throws is reported and its script left out.
    Public Shared Function StartScripts(assembly As Assembly) As List(Of Script)
        Dim started As New List(Of Script)
        Dim types As Type()
        Try
            types = assembly.GetTypes()
        Catch ex As ReflectionTypeLoadException
            types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
        End Try
        For Each t As Type In types
            If Not GetType(Script).IsAssignableFrom(t) OrElse t.IsAbstract OrElse t.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
            Dim s As Script = StartScript(t)
            If s IsNot Nothing Then started.Add(s)
        Next
        Return started
    End Function

    Public Shared Function StartScript(t As Type) As Script
        Try
            Dim s As Script = DirectCast(Activator.CreateInstance(t), Script)
            AddScript(s)
            Return s
        Catch ex As TargetInvocationException
            Say("script " & t.FullName & " failed to start: " & ex.InnerException.GetType().Name & ": " & ex.InnerException.Message)
        Catch ex As Exception
            Say("script " & t.FullName & " failed to start: " & ex.GetType().Name & ": " & ex.Message)
        End Try
        Return Nothing
    End Function

    Public Shared Sub AddScript(s As Script)
        _scripts.Add(New ScriptEntry With {.Script = s, .NextTick = GameTime})
    End Sub

    Public Shared Sub RunFrames(count As Integer)
        For i As Integer = 1 To count
            Frame()
        Next
    End Sub

    ' Runs frames until ms of game time have passed (at least one frame). A script that waits inside
    ' its own Tick (a message box, a menu loop) goes on only as far as the commands have given time:
    ' past that, the next commands are taken from Source, and the end of input stops the script. Time
    ' so given and left over when the script stops waiting passes before the next command.
    Public Shared Sub Wait(ms As Integer)
        Dim until As Double = GameTime + System.Math.Max(0, ms)
        Do
            While _running.Count > 0 AndAlso GameTime >= _granted AndAlso Source IsNot Nothing
                Dim line As String = Source()
                If line Is Nothing OrElse Not Commands.Run(line) Then Throw New OperationCanceledException("input ended while the script waited")
            End While
            Frame()
        Loop While GameTime < until OrElse (_running.Count = 0 AndAlso GameTime < _granted)
    End Sub

    ' The command "wait": ms of game time pass. Inside a script's own wait it only gives that time.
    Public Shared Sub RunFor(ms As Integer)
        _granted = System.Math.Max(_granted, GameTime) + ms
        If _running.Count = 0 Then Wait(CInt(_granted - GameTime))
    End Sub

    ' Where the commands come from (the runner's standard input), for scripts that wait.
    Public Shared Source As Func(Of String)
    Private Shared _granted As Double

    ' One frame: scripts not running now get their key events and, when their interval has passed,
    ' a Tick; then entities move, animations advance, a player dead long enough respawns, and
    ' one-frame input and drawing are cleared.
    Public Shared Sub Frame()
        Dim frameStart As Double = _clock.Elapsed.TotalMilliseconds
        For Each r In _tapReleases.Where(Function(t) t.Key <= FrameCount).ToList()
            _tapReleases.Remove(r) : r.Value.Invoke()
        Next
        _justPressed = _newPressed : _newPressed = New HashSet(Of Integer)
        For Each s As ScriptEntry In _scripts.ToArray()
            If s.Running OrElse s.Aborted Then Continue For
            s.Running = True
            _running.Push(s)
            Try
                While s.Keys.Count > 0
                    Dim k = s.Keys.Dequeue()
                    If k.Key Then s.Script.RaiseKeyDown(k.Value) Else s.Script.RaiseKeyUp(k.Value)
                End While
                If GameTime >= s.NextTick Then
                    s.NextTick = GameTime + s.Script.Interval
                    s.Script.RaiseTick()
                End If
            Catch ex As Exception
                s.Aborted = True
                Dim where As String = If(ex.StackTrace, "").Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
                Say("script " & s.Script.GetType().FullName & " aborted: " & ex.GetType().Name & ": " & ex.Message & If(where Is Nothing, "", " (" & where.Trim() & ")"))
            Finally
                _running.Pop()
                s.Running = False
            End Try
        Next
        Dim dt As Single = FrameMs / 1000.0F * TimeScale
        MoveEntities(dt)
        AdvanceAnimations(FrameMs * TimeScale)
        GameTime += FrameMs
        FrameCount += 1
        _disabled.Clear()
        If PlayerPed.IsAlive Then
            _playerDiedAt = -1
        ElseIf _playerDiedAt < 0 Then
            _playerDiedAt = GameTime
        ElseIf GameTime - _playerDiedAt >= RespawnMs Then
            PlayerPed.Health = PlayerPed.MaxHealth
            Say("player respawned")
        End If
        ShowDrawn("text", String.Join(" | ", _drawing.Where(Function(d) d.StartsWith("text: ")).Select(Function(d) d.Substring(6))), _shownText, _shownTextAt)
        ShowDrawn("shapes", String.Join(" | ", _drawing.Where(Function(d) d.StartsWith("texture ") OrElse d.StartsWith("marker "))), _shownShapes, _shownShapesAt)
        DrawnLastFrame.Clear() : DrawnLastFrame.AddRange(_drawing)
        _drawing.Clear()
        If RealTime Then
            Dim ahead As Double = FrameMs - (_clock.Elapsed.TotalMilliseconds - frameStart)
            If ahead > 0 Then Threading.Thread.Sleep(CInt(ahead))
        End If
    End Sub

    ' What is drawn on screen (text; textures and markers) is printed when it changes; a script that
    ' ticks less often than every frame draws only on some frames, so it counts as gone after 500 ms
    ' without it.
    Private Shared Sub ShowDrawn(what As String, drawn As String, ByRef shown As String, ByRef shownAt As Double)
        If drawn <> "" Then
            If drawn <> shown Then Say(what & " drawn: " & drawn)
            shown = drawn
            shownAt = GameTime
        ElseIf shown <> "" AndAlso GameTime - shownAt > 500 Then
            Say(what & " gone")
            shown = ""
        End If
    End Sub

    Private Shared Sub MoveEntities(dt As Single)
        For Each e As Entity In Entities.Values.ToArray()
            ' A frozen entity stands still: forces and speeds given it while frozen are lost.
            If e.FreezePosition Then e.Velocity = Vector3.Zero : Continue For
            If e._attachedTo IsNot Nothing Then Continue For
            If TypeOf e Is Ped Then
                Dim p As Ped = DirectCast(e, Ped)
                If p._vehicle IsNot Nothing AndAlso p._vehicle._exists Then p.Position = p._vehicle.Position : Continue For
                If p._taskTarget.HasValue AndAlso p.IsAlive Then
                    Dim flat As Vector3 = p._taskTarget.Value - p.Position : flat.Z = 0
                    If flat.Length() < 0.5 Then
                        p._taskTarget = Nothing : p.Velocity = New Vector3(0, 0, p.Velocity.Z)
                    Else
                        Dim v As Vector3 = Vector3.Normalize(flat) * p._taskSpeed
                        p.Velocity = New Vector3(v.X, v.Y, p.Velocity.Z)
                        p.Heading = flat.ToHeading()
                    End If
                End If
            End If
            Dim vel As Vector3 = e.Velocity
            If e.HasGravity AndAlso e.IsInAir Then vel.Z -= 9.8F * dt
            If e._maxSpeed >= 0 AndAlso vel.Length() > e._maxSpeed Then vel = Vector3.Normalize(vel) * e._maxSpeed
            Dim pos As Vector3 = e.Position + vel * dt
            Dim rest As Single = GroundZ + e.Model.GetDimensions().Z / 2
            If pos.Z < rest Then
                If vel.Z < -2 Then e._collided = True
                pos.Z = rest
                vel.Z = 0
                If Not (TypeOf e Is Ped AndAlso DirectCast(e, Ped)._taskTarget.HasValue) Then vel *= System.Math.Max(0, 1 - 5 * dt)
            ElseIf pos.Z = rest AndAlso Not TypeOf e Is Vehicle Then
                ' Peds and props that stand or slide on the ground lose 10 m/s a second to friction.
                Dim flat As New Vector3(vel.X, vel.Y, 0)
                If flat.Length() > 0 Then vel -= Vector3.Normalize(flat) * System.Math.Min(flat.Length(), 10 * dt)
            End If
            e.Velocity = vel
            e.Position = pos
        Next
    End Sub

    Private Shared Sub AdvanceAnimations(ms As Double)
        For Each a As AnimRecord In Animations.ToArray()
            If Not a.Playing Then Continue For
            If Not a.Entity._exists Then a.Playing = False : Continue For
            a.Time += CSng(ms * a.Speed / a.DurationMs)
            If a.Time >= 1 Then
                If a.Looped Then
                    a.Time -= CSng(System.Math.Floor(a.Time))
                Else
                    a.Time = 1 : a.Playing = False
                End If
            End If
        Next
        Animations.RemoveAll(Function(a) Not a.Playing)
    End Sub
#End Region

#Region "Records"
    Public Shared Function FindAnim(e As Entity, dict As String, name As String) As AnimRecord
        Return Animations.FirstOrDefault(Function(a) a.Entity Is e AndAlso a.Dict = dict AndAlso a.Name = name AndAlso a.Playing)
    End Function

    Public Shared Sub PlayAnim(e As Entity, dict As String, name As String, flags As Integer, startPhase As Single, durationMs As Integer, speed As Single)
        If e Is Nothing OrElse Not e._exists Then Return
        Dim old As AnimRecord = FindAnim(e, dict, name)
        If old IsNot Nothing Then old.Playing = False
        Animations.RemoveAll(Function(a) Not a.Playing)
        Dim rec As New AnimRecord With {.Entity = e, .Dict = dict, .Name = name, .Flags = flags, .Time = startPhase, .Speed = speed,
            .DurationMs = If(durationMs > 0, durationMs, AnimDurationMs)}
        Animations.Add(rec)
        Say("animation " & Describe(e) & ": " & dict & "/" & name & " (start " & F(startPhase) & ", speed " & F(speed) & ")")
    End Sub

    Public Shared Function StartParticles(asset As String, name As String, e As Entity, position As Vector3, bone As Integer, scale As Single, looped As Boolean) As Integer
        _nextHandle += 1
        Particles.Add(New ParticleRecord With {.Handle = _nextHandle, .Asset = asset, .Name = name, .Entity = e, .Position = position, .Bone = bone, .Scale = scale, .Looped = looped, .Active = looped})
        Say("particle effect " & asset & "/" & name & " " & If(e Is Nothing, "at " & position.ToString(), "on " & Describe(e)) & If(looped, " (looped)", ""))
        Return _nextHandle
    End Function

    Public Shared Function FindParticles(handle As Integer) As ParticleRecord
        Return Particles.FirstOrDefault(Function(p) p.Handle = handle)
    End Function

    Public Shared Sub PlaySound(id As Integer, name As String, soundSet As String, e As Entity, position As Vector3)
        If id < 0 Then _nextHandle += 1 : id = _nextHandle
        Sounds.Add(New SoundRecord With {.Id = id, .Name = name, .SoundSet = soundSet, .Entity = e, .Position = position})
        Say("sound " & If(String.IsNullOrEmpty(soundSet), "", soundSet & "/") & name & If(e Is Nothing, "", " from " & Describe(e)))
    End Sub

    ' Peds and vehicles within five of the blast lose 200 health per unit of damage scale.
    Public Shared Sub Explosion(position As Vector3, damageScale As Single)
        Say("explosion at " & position.ToString())
        For Each e As Entity In Entities.Values.ToArray()
            If TypeOf e Is Prop OrElse e.Position.DistanceTo(position) > 5 Then Continue For
            e.Health -= CInt(200 * System.Math.Max(damageScale, 0))
        Next
    End Sub

    ' A bullet hurts the first entity on its line and records its owner and the nearest bone.
    Public Shared Sub Bullet(source As Vector3, target As Vector3, damage As Integer, owner As Entity)
        Dim hit As RaycastResult = Cast(source, target, 0, IntersectOptions.Everything, owner)
        If Not hit.DitHitEntity Then Return
        Dim e As Entity = hit.HitEntity
        e._lastDamager = owner
        If TypeOf e Is Ped Then
            Dim nearest As Integer = 0
            Dim best As Single = Single.MaxValue
            For Each b As Bone In [Enum].GetValues(GetType(Bone))
                Dim d As Single = DirectCast(e, Ped).GetBoneCoord(b).DistanceTo(hit.HitCoords)
                If d < best Then best = d : nearest = CInt(b)
            Next
            DirectCast(e, Ped)._lastDamageBone = nearest
        End If
        e.Health -= damage
    End Sub

    Public Shared Function NewHandle() As Integer
        _nextHandle += 1
        Return _nextHandle
    End Function
#End Region

End Class

End Namespace
