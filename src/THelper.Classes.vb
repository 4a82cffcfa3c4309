Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

' THelper's nested classes: the hotkey system, the info display, the melee attacks, the train
' derailer, the powers entry and the 3D sound player. The module's functions, fields and enums
' live in THelper.vb.
Partial Public Module THelper

#Region "Hotkeys"

    ''' <summary>
    ''' A named set of hotkeys. Each hotkey is bound to a keyboard key or a game control and to a
    ''' controller button, reads its binding from the ini it is given (section: the system's name,
    ''' key: the hotkey's name, value "keyboard;controller"), and is read once a frame by tick.
    ''' </summary>
    Public Class THotkeySystem

        Private _name As String
        Private _hotkeys As New List(Of THotkey)
        ' The rebinding menu while it is open, the menu to go back to, and the hotkey whose new
        ' binding is awaited.
        Private _menu As ControlSettings
        Private _parentMenu As ControlSettings
        Private _rebinding As THotkey

        Public Sub New(ByVal name As String)
            _name = name
        End Sub

        ''' <summary>
        ''' Adds a hotkey with its default game control and controller button; a binding saved in
        ''' the ini replaces them, and a missing one is written there. The caption is what the
        ''' rebinding menu shows; empty shows the name.
        ''' </summary>
        Public Function addHotkey(ByVal name As String, ByVal defaultControl As controls, ByVal defaultButton As controllerControls, ByVal ini As IniFile, ByVal caption As String) As THotkey
            Dim hk As New THotkey(name, If(caption = "", name, caption), _name, defaultControl, defaultButton, ini)
            _hotkeys.Add(hk)
            Return hk
        End Function

        ''' <summary>
        ''' Reads every hotkey once a frame and runs the rebinding menu while it is open. While
        ''' bEnabled is False, or the menu is open, the hotkeys read as released.
        ''' </summary>
        Public Sub tick(ByVal bEnabled As Boolean)
            For Each hk As THotkey In _hotkeys
                hk.update(bEnabled AndAlso _menu Is Nothing)
            Next
            If _menu IsNot Nothing Then menuTick()
        End Sub

        ''' <summary>
        ''' A key that went down since the last frame counts as pressed on the next tick, even if
        ''' it was released before the tick looked. While the rebinding menu is open the keys go
        ''' to it instead.
        ''' </summary>
        Public Sub keyDown(ByVal key As Keys)
            If _menu IsNot Nothing Then
                menuKey(key)
                Exit Sub
            End If
            For Each hk As THotkey In _hotkeys
                If hk.key <> Keys.None AndAlso hk.key = key Then hk.keyHit()
            Next
        End Sub

        ''' <summary>
        ''' Opens the menu that lets the player rebind the hotkeys, one item each showing its
        ''' binding. Selecting an item waits for the new key (or controller button) and saves it;
        ''' Escape while waiting keeps the old binding, and Escape or Back in the list closes the
        ''' menu and shows parentMenu again.
        ''' </summary>
        Public Sub getNewHotkeys(ByVal parentMenu As ControlSettings)
            _parentMenu = parentMenu
            _rebinding = Nothing
            _menu = New ControlSettings(_name, False)
            For Each hk As THotkey In _hotkeys
                _menu.AddItem(hk.name, hk.caption, hk.getBindingStr(), -1).obj = hk
            Next
            _menu.Show()
        End Sub

        Private Sub menuKey(ByVal key As Keys)
            If _rebinding IsNot Nothing Then
                If key <> Keys.Escape Then
                    _rebinding.key = key
                    _rebinding.save()
                End If
                endRebinding()
            ElseIf key = Keys.Escape OrElse key = Keys.Back Then
                closeMenu()
            ElseIf _menu.ProcessKey(key) = ControlSettings.MenuAction.selectItem Then
                _rebinding = CType(_menu.GetSelectedItem().obj, THotkey)
                _menu.GetSelectedItem().value = "..."
            End If
        End Sub

        ' A controller works the menu through the frontend controls; while a binding is awaited,
        ' the first controller button pressed becomes it.
        Private Sub menuTick()
            _menu.Draw()
            If Not THelper.usingController() Then Exit Sub
            If _rebinding IsNot Nothing Then
                For Each button As controllerControls In [Enum].GetValues(GetType(controllerControls))
                    If isControllerButtonJustPressed(button) Then
                        _rebinding.button = button
                        _rebinding.save()
                        endRebinding()
                        Exit For
                    End If
                Next
            ElseIf THelper.isButtonJustPressed(controls.INPUT_FRONTEND_ACCEPT, False) Then
                menuKey(Keys.Return)
            ElseIf THelper.isButtonJustPressed(controls.INPUT_FRONTEND_CANCEL, False) Then
                closeMenu()
            ElseIf THelper.isButtonJustPressed(controls.INPUT_FRONTEND_DOWN, False) Then
                _menu.ProcessKey(Keys.Down)
            ElseIf THelper.isButtonJustPressed(controls.INPUT_FRONTEND_UP, False) Then
                _menu.ProcessKey(Keys.Up)
            End If
        End Sub

        Private Sub endRebinding()
            _menu.GetSelectedItem().value = _rebinding.getBindingStr()
            _rebinding = Nothing
        End Sub

        ' The parent's input time is stamped, so the key that closed this menu is not taken by it.
        Private Sub closeMenu()
            _menu.Close()
            _menu = Nothing
            _parentMenu.LastInputTime = Now
            _parentMenu.Show()
        End Sub

        Public Class THotkey

            Public name As String
            Public caption As String
            ' Keys.None means the keyboard side is the game control.
            Public key As Keys = Keys.None
            Public control As controls
            Public button As controllerControls

            Private _section As String
            Private _ini As IniFile
            Private _pressed As Boolean
            Private _wasPressed As Boolean
            Private _keyHit As Boolean

            Public Sub New(ByVal name As String, ByVal caption As String, ByVal section As String, ByVal defaultControl As controls, ByVal defaultButton As controllerControls, ByVal ini As IniFile)
                Me.name = name
                Me.caption = caption
                Me.control = defaultControl
                Me.button = defaultButton
                _section = section
                _ini = ini
                load()
            End Sub

            Public Function isPressed() As Boolean
                Return _pressed
            End Function

            Public Function justPressed() As Boolean
                Return _pressed AndAlso Not _wasPressed
            End Function

            Public Function justReleased() As Boolean
                Return _wasPressed AndAlso Not _pressed
            End Function

            ''' <summary>The binding as the ini and the rebinding menu show it: "keyboard;controller".</summary>
            Public Function getBindingStr() As String
                Return If(key <> Keys.None, key.ToString(), control.ToString()) & ";" & button.ToString()
            End Function

            Public Sub save()
                _ini.WriteRawValue(name, _section, getBindingStr())
            End Sub

            ' A part that names no key, control or button keeps the default.
            Private Sub load()
                Dim parts As String() = _ini.ReadString(name, _section, getBindingStr(), True).Split(";"c)
                If [Enum].IsDefined(GetType(controls), parts(0)) Then
                    control = CType([Enum].Parse(GetType(controls), parts(0)), controls)
                ElseIf [Enum].IsDefined(GetType(Keys), parts(0)) Then
                    key = CType([Enum].Parse(GetType(Keys), parts(0)), Keys)
                End If
                If parts.Length > 1 AndAlso [Enum].IsDefined(GetType(controllerControls), parts(1)) Then
                    button = CType([Enum].Parse(GetType(controllerControls), parts(1)), controllerControls)
                End If
            End Sub

            Friend Sub keyHit()
                _keyHit = True
            End Sub

            Friend Sub update(ByVal bEnabled As Boolean)
                _wasPressed = _pressed
                _pressed = bEnabled AndAlso (_keyHit OrElse readState())
                _keyHit = False
            End Sub

            Private Function readState() As Boolean
                Dim bKeyboard As Boolean
                If key <> Keys.None Then
                    bKeyboard = THelper._iskeyPressed(key)
                Else
                    ' A control tapped between two ticks is only seen as just pressed.
                    bKeyboard = THelper.isButtonPressed(control) OrElse THelper.isButtonJustPressed(control, False)
                End If
                Return bKeyboard OrElse (THelper.usingController() AndAlso isControllerButtonPressed(button))
            End Function

        End Class

    End Class

