' Sets up and tears down the powers of one suited ped. The shared constructor creates the lists
' common to all wearers. The instance constructor fills its own lists, movement and charge
' defaults, hand offset and six stone effects from the suit's ini, adds five melee attacks and
' preloads meteor models, then registers in PortalScript._allEffects. remove leaves that list,
' calls the stop routine of each power, clears the portals, black holes, stone targets and
' explosions it holds, and restores, kills or deletes the ped. UpdateEffects regenerates health
' every 100 frames and plays hit effects on the last damaged bone.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class PortalScript
    Inherits Script

    Partial Public Class Effects
        ''' <summary>
        ''' These lists are Shared, so one set serves every Effects instance. When any instance runs
        ''' remove, it clears _explosions for all wearers.
        ''' </summary>
        Shared Sub New()
            _preloadedModelHashes = New List(Of Integer)()
            _loadedHashes = New List(Of Integer)()
            _extraModels = New List(Of Model)()
            _effectHandles = New List(Of Integer)()
            _activeEffects = New List(Of AirborneProp)()
            _explosions = New List(Of TEnergyExplosion)()
        End Sub

        ''' <summary>
        ''' The powers of pUser wearing pSuit. The caller sets damageCoef (and specialAttack) after this.
        ''' The instance joins _allEffects, so OnTick calls its UpdateFrame every frame until
        ''' remove takes it out again.
        ''' </summary>
        Public Sub New(ByVal pUser As Ped, ByVal pSuit As ActorStats)
            user = pUser
            suit = pSuit
            ' bPlayer picks suit or AI health values in UpdateEffects and decides whether remove
            ' turns player lock-on back on.
            bPlayer = THelper.entityIs(pUser, Game.Player.Character)
            ' The player wearing the suit gets its health, as a spawned wearer gets the AI's.
            If bPlayer Then user.MaxHealth = suit.maxHealth : user.Health = suit.maxHealth

            ' Per-wearer collections are created before LoadHandOffset, the stones and the melee
            ' setup run, because those may use the instance.
            protectedEntities = New List(Of Entity)()
            portalsList = New List(Of TPortal)()
            blackHoles = New List(Of TBlackHole)()
            _stoneTargets = New List(Of TStonePed)()
            _handEffects = New List(Of HandPowerEffect)()
            _sparedPeds = New List(Of Ped)()
            _snapVictims = New List(Of Ped)()
            _nearbyPeds = New List(Of Ped)()
            _ignoredPeds = New List(Of Ped)()
            Agents = New List(Of PedAgent)()
            _hiddenEntities = New List(Of Entity)()
            _frozenEntities = New List(Of Entity)()
            _affectedHandles = New List(Of Integer)()
            _handBeamFx = New List(Of Integer)()
            _portalTrailFx = New List(Of Integer)()
            _particleHandles = New List(Of Integer)()
            _preloadedModels = New List(Of Model)()

            _weaponHash = CInt(WeaponHash.AdvancedRifle)
            ' A lamp pole is held by its base (PickUpPole attaches it at this offset).
            _attachOffset = Vector3.Zero
            ' Ground speed is _maxJumpSpeed per sprint level: a sprint starts at level 1 (10 m/s) and
            ' rises by 0.0225 a frame to the top level 4 (40 m/s); the walk goes at level 0.25. The
            ' walk level and the top level are _walkLevel and _sprintMaxLevel, and the clip
            ' speed scale is _sprintAnimSpeedScale (Effects.SprintLoop).
            _maxJumpSpeed = 10
            sprintMinLevel = 1
            _sprintAcceleration = 1
            _sprintMaxLevel = 4
            _sprintAnimSpeedScale = 1.2
            _walkLevel = 0.25
            sprintLevel = sprintMinLevel
            WalkMode = 1
            _sprintAnimDict = SprintAnimDict
            _sprintAnimName = SprintAnimName
            ' An AI runs to its target with the same clip, from 15 m/s up.
            _animDict = SprintAnimDict
            _animName2 = SprintAnimName
            _sprintSpeed = 15
            _sprintJustStarted = True
            ' A special attack is fully charged after 2 s.
            _chargeDurationMs = 2000
            _baseTimeScale = 1
            _timeScaleMultiplier = 1
            ' Full pedestrian and traffic density; each mass kill takes a step off (StartSnapSequence).
            FleeCooldown = 1
            _fleeRadius = 1
            ' Starting timerNotJumping at construction makes any "time since not jumping" check
            ' count from the moment the powers were granted.
            timerNotJumping = Now

            ' The hand offset and its coefficient come from the suit's ini (written with these
            ' defaults where missing).
            handOffsetCoef = 1
            ' handOffsetCoef is set to 1 first because LoadHandOffset passes the current values as
            ' read defaults. With no ini entry the coefficient stays 1, and getHandOffset returns
            ' handOffset unscaled.
            LoadHandOffset()

            ' The six stones, each with the offset and glow size last saved for it in the suit's ini
            ' (TGlovePowerFX.saveOffset writes them under the same keys).
            Dim ini As New IniFile(suit.suit.SettingsFile)
            ' The defaults share X and Z and step Y by 0.012 from -0.03 to 0.03, spacing the six
            ' glows evenly. The ini values read in the loop below replace them.
            mindStone = New TGlovePowerFX(Me, "Mind", System.Drawing.Color.Yellow, New Vector3(0.26F, -0.03F, 0.03F))
            soulStone = New TGlovePowerFX(Me, "Soul", System.Drawing.Color.Orange, New Vector3(0.26F, -0.018F, 0.03F))
            realityStone = New TGlovePowerFX(Me, "Reality", System.Drawing.Color.Red, New Vector3(0.26F, -0.006F, 0.03F))
            spaceStone = New TGlovePowerFX(Me, "Space", System.Drawing.Color.Blue, New Vector3(0.26F, 0.006F, 0.03F))
            powerStone = New TGlovePowerFX(Me, "Power", System.Drawing.Color.Purple, New Vector3(0.26F, 0.018F, 0.03F))
            timeStone = New TGlovePowerFX(Me, "Time", System.Drawing.Color.Green, New Vector3(0.26F, 0.03F, 0.03F))
            stones = New List(Of TGlovePowerFX) From {mindStone, soulStone, realityStone, spaceStone, powerStone, timeStone}
            For Each st As TGlovePowerFX In stones
                ' Keys are the key prefix plus the stone's name, e.g. GloveOffsetKey & "Mind". The
                ' constructor defaults serve as fallback values.
                st.offset = ini.ReadVector3(TokenDecoder.GloveOffsetKey & st.name, TokenDecoder.DatabaseSection, st.offset, True)
                st.glowSizeCoef = ini.ReadDouble(TokenDecoder.GloveSizeKey & st.name, TokenDecoder.GloveSection, st.glowSizeCoef, True)
            Next

            ' liftThrown is built before registration, since remove calls liftThrown.Release.
            liftThrown = New LiftController(Me)
            InitMeleeAttacks()
            PreloadMeteorModels()

            ' Registration is the last step, so OnTick only reaches an instance whose stones,
            ' lists and attacks already exist.
            PortalScript._allEffects.Add(Me)
        End Sub

        Private Sub LoadHandOffset()
            Dim ini = New IniFile(suit.suit.SettingsFile)

            Me.handOffset = ini.ReadVector3(TokenDecoder.HandSection, TokenDecoder.HandOffsetKey, Me.handOffset, True)
            Me.handOffsetCoef = ini.ReadDouble(TokenDecoder.HandCoefSection, TokenDecoder.HandOffsetCoefKey, Me.handOffsetCoef, True)
        End Sub

        ''' <summary>
        ''' Scales the ini offset uniformly, e.g. handOffset (0.1, 0, 0.05) with coefficient 2 gives
        ''' (0.2, 0, 0.1).
        ''' </summary>
        Public Function getHandOffset() As Vector3
            Return handOffset * CSng(handOffsetCoef)
        End Function

        ''' <summary>
        ''' Each construction appends five entries, each bound to this user, to the shared
        ''' THelper.meleeAttacks list.
        ''' </summary>
        Private Sub InitMeleeAttacks()
            Dim ma As THelper.TMeleeAttack

            '1
            ma = New THelper.TMeleeAttack(user)

            ma.anim = TokenDecoder.AttackAnim1
            ma.setAnimSet(TokenDecoder.AttackAnimSet1)
            ' Relative front 3 and top 2 push a victim forward and upward. Attack 5 uses top 0.5
            ' for a flatter push.
            ma.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 2.0F
            ma.playSpeed = 1.5
            ma.hitTime = 0.234
            ma.endTime = 0.529
            ma.chargeTime = 0
            ma.bChangeUserHeading = False
            ma.hitForceCoef = 1.0
            ma.distToKeep = 2.0

            THelper.meleeAttacks.Add(ma)

            '2
            ma = New THelper.TMeleeAttack(user)

            ma.anim = TokenDecoder.AttackAnim2
            ma.setAnimSet(TokenDecoder.AttackAnimSet2)
            ma.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 2.0F
            ma.playSpeed = 1.5
            ma.hitTime = 0.185
            ma.endTime = 0.307
            ma.chargeTime = 0
            ma.bChangeUserHeading = False
            ma.hitForceCoef = 1.0
            ma.distToKeep = 4.0

            THelper.meleeAttacks.Add(ma)

            '3
            ma = New THelper.TMeleeAttack(user)

            ma.anim = TokenDecoder.AttackAnim3
            ma.setAnimSet(TokenDecoder.AttackAnimSet3)
            ma.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 2.0F
            ma.playSpeed = 1.5
            ma.hitTime = 0.267
            ma.endTime = 0.442
            ma.chargeTime = 0
            ma.bChangeUserHeading = False
            ma.hitForceCoef = 1.0
            ma.distToKeep = 4.0

            THelper.meleeAttacks.Add(ma)

            '4
            ma = New THelper.TMeleeAttack(user)

            ma.anim = TokenDecoder.AttackAnim4
            ma.setAnimSet(TokenDecoder.AttackAnimSet4)
            ma.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 2.0F
            ma.hitTime += 0.02
            ma.playSpeed = 1.5
            ma.hitTime = 0.31
            ma.endTime = 0.57
            ma.chargeTime = 0
            ma.bChangeUserHeading = False
            ma.hitForceCoef = 1.0
            ma.distToKeep = 2.0

            THelper.meleeAttacks.Add(ma)

            '5
            ma = New THelper.TMeleeAttack(user)

            ma.anim = TokenDecoder.AttackAnim5
            ma.setAnimSet(TokenDecoder.AttackAnimSet5)
            ma.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 0.5F
            ma.playSpeed = 1.5
            ' Only attack 5 names an effect bone, the right foot. The other attacks keep the
            ' default set in TMeleeAttack.
            ma.fxBone = Bone.SKEL_R_Foot
            ma.hitTime = 0.224
            ma.endTime = 0.52
            ma.chargeTime = 0
            ma.bChangeUserHeading = False
            ma.hitForceCoef = 1.0
            ma.distToKeep = 1.0

            THelper.meleeAttacks.Add(ma)

            ' This loop walks the whole shared list, so entries added by earlier instances are
            ' also set to not clear tasks.
            For Each ma In THelper.meleeAttacks : ma.clearTasks = False : Next
        End Sub

        ''' <summary>
        ''' bKill kills the wearer and bDelete deletes a non-player wearer after cleanup. The prop
        ''' and lift are released inside Try blocks, so a failure there does not stop the rest of
        ''' the teardown. The instance leaves _allEffects before the power routines run, so OnTick
        ''' stops updating it.
        ''' </summary>
        Public Sub remove(ByVal bKill As Boolean, ByVal bDelete As Boolean)
            If bPlayer Then Native.Function.Call(Hash.SET_PLAYER_LOCKON, Game.Player, True)

            Try : If THelper.Exists(_handProp) Then _handProp.Delete()
            Catch : End Try
            Try : liftThrown.Release()
            Catch : End Try

            PortalScript._allEffects.Remove(Me)

            ReleaseBlackHole()
            CancelPortalOpening()
            EndTimeFreeze()
            PlayChargeRelease()
            ReleaseGrabbedEntity()
            StopGloveAnims()
            HandleJumpLanding()
            TriggerPanic()
            StopParticleEffects()
            StopSoulDrain()
            ReleasePortal()
            ResetStoneAttack()

            ' The loops run backward so indices stay valid even if an item's remove takes it out
            ' of its list. The lists are then cleared in any case.
            For i = blackHoles.Count - 1 To 0 Step -1
                blackHoles(i).remove()
            Next
            blackHoles.Clear()

            For i = portalsList.Count - 1 To 0 Step -1
                portalsList(i).remove()
            Next
            portalsList.Clear()

            For i = _stoneTargets.Count - 1 To 0 Step -1
                ' Stone targets are exploded rather than just removed, so pending stone victims
                ' still finish.
                _stoneTargets(i).explode()
            Next
            _stoneTargets.Clear()

            For i = _explosions.Count - 1 To 0 Step -1
                _explosions(i).remove()
            Next
            _explosions.Clear()

            ' The wearer may already be gone. If it exists, every proof flag is switched off and
            ' the movement clipset is reset. The player character is never deleted, only killed
            ' when bKill is set.
            If THelper.Exists(user) Then
                THelper.resetPedMovementClipset(user, 1.0)
                THelper.setEntityProofs(user, False, False, False, False, False, False, False, False)
                THelper.resetPedMovementClipset(user, 1.0)
                If bKill Then user.Kill()
                If bDelete AndAlso Not THelper.entityIs(user, Game.Player.Character) Then user.Delete()
            End If

            user = Nothing
        End Sub

        ''' <summary>
        ''' A dead wearer gets no regeneration or hit effects.
        ''' </summary>
        Private Sub UpdateEffects()
            If Not user.IsAlive Then Exit Sub

            ' Regeneration runs every 100th frame and only below 90% of max health, with the AI
            ' values for a non-player. For example, with max 1000 and coefficient 2, health 850
            ' becomes 870. It can overshoot the threshold, e.g. 895 becomes 915.
            If PortalScript._frameCounter Mod 100 = 0 Then
                Dim maxHealth = Me.suit.maxHealth
                Dim healthRegenCoef = Me.suit.healthRegenCoef

                If Not (Me.bPlayer) Then
                    maxHealth = Me.suit.AI_maxHealth
                    healthRegenCoef = Me.suit.AI_healthRegenCoef
                End If

                If user.Health < maxHealth * 0.9 Then
                    With user : .Health = CInt(.Health + 10.0 * healthRegenCoef) : End With
                End If
            End If

            ' Blood is wiped every frame, so wounds never show on the wearer.
            user.ClearBloodDamage()

            Dim boneArg = New OutputArgument
            ' The native returns true only while a last damage bone is recorded. Clearing it at
            ' the end means each hit triggers these effects once.
            If Native.Function.Call(Of Boolean)(Hash.GET_PED_LAST_DAMAGE_BONE, user, boneArg) Then
                Native.Function.Call(CType(&HB8FEAEEBCC127425UL, Hash), user)
                Dim damagedBone = CType(boneArg.GetResult(Of Integer)(), Bone)

                ' One of the two hit effects is chosen with even odds.
                If _random.NextDouble < 0.5 Then
                    THelper.ptfx_triggerOnEntity(user, TokenDecoder.HitFxAsset1, TokenDecoder.HitFxName1, Vector3.Zero, Vector3.Zero, 0.0001, 1.0)
                Else
                    THelper.ptfx_triggerOnEntity(user, TokenDecoder.HitFxAsset2, TokenDecoder.HitFxName2, Vector3.Zero, Vector3.Zero, 0.0001, 1.0)
                End If

                THelper.ptfx_triggerOnPedBone(user, damagedBone, TokenDecoder.BoneFxAsset1, TokenDecoder.BoneFxName1, New Vector3(0.0F, 0.0F, 0.0F), New Vector3(-90.0F, 180.0F, 0.0F), 0.00001, 1.0)
                ' Random.Next(0, 90) gives 0 to 89 degrees on X and Z, and the scale falls between
                ' 1.0 and 1.5.
                THelper.ptfx_triggerOnPedBone(user, damagedBone, TokenDecoder.BoneFxAsset2, TokenDecoder.BoneFxName2, Vector3.Zero, New Vector3(_random.Next(0, 90), 0.0F, _random.Next(0, 90)), 1.0 + _random.NextDouble * 0.5, 1.0)

                Native.Function.Call(Hash.CLEAR_PED_LAST_DAMAGE_BONE, user)
            End If
        End Sub

        ''' <summary>
        ''' The scaled hand offset is applied at the IK right-hand bone through GetBoneCoord. Stone
        ''' and hand effects anchor to this position.
        ''' </summary>
        Public Function getHandPos() As Vector3
            Return user.GetBoneCoord(Bone.IK_R_Hand, Me.getHandOffset())
        End Function
    End Class
End Class
