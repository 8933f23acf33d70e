' Drives the character's melee hits, jumps, mid-air falls and landings, and the on-screen target
' marker, all working on shared fields of the partial Spiderman class. jumpTick starts a jump and
' sets flags such as bSprintJumpInProcess, bJumpFromHigh, timeKeepCamActive and
' timeKeepSmallFallAnim, which landTick then reads tick by tick to pick and scrub the air and
' landing animations and push the player down. hitPed damages and knocks back a ped and first
' calls scarePeds. targetVisualTick picks the marker target and slows time through setTimeScale
' while aiming at a ground spot. getAObject hands out hidden world objects and records them in
' protectedObjectsList.
Imports GTA
Imports GTA.Native
Imports System.Drawing

Partial Public Class Spiderman
    Inherits Script

    ''' <summary>
    ''' Collects the peds of every enemyList entry into tPeds; a failing entry is skipped by the
    ''' empty Catch. The native call then runs around the local player's position only when p is
    ''' Nothing or not an enemy.
    ''' </summary>
    Public Shared Sub scarePeds(ByVal p As Ped)
        Dim tPeds As New List(Of GTA.Ped)
        For Each e As TEnemy In enemyList
            Try
                If Not e.p Is Nothing Then
                    tPeds.Add(e.p)
                End If
            Catch ex As Exception
            End Try
        Next

        If p Is Nothing OrElse Not isAEnemy(p) Then
            myNative.scarePeds(Game.LocalPlayer.Character.Position, 25, 2, tPeds)
        End If
    End Sub
    ''' <summary>
    ''' Ignores the player. Runs scarePeds, clears the ped's tasks and holds off ragdoll while the
    ''' hit animation and damage are applied; ragdoll comes back only when the hit kills the ped.
    ''' Any exception ends the hit silently.
    ''' </summary>
    Private Sub hitPed(ByVal p As Ped, ByVal dir As Vector3, ByVal damage As Short, ByVal animDamage As String)
        Try
            If p = Player.Character Then Exit Sub

            scarePeds(p)

            p.CancelAmbientSpeech()
            p.Task.ClearSecondary()
            p.Task.ClearAllImmediately()
            p.PreventRagdoll = True

            ' Next(-10, 20) adds -10 to 19, so a base damage of 30 becomes 20 to 49.
            damage += TRandom.Next(-10, 20)


            SomeNativeCalls.triggerPTFXOnPedBone("blood_shotgun_exit", p, Bone.Head, Vector3.Zero, Vector3.Zero, 1)

            SomeNativeCalls.playSoundFromPed("ped_collisions_body_collision", p, -1)

            ' Knockback only applies when the hit will leave the ped alive; the push direction is
            ' dir plus the player's facing, scaled by getAttackPhysicsForce.
            If p.Health - damage > 0 Then
                p.Velocity = (dir + Player.Character.Direction) * getAttackPhysicsForce(p)
            End If

            If animDamage <> "" Then
                p.Animation.Play(animSetDamage, animDamage, 8, AnimationFlags.Unknown01)
            End If

            GTA.Native.Function.Call("SET_CHAR_WILL_MOVE_WHEN_INJURED", p, False)
            GTA.Native.Function.Call("damage_char", p, damage, 2)
            ' Health is read again after damage_char, so this branch follows the real outcome
            ' rather than the estimate used for knockback.
            If p.Health <= 0 Then
                p.PreventRagdoll = False

                ' The dying ped gets a 5000 ms euphoria reaction. Velocity is zeroed and, after a
                ' 10 ms wait, a small push along the player's facing replaces the knockback.
                p.Euphoria.BeingShot.Start(5000)
                p.Velocity = Vector3.Zero
                Wait(10)
                p.ApplyForce(Player.Character.Direction * 3, Vector3.RelativeTop)
            Else
                ' A survivor is set to hate the player group.
                p.ChangeRelationship(GTA.RelationshipGroup.Player, GTA.Relationship.Hate)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fires on the jump key or pad button when the player is not in water. It is refused while the
    ''' player is airborne with helicopterHangOnStartup set, or while any launch, land or breakfall
    ''' animation is still playing, so a jump cannot restart itself mid-air.
    ''' </summary>
    Private Sub jumpTick()
        If Not bPlayerInWater AndAlso (myNative.isGameKeyDown(GameKey.Jump) OrElse myControl.isButtonDown(xhkJump, 0)) Then
            If Not ((tmpIsInAir AndAlso helicopterHangOnStartup) OrElse (Player.Character.Animation.isPlaying(animSetMain, "jump1_launch0") OrElse Player.Character.Animation.isPlaying(animSetMain, "jump1_launch") OrElse Player.Character.Animation.isPlaying(animSetMain, "land") OrElse Player.Character.Animation.isPlaying(animSetMain, "land0") OrElse Player.Character.Animation.isPlaying(animSetMain, "breakfall"))) Then
                endHeliRide()
                Player.Character.FreezePosition = False


                ' Sprint-jump eligibility is measured before tasks are cleared and the jump
                ' animation starts. It needs bSprint and a speed above 12.
                Dim bCanSprintJump As Boolean = False
                bSprintJumpInProcess = False
                If bSprint AndAlso (Player.Character.Velocity.Length > 12) Then
                    bCanSprintJump = True
                End If


                Player.Character.Task.ClearAllImmediately()

                ' Refreshing timeKeepCamActive keeps landTick calling camTick for about a second,
                ' scaled by time scale, even when no landing animation is due.
                camTick(0, False)
                timeKeepCamActive = Now

                ' When jumping off a wall, the push is 2.5 units opposite the facing, together
                ' with a bigger first argument than a normal jump.
                If playerInWall Then
                    performJumpAnim(20, 0.06, Player.Character.Direction * -2.5, False)
                Else
                    performJumpAnim(15, 0.06, Vector3.Zero, False)
                End If

                ' These seed the hover loop in landTick: once the mid-air animation passes 0.8, it
                ' rocks towards a random point in 0.9 to 0.98, moving forward first.
                nextJumpIdleAnimStartTime = 0.8
                nextJumpIdleAnimTime = 0.9 + 0.08 * TRandom.NextDouble()
                nextJumpIdleAnimCoef = 1

                counterReloadcarsAroundPlayer = 10

                timeIgnoreWall = Now


                ' A high jump needs sprinting and ground more than 20 below at 5 or 10 units
                ' ahead. Example: player Z 50 and ground ahead at Z 25 gives a drop of 25, so it
                ' counts.
                bJumpFromHigh = bSprint AndAlso _
                            ((Player.Character.Position.Z - GTA.World.GetGroundPosition(Player.Character.Position + Player.Character.Direction * 5, GroundType.NextBelowCurrent).Z > 20) OrElse _
                            (Player.Character.Position.Z - GTA.World.GetGroundPosition(Player.Character.Position + Player.Character.Direction * 10, GroundType.NextBelowCurrent).Z > 20))

                ' A high jump gets an immediate up-and-forward force. Otherwise a fast sprint
                ' marks the player airborne, clears any ground target and starts the
                ' sprint_jump_ground1 sequence that landTick plays.
                If bJumpFromHigh Then
                    applyForceToPlayer(Player.Character.Direction * 1.5 + Vector3.WorldUp * 3, Vector3.Zero, False)
                ElseIf bCanSprintJump Then
                    tmpIsInAir = True
                    targetGround = Vector3.Zero
                    bSprintJumpInProcess = True
                End If

                ' Leaving a wall starts a 2000 ms, time-scaled window in which landTick keeps the
                ' small hovering fall animation instead of the big dive.
                If playerInWall Then
                    timeKeepSmallFallAnim = Now
                End If
                playerInWall = False

            End If
        End If
    End Sub



    ''' <summary>
    ''' Runs only while helicopterHangOnStartup is set and the player is out of water, and either a
    ''' landing animation is wanted outside a web swing or jumpTick's camera window is open. In any
    ''' other case fallTimeCoef and the big-fall flags are reset, so the extra fall force starts
    ''' again from zero next time.
    ''' </summary>
    Private Sub landTick()
        If helicopterHangOnStartup AndAlso Not bPlayerInWater AndAlso ((bPlayLandAnim AndAlso Not bWebSwingInProcess) OrElse Now.Subtract(timeKeepCamActive).TotalMilliseconds < 1000 * getTimeScale()) Then
            camTick(0, False)

            ' The camera-only case ends here; the animation work below needs bPlayLandAnim outside
            ' a web swing.
            If Not (bPlayLandAnim AndAlso Not bWebSwingInProcess) Then
                Exit Sub
            End If

            ' Falling faster than 4.5 downward uses jump1_launch, otherwise jump1_launch0; later
            ' code plays and scrubs whichever is chosen.
            If getPlayerVelocity.Z < -4.5 Then
                midAirAnim = "jump1_launch"
            Else
                midAirAnim = "jump1_launch0"
            End If


            ' On the ground: both launch animations go back to normal speed and the landing is
            ' chosen from horizontal speed. Above 12 with ground within 2.4 and no vehicle contact
            ' gives breakfall and resets combat timing; above 11 gives land; else land0. The
            ' velocity is then halved.
            If Not tmpIsInAir Then

                myNative.setAnimSpeed(Nothing, animSetMain.Name, "jump1_launch", 1)
                myNative.setAnimSpeed(Nothing, animSetMain.Name, "jump1_launch0", 1)

                Dim vel As Vector3 = Player.Character.Velocity
                vel.Z = 0
                If Not isTouchingVehicle AndAlso vel.Length > 12 AndAlso groundDistance < 2.4 Then
                    Player.Character.Animation.Play(animSetMain, "breakfall", 8, AnimationFlags.Unknown01)

                    timeInCombat = Now
                    combatStyle = TCombatStyle.normal
                Else
                    If vel.Length > 11 Then
                        Player.Character.Animation.Play(animSetMain, "land", 8, AnimationFlags.Unknown01)
                    Else
                        Player.Character.Animation.Play(animSetMain, "land0", 8, AnimationFlags.Unknown01)
                    End If
                End If
                changePlayerVelocity(getPlayerVelocity() * 0.5)


                bStartBigFallAnim = True
                bBigFallInProgress = False
            Else
                ' Horizontal velocity is recorded only while more than 10 above ground.
                If groundDistance > 10 Then
                    playerVelInAir = getPlayerVelocity()
                    playerVelInAir.Z = 0
                End If

                ' Holding forward pushes forward once the launch animation is past 0.3, twice as
                ' hard during a big fall, and discards leftover swing momentum. Otherwise that
                ' momentum decays: above 20 it is scaled by 0.98 and set as the velocity (25
                ' becomes 24.5); from 5 to 20 it is scaled by 0.95 and 10% of its horizontal part
                ' is applied as force; at 5 or less nothing happens.
                If bMoveForward AndAlso (Player.Character.Animation.GetCurrentAnimationTime(animSetMain, midAirAnim) > 0.3 OrElse bBigFallInProgress) Then
                    applyForceToPlayer(Player.Character.Direction * 0.2, Vector3.Zero, False)
                    If bBigFallInProgress Then
                        applyForceToPlayer(Player.Character.Direction * 0.2, Vector3.Zero, False)
                    End If
                    webSwingAccVelocity = Vector3.Zero
                Else
                    If webSwingAccVelocity.Length > 20 Then
                        webSwingAccVelocity = webSwingAccVelocity * 0.98
                        changePlayerVelocity(webSwingAccVelocity)
                    ElseIf webSwingAccVelocity.Length > 5 Then
                        webSwingAccVelocity = webSwingAccVelocity * 0.95
                        Dim v As Vector3 = webSwingAccVelocity
                        v.Z = 0
                        applyForceToPlayer(v * 0.1, Vector3.Zero, False)
                    End If
                End If


                ' For one time-scaled second after a web swing, high above ground, the dive flags
                ' follow whether dive_loop or dive_start is already playing.
                If Now.Subtract(timeInWebSwing).TotalMilliseconds < 1000 * getTimeScale() AndAlso groundDistance > 10 Then
                    bPlayDive_LoopAnim = Not Player.Character.Animation.isPlaying(animSetMain, "dive_loop")
                    bStartBigFallAnim = bPlayDive_LoopAnim AndAlso Not Player.Character.Animation.isPlaying(animSetMain, "dive_start")
                End If

                ' Only one branch runs per tick, in this priority: sprint-jump sequence,
                ' post-swing random animation, high-jump dive, small hovering fall, big dive.
                If bSprintJumpInProcess Then
                    camTick(0, False)
                    ' Sprint jump: sprint_jump_ground1 plays at speed 3.1. Once it is no longer
                    ' within its first 0.95, the mid-air animation takes over from 0.28 at normal
                    ' speed and the sequence ends. Holding forward adds a push in between.
                    If Not myNative.isPlayingAnim(Nothing, animSetMain.Name, midAirAnim, 0.27) Then
                        If Not Player.Character.Animation.isPlaying(animSetMain, "sprint_jump_ground1") Then
                            myNative.securePlayAnim(Nothing, animSetMain, "sprint_jump_ground1", 8, AnimationFlags.Unknown01)
                            Wait(10)
                            myNative.setAnimSpeed(Nothing, animSetMain.Name, "sprint_jump_ground1", 3.1)
                        ElseIf Not myNative.isPlayingAnim(Nothing, animSetMain.Name, "sprint_jump_ground1", 0.95) Then
                            myNative.securePlayAnim(Nothing, animSetMain, midAirAnim, 4, AnimationFlags.Unknown01)
                            Wait(10)
                            myNative.setAnimPercent(Nothing, animSetMain.Name, midAirAnim, 0.28)
                            myNative.setAnimSpeed(Nothing, animSetMain.Name, midAirAnim, 1)
                            bSprintJumpInProcess = False
                        ElseIf bMoveForward Then
                            applyForceToPlayer(Player.Character.Direction * 0.5, Vector3.Zero, False)
                        End If
                    End If
                ElseIf myNative.isPlayingAnim(Nothing, animSetMain.Name, randomAnimAfterWebSwing, timeEndrandomAnimAfterWebSwing) Then
                    myNative.setAnimSpeed(Nothing, animSetMain.Name, randomAnimAfterWebSwing, randomAnimAfterWebSwingSpeed)
                    applyForceToPlayer(Vector3.WorldDown * 0.15 + Player.Character.Direction * 0.2, Vector3.Zero, False)
                    timeInWebSwing = Now
                ElseIf Not bPlayDive_LoopAnim AndAlso groundDistance >= 5 AndAlso (bJumpFromHigh OrElse Player.Character.Animation.isPlaying(animSetMain, "sprint_jump")) Then
                    bJumpFromHigh = False

                    ' sprint_jump plays first with an up-forward push. Past 0.4 it hands over to
                    ' dive_start from 0.4, and clearing bStartBigFallAnim stops the big-fall
                    ' branch from restarting dive_start.
                    If Not Player.Character.Animation.isPlaying(animSetMain, "sprint_jump") Then
                        Player.Character.Animation.Play(animSetMain, "sprint_jump", 8, AnimationFlags.Unknown01)
                    Else
                        Dim t As Double = Player.Character.Animation.GetCurrentAnimationTime(animSetMain, "sprint_jump")

                        If t > 0.4 Then
                            bPlayDive_LoopAnim = True
                            myNative.securePlayAnim(Nothing, animSetMain, "dive_start", 5, AnimationFlags.Unknown01)
                            myNative.setAnimPercent(Nothing, animSetMain.Name, "dive_start", 0.4)
                            bStartBigFallAnim = False
                        ElseIf t > 0.4 Then
                            applyForceToPlayer(Vector3.WorldDown * 0.25, Vector3.Zero, False)
                        Else
                            applyForceToPlayer(Vector3.WorldUp * 0.15 + Player.Character.Direction * 0.1, Vector3.Zero, False)
                        End If
                    End If
                ElseIf (Not bPlayDive_LoopAnim AndAlso Not bBigFallInProgress AndAlso (groundDistance < 15 OrElse getPlayerVelocity.Z > -1.5)) OrElse _
                        Now.Subtract(timeKeepSmallFallAnim).TotalMilliseconds < 2000 * getTimeScale() Then

                    ' Playing at speed 0.001 freezes the animation, so its pose is driven by hand
                    ' through setAnimPercent, starting at 0.96.
                    If Not Player.Character.Animation.isPlaying(animSetMain, midAirAnim) Then
                        myNative.securePlayAnim(Nothing, animSetMain, midAirAnim, 7, AnimationFlags.Unknown06 Or AnimationFlags.Unknown01)
                        myNative.setAnimSpeed(Nothing, animSetMain.Name, midAirAnim, 0.001)
                        myNative.setAnimPercent(Nothing, animSetMain.Name, midAirAnim, 0.96)
                    Else
                        webSwingAccVelocity = Vector3.Zero
                        Dim tVal As Double = Player.Character.Animation.GetCurrentAnimationTime(animSetMain, midAirAnim)
                        ' Past 0.74, a downward force of fallTimeCoef is added while vertical
                        ' speed is between -1 and -40. The force grows by 0.01 per tick, so from 0
                        ' it reaches about 1 after roughly 100 ticks.
                        If tVal > 0.74 Then
                            If getPlayerVelocity.Z < -1 AndAlso getPlayerVelocity.Z > -40 Then
                                applyForceToPlayer(Vector3.WorldDown * fallTimeCoef, Vector3.Zero, False)
                                If fallTimeCoef < 1 Then
                                    fallTimeCoef += 0.01
                                End If
                            End If
                        End If


                        ' The frozen pose moves 0.001 per tick towards nextJumpIdleAnimTime. Once
                        ' it passes that point a new one is drawn in 0.9 to 0.98, and the
                        ' direction flips when the pose already lies beyond it, giving a slow
                        ' rocking hover.
                        If tVal > nextJumpIdleAnimStartTime Then
                            If (nextJumpIdleAnimCoef > 0 AndAlso tVal > nextJumpIdleAnimTime) OrElse (nextJumpIdleAnimCoef < 0 AndAlso tVal < nextJumpIdleAnimTime) Then
                                nextJumpIdleAnimTime = 0.9 + 0.08 * TRandom.NextDouble()
                                If tVal > nextJumpIdleAnimTime Then
                                    nextJumpIdleAnimCoef = -1
                                Else
                                    nextJumpIdleAnimCoef = 1
                                End If
                            End If
                            tVal += 0.001 * nextJumpIdleAnimCoef
                            myNative.setAnimSpeed(Nothing, animSetMain.Name, midAirAnim, 0.001)
                            myNative.setAnimPercent(Nothing, animSetMain.Name, midAirAnim, tVal)
                        End If
                    End If
                Else
                    ' Within 10 of the ground the big-fall state is dropped and this tick ends.
                    If groundDistance < 10 Then
                        bBigFallInProgress = False
                        bPlayDive_LoopAnim = False
                        Exit Sub
                    End If

                    ' Big fall: dive_start starts once, is then scrubbed while it is before 0.99,
                    ' and dive_loop takes over after that.
                    If bStartBigFallAnim Then
                        bStartBigFallAnim = False
                        bBigFallInProgress = True
                        myNative.securePlayAnim(Nothing, animSetMain, "dive_start", 5, AnimationFlags.Unknown01)
                    ElseIf myNative.isPlayingAnim(Nothing, animSetMain.Name, "dive_start", 0.99) Then
                        Dim tVal As Double = Player.Character.Animation.GetCurrentAnimationTime(animSetMain, "dive_start")
                        ' Inside the 0.299 to 0.39 window the pose is eased towards a target of
                        ' 0.3 plus downward speed / 30, with speed capped at 30. Example: falling
                        ' at 15 gives a target of 0.8, so a pose of 0.3 moves 10% of the way, to
                        ' 0.35.
                        If tVal >= 0.299 AndAlso tVal < 0.39 Then

                            Dim animSpeed As Double = getPlayerVelocity.Z * -1
                            If animSpeed > 30 Then
                                animSpeed = 30
                            End If
                            If animSpeed > 0 Then
                                animSpeed = animSpeed * 100 / 30 * 0.01
                            Else
                                animSpeed = 0
                            End If

                            animSpeed = 0.3 + animSpeed
                            tVal += (animSpeed - tVal) * 0.1

                            myNative.setAnimPercent(Nothing, animSetMain.Name, "dive_start", tVal)
                        End If
                    ElseIf Not Player.Character.Animation.isPlaying(animSetMain, "dive_loop") Then
                        bPlayDive_LoopAnim = False
                        Player.Character.Animation.Play(animSetMain, "dive_loop", 6, AnimationFlags.Unknown05 Or AnimationFlags.Unknown01)
                    End If


                    ' Same growing downward force as the small fall, with the speed limit at -45.
                    If getPlayerVelocity.Z < -1 AndAlso getPlayerVelocity.Z > -45 Then
                        applyForceToPlayer(Vector3.WorldDown * fallTimeCoef, Vector3.Zero, False)
                        If fallTimeCoef < 1 Then
                            fallTimeCoef += 0.01
                        End If
                    End If
                End If
            End If
        Else
            fallTimeCoef = 0
            bStartBigFallAnim = True
            bBigFallInProgress = False
        End If
    End Sub


    ''' <summary>
    ''' Takes the first object of the model that is not in protectedObjectsList only when tmpO is
    ''' Nothing. If none is found, it creates one on the ground 10 units behind the camera.
    ''' </summary>
    Public Shared Function getAObject(ByRef tmpO As GTA.Object, ByVal sModel As String) As Boolean
        Dim justAcquired As Boolean = False

        If tmpO Is Nothing Then
            For Each o As GTA.Object In GTA.World.GetAllObjects(sModel)
                Try
                    If Not o Is Nothing AndAlso Not protectedObjectsList.Contains(o) Then
                        tmpO = o
                        justAcquired = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next
            If tmpO Is Nothing Then
                tmpO = GTA.World.CreateObject(sModel, SomeNativeCalls.getGroundPos(Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 10, False))
                justAcquired = True
            End If
        End If

        If Not tmpO Is Nothing Then
            ' Only an object gained in this call is detached, hidden and made non-colliding.
            ' Whatever tmpO holds is recorded in protectedObjectsList once, so later calls skip
            ' it.
            If justAcquired Then
                tmpO.Detach()
                tmpO.Visible = False
                tmpO.Collision = False
            End If
            If Not protectedObjectsList.Contains(tmpO) Then
                protectedObjectsList.Add(tmpO)
            End If
        End If

        ' True only when the object was gained in this call; an object passed in already, or a
        ' failed create, gives False.
        Return justAcquired AndAlso Not tmpO Is Nothing
    End Function

    ''' <summary>
    ''' Marker priority is ped, then vehicle, then the ground spot. target3dPos stays Vector3.Zero
    ''' when none applies, and the marker is then hidden.
    ''' </summary>
    Private Sub targetVisualTick()
        bDrawTarget = False

        If bWebSwingInProcess Then Exit Sub

        Dim target3dPos As Vector3

        targetTexture = texTarget

        If Exists(targetPed) Then
            target3dPos = targetPed.GetBonePosition(Bone.Head) + Vector3.WorldUp * 0.2
            ' Marker size shrinks with distance: 3 per unit, capped at 50, from 80, so a ped 10
            ' away gets 50 and the smallest size is 30. Red marks enemies.
            Dim perc As Double = target3dPos.DistanceTo(Player.Character.Position) * 3
            If perc > 50 Then perc = 50
            If isAEnemy(targetPed) Then
                targetColor = Color.Red
            Else
                targetColor = Color.SkyBlue
            End If
            targetTexture = texTarget
            targetSize.X = 80 - perc
            targetSize.Y = 80 - perc
        ElseIf Exists(targetVeh) Then
            target3dPos = targetVeh.Position + Vector3.WorldUp * 1.2
            targetColor = Color.Orange
            targetTexture = texTarget
            ' Vehicles shrink at 4 per unit, so a vehicle 5 away gets a size of 60.
            Dim perc As Double = target3dPos.DistanceTo(Player.Character.Position) * 4
            If perc > 50 Then perc = 50
            targetSize.X = 80 - perc
            targetSize.Y = 80 - perc

        ElseIf bJumpToSpotDown Then
            target3dPos = targetGround
            targetColor = Color.White
            targetTexture = texTargetG
            ' The ground marker starts at 200 and loses 4 per unit, capped at 150, so it never
            ' falls below 50.
            Dim perc As Double = targetGround.DistanceTo(Player.Character.Position) * 4
            If perc > 150 Then perc = 150
            targetSize.X = 200 - perc
            targetSize.Y = 200 - perc
            ' Aiming at a ground spot mid-air slows time to 0.35 unless photo mode is held.
            ' bResetTimeScale records that this code changed it.
            If tmpIsInAir AndAlso Not bTakePhotoDown Then
                setTimeScale(0.35)
                bResetTimeScale = True
            End If
        End If


        ' Normal speed comes back only after the ground aim ends and only if this code slowed
        ' time; photo mode keeps its own scale.
        If Not bJumpToSpotDown AndAlso bResetTimeScale Then
            bResetTimeScale = False
            If Not bTakePhotoDown Then
                setTimeScale(1)
            End If
        End If


        ' A screen position is computed only for a set target that the native check reports
        ' visible.
        If Not target3dPos = Vector3.Zero AndAlso myNative.isCoordVisible(target3dPos, 1, True) Then
            bDrawTarget = True
            target2dPos = myNative.CoordToScreen(target3dPos)
        End If
    End Sub


    ''' <summary>
    ''' The game gets x unchanged, but currentTimeScale stores 0.1 for zero or negative values, so
    ''' the stored scale stays above zero.
    ''' </summary>
    Private Sub setTimeScale(ByVal x As Double)
        GTA.Native.Function.Call("SET_TIME_SCALE", x)
        If x <= 0 Then
            currentTimeScale = 0.1
        Else
            currentTimeScale = x
        End If
    End Sub

End Class