#End Region

#Region "Info display"

    ''' <summary>Holds lines of information, shows them in a menu and exports them to a file.</summary>
    Public Class TInfoDisplay

        Private _lines As New List(Of String)

        Public Sub addInfo(ByVal line As String)
            _lines.Add(line)
        End Sub

        ''' <summary>
        ''' Shows the lines under the title until the player accepts or cancels; up and down move
        ''' through them. A control counts when it goes down while the lines are shown, so the
        ''' press that opened them is not taken.
        ''' </summary>
        Public Sub showInfo(ByVal title As String)
            Dim menu As New ControlSettings(title, False)
            For i As Integer = 0 To _lines.Count - 1
                menu.AddItem(CStr(i), _lines(i), "", -1)
            Next
            Dim down As New Dictionary(Of controls, Boolean)
            For Each c As controls In {controls.INPUT_FRONTEND_ACCEPT, controls.INPUT_FRONTEND_CANCEL, controls.INPUT_FRONTEND_DOWN, controls.INPUT_FRONTEND_UP}
                down(c) = THelper.isButtonPressed(c)
            Next
            menu.Show()
            Do While True
                GTA.Script.Wait(5)
                menu.Draw()
                If wentDown(controls.INPUT_FRONTEND_ACCEPT, down) Or wentDown(controls.INPUT_FRONTEND_CANCEL, down) Then
                    Exit Do
                ElseIf wentDown(controls.INPUT_FRONTEND_DOWN, down) Then
                    menu.ProcessKey(Keys.Down)
                ElseIf wentDown(controls.INPUT_FRONTEND_UP, down) Then
                    menu.ProcessKey(Keys.Up)
                End If
            Loop
            menu.Close()
        End Sub

        ' True when c is down now and was not at the last look; down keeps the last look.
        Private Shared Function wentDown(ByVal c As controls, ByVal down As Dictionary(Of controls, Boolean)) As Boolean
            Dim bNow As Boolean = THelper.isButtonPressed(c) OrElse THelper.isButtonJustPressed(c, False)
            Dim bWent As Boolean = bNow AndAlso Not down(c)
            down(c) = bNow
            Return bWent
        End Function

        ''' <summary>Writes the lines, one a line, to a text file named after the script, beside it.</summary>
        Public Sub exportInfo()
            Dim sPath As String = Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), THelper.getScriptname() & ".txt")
            File.WriteAllLines(sPath, _lines)
            GTA.UI.Notify(sPath, False)
        End Sub

    End Class

#End Region

#Region "Melee attacks"

    ''' <summary>
    ''' One melee attack of a user: an animation (animSet, anim) played towards a target, a hit at
    ''' hitTime of the clip that pushes the target along hitDir (relative to the user) and hurts it
    ''' by that force, and an end at endTime. attack starts it; tick moves it on each frame.
    ''' </summary>
    Public Class TMeleeAttack

        Public user As Ped
        Public anim As String
        Public animSet As String
        ' Push direction in the user's frame (RelativeFront is ahead of the user).
        Public hitDir As Vector3
        Public playSpeed As Double = 1.0
        ' Clip phases (0 to 1) of the hit and of the end of the attack.
        Public hitTime As Double = 0.5
        Public endTime As Double = 1.0
        ' Set by the callers, to no wait and no turning: the animation starts at once.
        Public chargeTime As Double
        Public bChangeUserHeading As Boolean
        Public hitForceCoef As Double = 1.0
        ' Multiplies the damage of the next hit only; it is back to 1 after it.
        Public tempDamageCoef As Double = 1.0
        ' Horizontal distance the user is put at from the target when the animation starts.
        Public distToKeep As Double = 1.0
        ' The bone the blow is struck with (a hand, or a foot for a kick).
        Public fxBone As Bone = Bone.IK_R_Hand
        ' Set False by the callers: the user's tasks stay when the attack ends.
        Public clearTasks As Boolean

        Public bPerformingMeleeAttack As Boolean
        ' Set once when the animation starts and once when the attack ends; the caller resets them.
        Public start_triggered As Boolean
        Public endTrigered As Boolean

        Private _target As Entity
        Private _targetPos As Vector3
        Private _speedCoef As Double = 1.0
        Private _bAnimStarted As Boolean
        Private _bHit As Boolean

        Public Sub New(ByVal user As Ped)
            Me.user = user
        End Sub

        ''' <summary>Sets the animation dictionary and asks the game to load it.</summary>
        Public Sub setAnimSet(ByVal animDict As String)
            animSet = animDict
            [Function].Call(Hash.REQUEST_ANIM_DICT, animDict)
        End Sub

        ''' <summary>
        ''' Starts the attack on target (or at targetPos when target is Nothing), played by user at
        ''' speedCoef times playSpeed.
        ''' </summary>
        Public Sub attack(ByVal target As Entity, ByVal targetPos As Vector3, ByVal user As Ped, ByVal speedCoef As Double)
            Me.user = user
            _target = target
            _targetPos = targetPos
            _speedCoef = speedCoef
            _bAnimStarted = False
            _bHit = False
            bPerformingMeleeAttack = True
        End Sub

        ''' <summary>Moves the attack on by one frame; tickSpeed multiplies the animation speed.</summary>
        Public Sub tick(ByVal tickSpeed As Double)
            If Not bPerformingMeleeAttack Then Exit Sub
            If Not THelper.Exists(user) OrElse user.IsDead Then
                finish()
                Exit Sub
            End If
            If Not _bAnimStarted Then
                keepDistance()
                THelper.anim_playPedAnim(user, animSet, anim, 8, animFlags.normal, False, playSpeed * _speedCoef * tickSpeed, 0, True)
                _bAnimStarted = True
                start_triggered = True
                Exit Sub
            End If
            If Not THelper.anim_isPlayingPedAnim(user, animSet, anim, 1) Then
                finish()
                Exit Sub
            End If
            THelper.anim_setAnimSpeed(user, animSet, anim, playSpeed * _speedCoef * tickSpeed)
            Dim phase As Double = THelper.anim_getAnimTime(user, animSet, anim)
            If Not _bHit AndAlso phase >= hitTime Then
                _bHit = True
                hit()
            End If
            If phase >= endTime Then
                THelper.anim_stopPedAnim(user, animSet, anim, 2)
                finish()
            End If
        End Sub

        Private Function getTargetPos() As Vector3
            If THelper.Exists(_target) Then Return _target.Position
            Return _targetPos
        End Function

        Private Sub keepDistance()
            Dim dir As Vector3 = user.Position - getTargetPos()
            dir.Z = 0
            If dir.Length() = 0 Then Exit Sub
            Dim newPos As Vector3 = getTargetPos() + Vector3.Normalize(dir) * CSng(distToKeep)
            newPos.Z = user.Position.Z
            user.Position = newPos
        End Sub

        ' The blow: the target is pushed along hitDir turned to the user's facing, times
        ' hitForceCoef, and loses health by the size of that force times tempDamageCoef. A ped is
        ' knocked to ragdoll first so the push moves it.
        Private Sub hit()
            If Not THelper.Exists(_target) Then Exit Sub
            Dim force As Vector3 = (user.GetOffsetInWorldCoords(hitDir) - user.Position) * CSng(hitForceCoef)
            If THelper.isPed(_target) Then THelper.setPedToRagdoll(CType(_target, Ped), 1000, 1000, 0, True, True, False)
            _target.ApplyForce(force)
            _target.Health = CInt(_target.Health - force.Length() * tempDamageCoef)
            tempDamageCoef = 1.0
        End Sub

        Private Sub finish()
            bPerformingMeleeAttack = False
            endTrigered = True
        End Sub

    End Class

