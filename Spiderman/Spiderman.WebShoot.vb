' Runs the web-shot attack. After key or direct-flag checks, it either leaps toward a targeted
' vehicle or fires a web prop at targetPed while the player's shooting animation is held still. It
' then ends in a pull (punch or kick), a disarm, or a plain finish. It shares targetPed,
' targetVeh, timeInCombat, combatStyle and the wall and air flags with the rest of the Spiderman
' partial class, and clears both targets when it finishes. Every wait is multiplied by
' getTimeScale, so the waits last longer in slow motion. The two object-animation helpers always
' drive "webshoot_o" from animSetMain, and inCombatAnims reads the timeInCombat stamp this method
' keeps refreshing.
Imports System.Windows.Forms
Imports System
Imports GTA
Imports GTA.Native
Imports System.Media

Partial Public Class Spiderman
    Inherits Script

    ''' <summary>
    ''' The optional flags let a caller force a kick, punch or disarm, and any of them skips the
    ''' web-shoot key check below; with all flags False the method runs only while the keyboard key
    ''' or controller button is held.
    ''' </summary>
    Private Sub webshootTick(Optional ByVal bDirectKick As Boolean = False, Optional ByVal bDirectPunch As Boolean = False, Optional ByVal bDirectDisarm As Boolean = False)
        If bWebSwingInProcess Then Return

        If Not bDirectKick AndAlso Not bDirectPunch Then
            If Not bDirectDisarm Then
                If Not Game.IsKeyPressed(hkWebShoot) Then
                    If Not myControl.IsButtonDown(xhkWebShoot, 0) Then Return
                End If
            End If
        End If

        ' With no vehicle targeted, a shot is ignored while either jump-launch animation plays.
        If Not Exists(targetVeh) AndAlso (Player.Character.Animation.IsPlaying(animSetMain, "jump1_launch0") OrElse Player.Character.Animation.IsPlaying(animSetMain, "jump1_launch")) Then Return

        ' Only bikes count as a vehicle attack; the scan below looks within 3 units for a rider
        ' other than the player and makes it targetPed, and a riderless bike falls back to the
        ' vehicle-leap branch.
        Dim bIsAttackingVehicle As Boolean = Exists(targetVeh) AndAlso targetVeh.Model.IsBike
        If bIsAttackingVehicle Then
            Dim tmpPeds() As Ped = World.GetPeds(targetVeh.Position, 3.0F)
            Dim i As Integer
            Dim foundPedOnVehicle As Boolean = False
            For i = 0 To tmpPeds.Length - 1
                ' An error on any one ped is swallowed and the scan moves on to the next.
                Try
                    If (Exists(tmpPeds(i)) AndAlso tmpPeds(i).CurrentVehicle = targetVeh AndAlso tmpPeds(i) <> Player.Character) Then
                        foundPedOnVehicle = True
                        targetPed = tmpPeds(i)
                        Exit For
                    End If
                Catch
                End Try
            Next
            bIsAttackingVehicle = foundPedOnVehicle
        End If

        ' Cars, helicopters, trains and riderless bikes, when no direct attack was asked for, are
        ' handled by leaping at the vehicle instead of webbing a ped.
        If Not bIsAttackingVehicle AndAlso Not bDirectKick AndAlso Not bDirectPunch AndAlso Not bDirectDisarm AndAlso Exists(targetVeh) Then
            bDrawTarget = False

            Dim jumpDistance As Double
            ' Only from the ground and off walls: the distance is clamped to at least 12, so a
            ' vehicle 30 away gives performJumpAnim(24, 0.8, v*15), where v points 15 units above
            ' the vehicle, while one 8 away is treated as 12 (9.6, aim 6 up, scale 6).
            If Not tmpIsInAir AndAlso Not playerInWall Then
                jumpDistance = targetVeh.Position.DistanceTo(Player.Character.Position)
                If jumpDistance < 12 Then
                    jumpDistance = 12
                End If
                performJumpAnim(jumpDistance * 0.8, 0.8, Vector3.Normalize(targetVeh.Position + (Vector3.WorldUp * CSng(jumpDistance) * 0.5F) - Player.Character.Position) * CSng(jumpDistance) * 0.5F, False)
            End If
            If Exists(targetVeh) Then
                ' Non-train vehicles lose half their speed, and a helicopter below the player ends
                ' the method before jumpToSpot.
                If Not targetVeh.Model.IsTrain Then targetVeh.Speed *= 0.5
                If targetVeh.Model.IsHelicopter AndAlso Player.Character.Position.Z > targetVeh.Position.Z Then Return
                jumpToSpot(Game.CurrentCamera.Rotation.X)
            End If
            Return
        End If

        ' The ped path needs helicopterHangOnStartup set, and is blocked while the landing
        ' animation is pending unless the player is on a wall.
        If Not helicopterHangOnStartup Then Return
        If bPlayLandAnim AndAlso Not playerInWall Then Return

        If Not Exists(targetPed) Then Return

        scarePeds(targetPed)
        bDrawTarget = False
        timeInCombat = Now
        combatStyle = TCombatStyle.Normal

        Dim animName, animPushName As String
        animName = "webshoot"
        animPushName = "webshoot_push"
        ' On a wall the player is unfrozen and pushed off 3.5 units opposite their facing, and the
        ' air variants of both animations are used.
        If playerInWall Then
            Player.Character.FreezePosition = False
            performJumpAnim(12, 0.6, (Player.Character.Direction * -3.5F), False)
            animName = "webshoot_air"
            animPushName = "webshoot_push_air"
        End If

        ' The camera heading is saved here and put back on the player at the end of the method.
        Dim initialHeading As Double = Game.CurrentCamera.Heading
        If Exists(targetPed) Then
            Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(targetPed.Position - Player.Character.Position))
        Else
            Player.Character.Heading = Game.CurrentCamera.Heading
        End If
        ' The headingFix offset added here, and again inside the aim loop, is removed once the
        ' push animation starts.
        changePlayerHeading(Player.Character.Heading + headingFix)

        ' When getAObject reports the auxiliary object, it is detached and then reattached,
        ' invisible, to the right hand as the anchor the web model is later attached to.
        If getAObject(webObjectRightAux, "cj_cash_pile_1") Then webObjectRightAux.Detach()
        If Exists(webObjectRightAux) Then
            webObjectRightAux.Collision = True
            webObjectRightAux.AttachToPed(Player.Character, Bone.RightHand, Vector3.Zero, Vector3.Zero)
            webObjectRightAux.Visible = False
            getAObject(webSwingModelRight, sWebObject)
        End If

        If Exists(webSwingModelRight) Then
            playWebObjectAnim(webSwingModelRight, 0.2)
            webSwingModelRight.Visible = False
        End If

        ' The shooting animation runs until its time passes 0.24; currentAnimTime keeps that value
        ' so the aim loop can pin the pose there.
        myNative.securePlayAnim(Nothing, animSetMain, animName, 8, AnimationFlags.Unknown01)
        Wait(10)
        myNative.setAnimSpeed(Nothing, animSetMain.Name, animName, 1)
        Dim currentAnimTime As Double
        Do While Player.Character.Animation.IsPlaying(animSetMain, animName)
            Wait(10)
            currentAnimTime = Player.Character.Animation.GetCurrentAnimationTime(animSetMain, animName)
            If currentAnimTime > 0.24 Then Exit Do
            takePhotoTick(True)
        Loop

        Dim bCanPunchAttack As Boolean = bDirectPunch
        Dim bCanKickAttack As Boolean = bDirectKick
        ' Outside a bike attack, the target gets ragdoll enabled and a 3000 ms being-shot reaction
        ' as soon as the web is fired.
        If Exists(targetPed) AndAlso Not bIsAttackingVehicle Then
            targetPed.PreventRagdoll = False
            targetPed.Euphoria.BeingShot.Start(3000)
        End If

        Dim bWeaponShoot As Boolean = False
        Dim bWeaponDisarm As Boolean = False

        If Exists(webSwingModelRight) AndAlso Exists(webObjectRightAux) Then
            playWebSound()
            webSwingModelRight.Visible = False
            webSwingModelRight.Collision = True
            ' The web model is tied physically to the hand anchor, its animation is restarted at
            ' speed 0.2, and it is shown unless bVideoEditorFix is set.
            [Function].Call("ATTACH_OBJECT_TO_OBJECT_PHYSICALLY", webSwingModelRight, webObjectRightAux, False, 0, 0, 0, 0, 0, 0, 0, 0, 0)

            playWebObjectAnim(webSwingModelRight, 0.2)
            webSwingModelRight.Visible = Not bVideoEditorFix
            bResetWeb = True
            If Not Exists(targetPed) Then
                webSwingModelRight.Rotation = Game.CurrentCamera.Rotation
            Else
                webSwingModelRight.Rotation = Helper.DirectionToRotation(Vector3.Normalize(targetPed.Position - webSwingModelRight.Position), 0)
            End If

            ' The pointer receives the web object's animation time from the native call on each
            ' pass.
            Dim animRealTime As New Pointer(GetType(Single))
            Dim webStartTime As DateTime = Now
            Dim bAnimTimeMax As Boolean = False
            ' The camera rotation at the start, so a web with no ped keeps the first aim.
            Dim targetRotation As Vector3 = Game.CurrentCamera.Rotation
            ' The aim loop runs while the web key is held or the web animation still plays, capped
            ' at 500 * getTimeScale ms: 500 ms at time scale 1, 750 ms at 0.5.
            Do While (Game.IsKeyPressed(hkWebShoot) OrElse myControl.IsButtonDown(xhkWebShoot, 0) OrElse [Function].Call(Of Boolean)("IS_OBJECT_PLAYING_ANIM", webSwingModelRight, "webshoot_o", animSetMain.Name)) AndAlso Now.Subtract(webStartTime).TotalMilliseconds < 500 * getTimeScale()
                Wait(10)
                If Exists(targetPed) Then Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(targetPed.Position - Player.Character.Position)) + headingFix

                ' The player's animation is pinned at the time reached earlier, with a near-zero
                ' speed, so the pose holds while the web stretches out.
                myNative.setAnimPercent(Nothing, animSetMain.Name, animName, currentAnimTime)
                myNative.setAnimSpeed(Nothing, animSetMain.Name, animName, 0.0001)
                [Function].Call("GET_OBJECT_ANIM_CURRENT_TIME", webSwingModelRight, "webshoot_o", animSetMain.Name, animRealTime)

                bCanPunchAttack = bDirectPunch OrElse Game.IsKeyPressed(hkPunchAttack) OrElse myControl.IsButtonDown(xhkPunchAttack, 0)
                bCanKickAttack = bDirectKick OrElse Game.IsKeyPressed(hkKickAttack) OrElse myControl.IsButtonDown(xhkKickAttack, 0)

                If Not Exists(targetPed) Then
                    webSwingModelRight.Rotation = targetRotation
                Else
                    webSwingModelRight.Rotation = Helper.DirectionToRotation(Vector3.Normalize(targetPed.Position - webSwingModelRight.Position), 0)
                    Dim webTargetDistance As Double = targetPed.Position.DistanceTo(webSwingModelRight.Position)
                    ' Once the web animation passes the maximum for this distance, bAnimTimeMax
                    ' stays set and the web is frozen at that maximum on every pass, so its length
                    ' stops at the ped.
                    If bAnimTimeMax OrElse getWebMaxAnimTime(webTargetDistance) < animRealTime.Value Then
                        bAnimTimeMax = True
                        setWebObjectAnimTime(webSwingModelRight, getWebMaxAnimTime(webTargetDistance))
                    End If
                End If

                ' A punch or kick input, or releasing the web key once the web animation is past
                ' 0.2, ends aiming with a successful shot.
                If bCanPunchAttack OrElse bCanKickAttack OrElse (animRealTime.Value > 0.2 AndAlso Not (Game.IsKeyPressed(hkWebShoot) OrElse myControl.IsButtonDown(xhkWebShoot, 0))) Then
                    bWeaponShoot = True
                    Exit Do
                End If
                ' Disarm is taken only when the target holds a weapon other than Unarmed.
                If Exists(targetPed) AndAlso (bDirectDisarm OrElse Game.IsKeyPressed(hkDisarm) OrElse myControl.IsButtonDown(xhkDisarm, 0)) AndAlso targetPed.Weapons.Current <> Weapon.Unarmed Then
                    bWeaponDisarm = True
                    Exit Do
                End If
                ' A vehicle target appearing ends the loop with neither a shot nor a disarm.
                If Exists(targetVeh) Then
                    Exit Do
                End If

                takePhotoTick(True)
            Loop
        End If

        ' For a further 200 * getTimeScale ms the web keeps pointing at the ped before the push
        ' animation plays.
        If bWeaponShoot OrElse bWeaponDisarm Then
            Dim holdStartTime As Date = Now
            Do While Now.Subtract(holdStartTime).TotalMilliseconds < 200 * getTimeScale()
                Wait(10)

                If Exists(webSwingModelRight) AndAlso Exists(targetPed) Then webSwingModelRight.Rotation = Helper.DirectionToRotation(Vector3.Normalize(targetPed.Position - webSwingModelRight.Position), 0)
                takePhotoTick(True)
            Loop
        End If

        If Exists(webSwingModelRight) Then webSwingModelRight.Visible = False
        myNative.setAnimSpeed(Nothing, animSetMain.Name, animName, 1)
        If bWeaponShoot OrElse bWeaponDisarm Then
            myNative.securePlayAnim(Nothing, animSetMain, animPushName, 8, AnimationFlags.Unknown01)
            Wait(10)
            Player.Character.Heading -= headingFix
            myNative.setAnimSpeed(Nothing, animSetMain.Name, animPushName, 1)
            ' The push animation is polled through isPlayingAnim with 0.66 as its last argument.
            Do While (myNative.isPlayingAnim(Nothing, animSetMain.Name, animPushName, 0.66))
                Wait(10)
                takePhotoTick(True)
            Loop
        End If

        ' For a disarm, distance is clamped to at least 10. A ped 20 away is nudged toward the
        ' player with force magnitude 5. After a 20 ms wait the dropped weapon object gets
        ' velocity 60 toward the player's right hand.
        If bWeaponDisarm AndAlso Exists(targetPed) AndAlso targetPed.Weapons.Current <> Weapon.Unarmed Then
            Dim knockOutObject As GTA.Object = Nothing
            Dim currentWeaponCfg As SomeNativeCalls.TWeaponsCfg = myNative.getPedWeaponConfig(targetPed)
            Dim targetDistance As Double = targetPed.Position.DistanceTo(Player.Character.Position)
            [Function].Call("STOP_PED_WEAPON_FIRING_WHEN_DROPPED", targetPed)
            If targetDistance < 10 Then targetDistance = 10
            If Exists(currentWeaponCfg) Then
                knockOutObject = myNative.getPedWeaponObject(targetPed, World.GetAllObjects(currentWeaponCfg.mModel))
            End If
            If Exists(knockOutObject) Then
                targetPed.Velocity = Vector3.Zero
                targetPed.ApplyForce(Vector3.Normalize(Player.Character.Position - targetPed.Position) * CSng(targetDistance) * 0.25F, (Vector3.WorldNorth * 0.2F) + (Vector3.WorldDown * 0.5F))
            End If
            targetPed.DropCurrentWeapon()
            If Exists(knockOutObject) Then
                SomeNativeCalls.waitEx(20)
                If Exists(knockOutObject) Then
                    knockOutObject.ApplyForce(Vector3.Normalize(Player.Character.GetBonePosition(Bone.RightHand) - knockOutObject.Position) * CSng(targetDistance), Vector3.WorldNorth)
                    knockOutObject.Velocity = Vector3.Normalize(Player.Character.GetBonePosition(Bone.RightHand) - knockOutObject.Position) * CSng(targetDistance) * 3.0F
                    knockOutObject.NoLongerNeeded()
                End If
            End If
        End If

        ' The saved point is one direction vector behind the player and serves as the overshoot
        ' check in the pull loop.
        Dim savePedPosition As Vector3
        If (bCanPunchAttack OrElse bCanKickAttack) AndAlso Exists(targetPed) Then
            savePedPosition = Player.Character.Position - Player.Character.Direction
            Dim powerAttackTime As DateTime = Now
            If Not playerInWall AndAlso Not isTouchingVehicle Then
                Player.Character.FreezePosition = True
            End If
            If Exists(targetPed) Then
                If bIsAttackingVehicle Then targetPed.Task.ClearAllImmediately()

                targetPed.Velocity = Vector3.Zero
                [Function].Call("ON_FIRE_SCREAM", targetPed)
                targetPed.PreventRagdoll = False
                targetPed.ForceRagdoll(1000, True)
                targetPed.ApplyForce(Vector3.Normalize(Player.Character.Position - targetPed.Position) * 2.0F * CSng(getAttackPhysicsForce(targetPed)))
                ' The ped is launched at a point raised 0.07 per unit of distance above the player
                ' (1.4 up from 20 away), scaled by 45 times getAttackPhysicsForce.
                targetPed.Velocity = Vector3.Normalize(Player.Character.Position + (Vector3.WorldUp * CSng(targetPed.Position.DistanceTo(Player.Character.Position) * 0.07)) - targetPed.Position) * 45.0F * CSng(getAttackPhysicsForce(targetPed))
            End If
            ' Pulling stops when the ped is within 2 units, after 1500 * getTimeScale ms, or once
            ' the ped is nearer the point behind the player than the player, meaning it has flown
            ' past.
            Do While Exists(targetPed) AndAlso targetPed.Position.DistanceTo(Player.Character.Position) > 2 AndAlso Now.Subtract(powerAttackTime).TotalMilliseconds < 1500 * getTimeScale()
                If targetPed.Position.DistanceTo(savePedPosition) < targetPed.Position.DistanceTo(Player.Character.Position) Then Exit Do
                ' When the push animation is almost done, movement and crouch flags are cleared
                ' and combat switches to Fight, with the idle animation only off walls.
                If Player.Character.Animation.GetCurrentAnimationTime(animSetMain, animPushName) > 0.99 Then
                    bMoveForward = False
                    bMoveBackward = False
                    bMoveLeft = False
                    bMoveRight = False
                    bCrouched = False

                    timeInCombat = Now
                    combatStyle = TCombatStyle.Fight

                    If Not playerInWall Then
                        idleAnimTick()
                    End If
                End If
                Wait(10)
                takePhotoTick(True)
            Loop

            myNative.setAnimSpeed(Nothing, animSetMain.Name, animPushName, 1)
            ' A ped that ends within 3 units of the point in front of the player keeps 85% of its
            ' velocity and is handed to punchAttackTick with the same punch and kick choice.
            If Not playerInWall AndAlso Exists(targetPed) Then
                If targetPed.Position.DistanceTo(Player.Character.GetOffsetPosition(Vector3.RelativeFront)) <= 3 Then
                    targetPed.Velocity *= 0.85F
                    punchAttackTick(targetPed, bCanPunchAttack, bCanKickAttack)
                End If
            End If

            ' For a bike, every rider found within 3 units has its tasks cleared and gets the 3000
            ' ms being-shot reaction.
            If bIsAttackingVehicle AndAlso Exists(targetVeh) Then
                Dim tmpPeds() As Ped = World.GetPeds(targetVeh.Position, 3.0F)
                Dim i As Integer
                For i = 0 To tmpPeds.Length - 1
                    Try
                        If (Exists(tmpPeds(i)) AndAlso tmpPeds(i).CurrentVehicle = targetVeh AndAlso tmpPeds(i) <> Player.Character) Then
                            tmpPeds(i).Task.ClearAllImmediately()
                            tmpPeds(i).PreventRagdoll = False
                            tmpPeds(i).Euphoria.BeingShot.Start(3000)
                        End If
                    Catch
                    End Try
                Next
            End If

            ' The player is always unfrozen after a pull, even when the wall or vehicle-contact
            ' checks skipped the freeze.
            Player.Character.FreezePosition = False
        Else
            ' Without a pull, the method waits for the shooting animation to reach 0.99.
            Do While myNative.isPlayingAnim(Nothing, animSetMain.Name, animName, 0.99)
                Wait(10)
                takePhotoTick(True)
            Loop
        End If

        If Exists(targetPed) Then
            scarePeds(targetPed)
        End If
        ' Clearing both targets means the next call must find a new ped or vehicle before it can
        ' act.
        Player.Character.Heading = initialHeading

        timeInCombat = Now
        combatStyle = TCombatStyle.Fight
        targetPed = Nothing
        targetVeh = Nothing
    End Sub

    ''' <summary>
    ''' Gives a multiplier for millisecond durations: 1 at time scale 1 and 1.5 at time scale 0.5,
    ''' so waits grow as the game slows.
    ''' </summary>
    Public Shared Function getTimeScale() As Double
        Return 2 - currentTimeScale
    End Function

    ''' <summary>
    ''' Starts "webshoot_o" on the object, sets its speed, then rewinds it to time 0, so every shot
    ''' starts the web from its beginning.
    ''' </summary>
    Private Sub playWebObjectAnim(ByVal obj As GTA.Object, ByVal speed As Double)
        [Function].Call("PLAY_OBJECT_ANIM", obj, "webshoot_o", animSetMain.Name, 1000.0, 0, 1)
        [Function].Call("SET_OBJECT_ANIM_SPEED", obj, "webshoot_o", animSetMain.Name, speed)
        [Function].Call("SET_OBJECT_ANIM_CURRENT_TIME", obj, "webshoot_o", animSetMain.Name, 0.0)
    End Sub

    ''' <summary>
    ''' Setting the speed to 0 before the time freezes the web at that point instead of letting it
    ''' play on.
    ''' </summary>
    Private Sub setWebObjectAnimTime(ByVal obj As GTA.Object, ByVal animTime As Double)
        [Function].Call("SET_OBJECT_ANIM_SPEED", obj, "webshoot_o", animSetMain.Name, 0)
        [Function].Call("SET_OBJECT_ANIM_CURRENT_TIME", obj, "webshoot_o", animSetMain.Name, animTime)
    End Sub

    ''' <summary>
    ''' True for 5000 * getTimeScale ms after timeInCombat was last stamped, which webshootTick does
    ''' at the start, during the pull and at the end.
    ''' </summary>
    Private Function inCombatAnims() As Boolean
        Return Now.Subtract(timeInCombat).TotalMilliseconds < 5000 * getTimeScale()
    End Function

End Class