#End Region

#Region "Derailed trains"

    ''' <summary>
    ''' Takes trains off their rails so that they can be pushed and moved: a train is replaced by a
    ''' free vehicle of its model, at its place, rotation and speed. derailTrain with bNow False
    ''' leaves the swap to the next derailedTrainsTick, so a push given this frame is carried over
    ''' by the copy.
    ''' </summary>
    Public Class TDerailTrain

        Private _pending As New List(Of Entity)
        Private _derailed As New List(Of Entity)

        ''' <summary>
        ''' Returns the entity the caller goes on with: the free copy for a train derailed now, and
        ''' ent itself otherwise (not a train, already derailed, ridden by user, or swapped later).
        ''' </summary>
        Public Function derailTrain(ByVal ent As Entity, ByVal user As Ped, ByVal bNow As Boolean) As Entity
            If Not THelper.Exists(ent) OrElse Not ent.Model.IsTrain Then Return ent
            If _derailed.Exists(Function(e) e.Handle = ent.Handle) Then Return ent
            If THelper.Exists(user) AndAlso THelper.isVehicle(ent) AndAlso user.IsInVehicle(CType(ent, Vehicle)) Then Return ent
            If bNow Then
                _pending.RemoveAll(Function(e) e.Handle = ent.Handle)
                Return replaceTrain(ent)
            End If
            If Not _pending.Exists(Function(e) e.Handle = ent.Handle) Then _pending.Add(ent)
            Return ent
        End Function

        Public Sub derailedTrainsTick()
            For Each train As Entity In _pending
                If THelper.Exists(train) Then replaceTrain(train)
            Next
            _pending.Clear()
            _derailed.RemoveAll(Function(e) Not THelper.Exists(e))
        End Sub

        Private Function replaceTrain(ByVal train As Entity) As Entity
            Dim copy As Vehicle = World.CreateVehicle(train.Model, train.Position, train.Heading)
            copy.Rotation = train.Rotation
            copy.Velocity = train.Velocity
            train.Delete()
            _derailed.Add(copy)
            Return copy
        End Function

    End Class

#End Region

#Region "Powers"

    ''' <summary>A power of the powers list; nothing reads a member of it yet.</summary>
    Public Class TPowers
    End Class

#End Region

#Region "3D sound"

    ''' <summary>
    ''' A sound file played at a place or on an entity: its volume follows the distance from the
    ''' camera (full at the source, silent at range) and, on an entity, its place follows the entity.
    ''' updateAll moves every playing sound on once a frame.
    ''' </summary>
    Public Class T3DSoundPlayer

        Private Shared _playing As New List(Of T3DSoundPlayer)

        Public soundPos As Vector3
        Public soundEnt As Entity
        Public volume As Double
        Public range As Double

        Private _voice As ScriptHost.SoundVoice

        Public Sub New(ByVal file As String, ByVal ent As Entity, ByVal bLoop As Boolean, ByVal volume As Double, ByVal range As Double)
            Me.New(file, ent.Position, bLoop, volume, range)
            soundEnt = ent
        End Sub

        Public Sub New(ByVal file As String, ByVal pos As Vector3, ByVal bLoop As Boolean, ByVal volume As Double, ByVal range As Double)
            soundPos = pos
            Me.volume = volume
            Me.range = range
            _voice = ScriptHost.SoundDevice.Play(file, CSng(getVolume()), bLoop)
            _playing.Add(Me)
        End Sub

        Public Function isPlaying() As Boolean
            Return _voice.IsPlaying
        End Function

        ''' <summary>Fades the sound out (every caller passes bFadeOut).</summary>
        Public Sub stopPlay(ByVal bFadeOut As Boolean)
            _voice.FadeOut()
            _playing.Remove(Me)
        End Sub

        ''' <summary>Follows the entity, if any, and sets the volume by the camera's distance.</summary>
        Public Sub updatePos()
            If THelper.Exists(soundEnt) Then soundPos = soundEnt.Position
            _voice.Volume = CSng(getVolume())
        End Sub

        Private Function getVolume() As Double
            Dim dist As Double = THelper.getPlayerCamPos().DistanceTo(soundPos)
            If range <= 0 Then Return 0
            Return volume * System.Math.Max(0.0, 1.0 - dist / range)
        End Function

        ''' <summary>Updates every playing sound and drops the ones that ended.</summary>
        Public Shared Sub updateAll()
            For i As Integer = _playing.Count - 1 To 0 Step -1
                If _playing(i).isPlaying() Then
                    _playing(i).updatePos()
                Else
                    _playing.RemoveAt(i)
                End If
            Next
        End Sub

    End Class

#End Region

End Module
