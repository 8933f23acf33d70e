' Drives the hero's per-tick behaviour: general_tick samples input into shared fields, decides
' whether the player counts as airborne, and then runs a fixed sequence of feature ticks, or
' clears leftover state when the character cannot animate. The other routines are those features:
' pulling a driver out of a car, throttled spider-sense and shuffled web sounds, web stun shots,
' jumping to a high spot, slow healing and throwing a vehicle. They talk only through class fields
' such as tmpIsInAir, targetPed, vehToThrow and the b* flags. Several of them block inside Wait
' loops until an animation reaches a given stage, calling takePhotoTick or camTick so the camera
' keeps updating meanwhile.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms

Partial Public Class Spiderman
    Inherits Script

    ''' <summary>
    ''' Per-tick handler. Later ticks depend on the fields set at the top, so the input reads and
    ''' the tmpIsInAir decision must stay ahead of the feature calls.
    ''' </summary>
    Private Sub general_tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Nothing runs, not even the menu ticks, until bModOk is set.
        If Not bModOk Then Exit Sub

        ' Plain Or evaluates both mMenu.main_tick and mControls.main_tick every time. OrElse skips
        ' mSuits.main_tick when either of them has already returned True. Any True result sends a
        ' fake Enter key press.
        If mMenu.main_tick() Or mControls.main_tick() OrElse mSuits.main_tick() Then
            fakeKeyDown(Windows.Forms.Keys.Enter)
        End If

        ' With powers off only the target marker is cleared. Everything below is skipped,
        ' including the cleanup branch.
        If Not bPowersOn Then
            bDrawTarget = False

            Exit Sub
        End If

        ' Stick data is refreshed first so the leftStick read below uses this tick's value.
        myControl.UpdateAnalogueSticksData(0)

        bMoveForward = myNative.isGameKeyDown(GameKey.MoveForward)
        bMoveBackward = myNative.isGameKeyDown(GameKey.MoveBackward)
        bMoveLeft = myNative.isGameKeyDown(GameKey.MoveLeft)
        bMoveRight = myNative.isGameKeyDown(GameKey.MoveRight)
        ' A left stick Y of -100 or lower also counts as sprinting, so a fully pushed stick works
        ' the same as the sprint key.
        bSprint = GTA.Game.isGameKeyPressed(GameKey.Sprint) OrElse myControl.leftStick.Y <= -100
        bCrouched = myNative.isGameKeyDown(GameKey.Crouch)
        bJumpToSpotDown = GTA.Game.isKeyPressed(hkJumpToSpot) Or myControl.isButtonDown(xhkJumpToSpot, 0)

        ' Sprinting faster than 2 restarts the combat timer and switches combatStyle back to
        ' normal.
        If bSprint AndAlso getPlayerVelocity.Length > 2 Then
            timeInCombat = Now
            combatStyle = TCombatStyle.normal
        End If

        If Not bTakePhotoDown Then screenFadeTick()

        playerCar = Player.Character.CurrentVehicle

        ' Airborne needs no vehicle, plus one of two things. The first is off the wall, more than
        ' 2.5 above ground, moving vertically within the last 1000 ms scaled by time scale, and
        ' not touching a vehicle. The second is that the air object was kept within the last 500
        ' ms scaled. At time scale 0.5 those windows shrink to 500 and 250 ms.
        If (Not Exists(playerCar)) AndAlso ((Not playerInWall AndAlso groundDistance > 2.5 AndAlso Now.Subtract(timeMovingInZ).TotalMilliseconds < 1000 * getTimeScale() AndAlso Not isTouchingVehicle) OrElse Now.Subtract(timeKeepAirObject).TotalMilliseconds < 500 * getTimeScale()) Then 'if web currently, groundDistance can be bigger
            tmpIsInAir = True
        Else
            tmpIsInAir = False
        End If

        ' Updated after the test above, so it affects the next tick. A player resting 5 above
        ' ground with no vertical speed stops counting as airborne once 1000 ms have passed at
        ' scale 1.
        If Math.Abs(getPlayerVelocity.Z) > 0.5 Then timeMovingInZ = Now

        If isPlayerOkToAnimate() Then

            If tmpIsInAir AndAlso bWebSwingInProcess Then
                ' bResetAirObject keeps this setup to once per swing. It stays set until
                ' hideAirObject runs on the path below.
                If Not bResetAirObject AndAlso checkAirObject() Then
                    airObject.Visible = False
                    airObject.Detach()
                    airObject.FreezePosition = False

                    ' Attaching at zero offset and detaching 10 ms later leaves the object at the
                    ' character's root. The player is then hung 1.2 below it and the object is
                    ' turned to face the player's direction.
                    airObject.AttachToPed(Player.Character, GTA.Bone.Root, Vector3.Zero, Vector3.Zero)
                    Wait(10)
                    airObject.Detach()
                    Native.Function.Call("ATTACH_PED_TO_OBJECT", Player.Character, airObject, False, 0, 0, -1.2, 0, 0, False, False)

                    airObject.Rotation = Helper.DirectionToRotation(Player.Character.Direction, 0)
                    ' timeKeepAirObject keeps the in-air test true for 500 ms, scaled, after this
                    ' point.
                    timeKeepAirObject = Now
                    bResetAirObject = True
                End If
            End If

            ' The air object is released only once the player is grounded, no swing is running and
            ' 500 ms (scaled) have passed since it was last kept.
            If Not tmpIsInAir AndAlso bResetAirObject AndAlso Not bWebSwingInProcess AndAlso Now.Subtract(timeKeepAirObject).TotalMilliseconds > 500 * getTimeScale() Then
                hideAirObject()
            End If

            If tmpIsInAir AndAlso getPlayerVelocity.Length > 20 Then
                ' -1 means no sound ID yet, so an ID is fetched once. The wind loop starts once,
                ' when airborne speed first goes above 20, and bStartWindSound then blocks any
                ' restart.
                If bStartWindSound AndAlso windSoundID = -1 Then windSoundID = SomeNativeCalls.getSoundID()
                If bStartWindSound AndAlso windSoundID <> -1 Then
                    SomeNativeCalls.playSoundFromPed("wind_mt_normal_twinloop", Player.Character, windSoundID)
                    bStartWindSound = False
                End If
            End If

            takePhotoTick(True)
            hangOnHeliTick()
            ripPedsFromVehTick()
            webStunAttackTick()
            landTick()
            airAttackTick()
            timer100MsTick()
            wallCrawlTick()
            ' landTick above still sees the previous tick's value, which webStunAttackTick may
            ' have cleared this tick. The value set here is read on the next tick.
            bPlayLandAnim = tmpIsInAir

            webshootTick(False, False, False)
            idleAnimTick()

            ' Melee runs only with no target, or with a target closer than 6.5.
            If Not Exists(targetPed) OrElse (targetPed.Position.DistanceTo(Player.Character.Position) < 6.5) Then punchAttackTick(Nothing, False, False)

            webSwingTickv3()
            targetVisualTick()
            jumpToHighSpotTick()
            jumpTick()
            throwVehicleTick()
        Else
            ' The time scale is reset once per request, and not while the photo key is held.
            If bResetTimeScale Then
                bResetTimeScale = False

                If Not bTakePhotoDown Then setTimeScale(1)
            End If

            deactivateCamAux()

            bDrawHUD = False
            bDrawTarget = False

            If bBeingArrested Then
                ' The arrest state is checked again each tick. Pressing jump during an arrest
                ' raises the wanted level through changeWantedLevel(2, True), jumps, and stops the
                ' check.
                bBeingArrested = Native.Function.Call(Of Boolean)("IS_PLAYER_BEING_ARRESTED")

                If bBeingArrested Then
                    If (GTA.Game.isGameKeyPressed(GameKey.Jump) OrElse myControl.isButtonDown(xhkJump, 0)) Then
                        myNative.changeWantedLevel(2, True)
                        jumpTick()

                        bBeingArrested = False
                    End If
                End If
            End If

            ' Both web models are detached and hidden once, and only those that still exist and
            ' are attached.
            If bResetWeb Then
                bResetWeb = False

                If Exists(webSwingModelRight) AndAlso webSwingModelRight.isAttachedSomewhere Then
                    webSwingModelRight.Detach()
                    webSwingModelRight.Visible = False
                End If

                If Exists(webSwingModelLeft) AndAlso webSwingModelLeft.isAttachedSomewhere Then
                    webSwingModelLeft.Detach()
                    webSwingModelLeft.Visible = False
                End If
            End If

            ' If any of these five movement animations is running, a play call with an empty
            ' animation name is issued to replace it.
            If bCancelMoveAnim Then
                bCancelMoveAnim = False

                If Player.Character.Animation.isPlaying(animSetMain, "idle_combat") OrElse Player.Character.Animation.isPlaying(animSetMain, "idle_normal") OrElse _
                Player.Character.Animation.isPlaying(animSetMain, "walk") OrElse Player.Character.Animation.isPlaying(animSetMain, "sprint") OrElse _
                Player.Character.Animation.isPlaying(animSetMain, "idle_crouched") Then
                    Player.Character.Animation.Play(animSetMain, "", 8.0F, AnimationFlags.Unknown01)
                End If
            End If

            If bResetPlayerFreezePos Then
                bResetPlayerFreezePos = False

                Player.Character.FreezePosition = False
            End If

            ' Below zero health the animation is replaced and the character ragdolls for 5000.
            If Player.Character.Health < 0 Then
                Player.Character.Animation.Play(animSetMain, "", 8.0F, AnimationFlags.Unknown01)
                Player.Character.PreventRagdoll = False
                Player.Character.ForceRagdoll(5000, True)
            End If
        End If

        ' When helicopterHangOnStartup is set and the player is fully settled (no landing, swing,
        ' wall, air or jump launch animation), the auxiliary camera is turned off.
        If helicopterHangOnStartup AndAlso Not bPlayLandAnim AndAlso Not bWebSwingInProcess AndAlso Not playerInWall AndAlso Not tmpIsInAir AndAlso Not Player.Character.Animation.isPlaying(animSetMain, "jump1_launch0") AndAlso Not Player.Character.Animation.isPlaying(animSetMain, "jump1_launch") Then
            deactivateCamAux()
        End If
    End Sub

    Private Sub ripPedsFromVehTick()
        ' Needs vehicle contact, the disarm key or button, and an existing touched vehicle. A
        ' locked target cancels the move.
        If isTouchingVehicle AndAlso (GTA.Game.isKeyPressed(hkDisarm) OrElse myControl.isButtonDown(xhkDisarm, 0)) AndAlso Exists(touchedVehicle) Then
            If Exists(targetPed) Then Exit Sub

            Dim driver As Ped = touchedVehicle.GetPedOnSeat(VehicleSeat.Driver)

            ' The distance is measured in 2D from a point at half the vehicle's height, and must
            ' be under 2.5.
            If Exists(driver) AndAlso touchedVehicle.GetOffsetPosition(Vector3.RelativeTop * touchedVehicleHeight * 0.5).DistanceTo2D(Player.Character.Position) < 2.5 Then
                ' Vehicles taller than 3.35, or whose model hash is listed in
                ' ripDriverExcludeList, are refused with a message.
                If touchedVehicleHeight > 3.35 OrElse ripDriverExcludeList.Contains(touchedVehicle.Model.Hash) Then
                    msg("You can't rip the driver from this vehicle...", 5000)

                    Exit Sub
                End If

                Try
                    Dim offset As Double = Player.Character.Position.Z - touchedVehicle.Position.Z
                    ' The grab spot sits 90% of the player's current height above the vehicle
                    ' origin, 0.23 to the left and 0.4 back, all added to the vehicle position.
                    Dim tmpOffset As Vector3 = (Vector3.WorldUp * offset * 0.9) + (Vector3.RelativeLeft * 0.23) + (Vector3.RelativeBack * 0.4)
                    Dim tmpPosition As Vector3 = touchedVehicle.Position + tmpOffset
                    Dim timeStart As Date = Now

                    ' The approach lasts at most 1000 ms, scaled. Velocity is 20 times the gap, so
                    ' 0.5 away gives 10, and each step turns 15% of the heading difference, so 40
                    ' degrees off turns 6.
                    While Now.Subtract(timeStart).TotalMilliseconds < 1000 * getTimeScale()
                        Wait(10)


                        Player.Character.Velocity = (tmpPosition - Player.Character.Position) * 20
                        Player.Character.Heading += (touchedVehicle.Heading - Player.Character.Heading) * 0.15

                        ' The approach stops early once within 0.5 of the spot and within 10
                        ' degrees of the vehicle's heading.
                        If Player.Character.Position.DistanceTo(tmpPosition) < 0.5 AndAlso Math.Abs(SomeNativeCalls.headingDiff(touchedVehicle.Heading, Player.Character.Heading)) < 10 Then Exit While
                        ' The spot is recomputed every step so a moving vehicle is followed.
                        tmpPosition = touchedVehicle.Position + tmpOffset

                        takePhotoTick(True)
                    End While

                    Player.Character.Heading = touchedVehicle.Heading

                    ' After the approach the player is attached to the car at the same offset, so
                    ' the animation plays in place.
                    Native.Function.Call("ATTACH_PED_TO_CAR", Player.Character, touchedVehicle, False, tmpOffset.X, tmpOffset.Y, tmpOffset.Z, 0, 0, True, True)

                    myNative.securePlayAnim(Nothing, animSetMain, "ripLeftPedFromCar", 8.0D, AnimationFlags.Unknown01)
                    myNative.setAnimSpeed(Nothing, animSetMain.Name, "ripLeftPedFromCar", 1.0)

                    ' Waits until myNative.isPlayingAnim stops reporting true for 0.24. Only then
                    ' does the driver scream and the window break.
                    While myNative.isPlayingAnim(Nothing, animSetMain.Name, "ripLeftPedFromCar", 0.24D)
                        Wait(10)
                        takePhotoTick(True)
                    End While

                    Native.Function.Call("on_fire_scream", driver)
                    Native.Function.Call("SMASH_CAR_WINDOW", driver.CurrentVehicle, 0)

                    While myNative.isPlayingAnim(Nothing, animSetMain.Name, "ripLeftPedFromCar", 0.42D)
                        Wait(10)
                        takePhotoTick(True)
                    End While

                    SomeNativeCalls.playSoundFromPos("molotov_woof_near1", Player.Character.Position + Vector3.WorldDown * 10 + Player.Character.Direction * 5, -1)

                    ' The victim animation starts only after the player's animation passes the
                    ' 0.42 check.
                    myNative.securePlayAnim(driver, animSetMain, "ripLeftPedFromCar_victim", 8.0D, AnimationFlags.Unknown03 Or AnimationFlags.Unknown07 Or AnimationFlags.Unknown08)
                    myNative.setAnimSpeed(driver, animSetMain.Name, "ripLeftPedFromCar_victim", 1.0)

                    Native.Function.Call("OPEN_CAR_DOOR", touchedVehicle, VehicleDoor.LeftFront)

                    While myNative.isPlayingAnim(driver, animSetMain.Name, "ripLeftPedFromCar_victim", 0.1)
                        Wait(10)
                        takePhotoTick(True)
                    End While

                    Dim tmpPosition2 As Vector3 = driver.Position + Vector3.WorldDown
                    ' The throw direction points at a spot 2 left, 0.5 up and 1 back from the
                    ' player, normalised and scaled to speed 14.
                    Dim velo As Vector3 = Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeLeft * 2 + Vector3.WorldUp * 0.5 + Vector3.RelativeBack) - Player.Character.Position) * 14

                    ' This call and the argument-free call after the throw bracket the warp,
                    ' ragdoll and impulse applied to the driver.
                    SomeNativeCalls.protectEntities(tmpPosition2, 5)

                    Native.Function.Call("WARP_CHAR_FROM_CAR_TO_COORD", driver, tmpPosition2.X, tmpPosition2.Y, tmpPosition2.Z)
                    Native.Function.Call("damage_char", driver, 150, 2)
                    driver.PreventRagdoll = False
                    driver.ForceRagdoll(5000, True)
                    ' The force is 0.1 of the velocity, a magnitude of 1.4, applied at an offset
                    ' of 2 east.
                    driver.ApplyForce(velo * 0.1, Vector3.WorldEast * 2)
                    driver.Velocity = velo

                    SomeNativeCalls.protectEntities()

                    If Exists(driver) Then scarePeds(driver)

                    If Exists(touchedVehicle) Then
                        ' Other occupants within 5 leave the car. Peds that are not enemies get
                        ' out at once and flee for 5000, and enemies leave normally. Each ped has
                        ' its own Try so one failure does not skip the rest.
                        For Each p As Ped In GTA.World.GetPeds(touchedVehicle.Position, 5.0F)
                            Try
                                If Exists(p) AndAlso p <> Player.Character AndAlso p.Health >= 0 AndAlso p.CurrentVehicle = touchedVehicle Then
                                    If isAEnemy(p) = False Then
                                        p.Task.LeaveVehicleImmediately(touchedVehicle)
                                        p.Task.FleeFromChar(Player.Character, False, 5000)
                                    Else
                                        p.Task.LeaveVehicle(touchedVehicle, False)
                                    End If
                                End If
                            Catch
                            End Try
                        Next
                    End If

                    While myNative.isPlayingAnim(Nothing, animSetMain.Name, "ripLeftPedFromCar", 0.9D)
                        Wait(10)
                        takePhotoTick(True)
                    End While
                Catch
                End Try

                ' Runs after the Try whether or not it failed, so an error mid-sequence still
                ' frees the player from the car.
                Native.Function.Call("DETACH_PED_FROM_WITHIN_CAR", Player.Character, 0)
            End If
        End If
    End Sub

    Private Sub playSpiderSenseSound(Optional ByVal bForce As Boolean = False)
        ' Without bForce a warning needs 30000 ms (scaled) since the last one and more than 50 of
        ' 2D distance from where it played.
        If bForce OrElse ((Now.Subtract(timeSinceLastSpiderSenseWarn).TotalMilliseconds > 30000 * getTimeScale()) AndAlso lastSpiderSenseWarnLocation.DistanceTo2D(Player.Character.Position) > 50.0F) Then
            timeSinceLastSpiderSenseWarn = Now
            lastSpiderSenseWarnLocation = Player.Character.Position

            ' An empty queue is refilled with 4 distinct sounds picked at random, so none repeats
            ' within a batch. The loop ends only if spiderSenseSounds has at least 4 distinct
            ' entries.
            If spiderSenseSoundsRandomList.Count = 0 Then
                While spiderSenseSoundsRandomList.Count < 4
                    Dim tmpi As Int16 = CType(TRandom.Next(0, spiderSenseSounds.Count), Int16)

                    If Not spiderSenseSoundsRandomList.Contains(spiderSenseSounds(tmpi)) Then spiderSenseSoundsRandomList.Add(spiderSenseSounds(tmpi))
                End While
            End If

            spiderSenseSoundsRandomList(0).play(True)
            spiderSenseSoundsRandomList.RemoveAt(0)

            ' Each warning also starts the screen effect at fade amount 100.
            bSpiderSenseScreenEffect = True
            screenFadeAmount = 100
        End If
    End Sub

    ''' <summary>
    ''' Shared helper. It works the same way as the spider-sense queue but with 5 distinct sounds,
    ''' so webSounds needs at least 5 distinct entries.
    ''' </summary>
    Public Shared Sub playWebSound()
        If webSoundsRandomList.Count = 0 Then
            While webSoundsRandomList.Count < 5
                Dim tmpi As Int16 = CType(TRandom.Next(0, webSounds.Count), Int16)

                If Not webSoundsRandomList.Contains(webSounds(tmpi)) Then webSoundsRandomList.Add(webSounds(tmpi))
            End While
        End If

        webSoundsRandomList(0).play(True)
        webSoundsRandomList.RemoveAt(0)
    End Sub

    Private Sub webStunAttackTick()
        ' Once a shot has started, bWebStunInProgress keeps this branch running after the key is
        ' released.
        If helicopterHangOnStartup AndAlso (bWebStunInProgress OrElse GTA.Game.isKeyPressed(hkWebStun) OrElse myControl.isButtonDown(xhkWebStun, 0)) Then
            bPlayLandAnim = False

            If tmpIsInAir Then
                camTick(0, False)
            End If

            ' The animation and speed are picked only when a shot starts, so a shot fired in the
            ' air keeps the faster air version after landing.
            If Not bWebStunInProgress Then
                If tmpIsInAir Then
                    webStunAnim = "webshoot_stun_air"
                    webStunPlaySpeed = 1.5
                Else
                    webStunAnim = "webshoot_stun"
                    webStunPlaySpeed = 1.0
                End If
            End If

            ' Until the 0.83 check on the chosen animation passes, the animation is (re)started
            ' and the shot state reset.
            If Not myNative.isPlayingAnim(Nothing, animSetMain.Name, webStunAnim, 0.83) Then
                myNative.securePlayAnim(Nothing, animSetMain, webStunAnim, 8.0D, AnimationFlags.Unknown01)

                bWebStunInProgress = True
                bWebStunWaitFinish = False
            Else
                Dim shootDir, shootRotation As Vector3

                If Exists(targetPed) AndAlso (targetPed.Position.DistanceTo(Player.Character.Position) > 3) Then
                    ' Aims from the right hand at the target's head, led by its velocity times a
                    ' random factor in [0, 1).
                    shootDir = Vector3.Normalize(targetPed.GetBonePosition(Bone.Head) + targetPed.Velocity * TRandom.NextDouble() - Player.Character.GetBonePosition(Bone.RightHand))
                Else
                    If bTakePhotoDown Then
                        shootRotation = Helper.DirectionToRotation(Player.Character.Direction, 0)
                    Else
                        ' With no target the camera rotation nudged by +2 on X and -2 on Z sets
                        ' the aim. In photo mode the player's facing is used instead.
                        shootRotation = Game.CurrentCamera.Rotation
                        shootRotation.X += 2
                        shootRotation.Z -= 2
                    End If

                    shootDir = Helper.RotationToDirection(shootRotation)
                End If

                If Not bTakePhotoDown Then changePlayerHeading(GTA.Game.CurrentCamera.Heading)
                myNative.setAnimSpeed(Nothing, animSetMain.Name, webStunAnim, webStunPlaySpeed)

                ' bWebStunWaitFinish lets the projectile spawn only once per shot, after the 0.43
                ' check stops reporting true. A failed TWebStunObj construction is ignored.
                If (Not bWebStunWaitFinish) AndAlso Not myNative.isPlayingAnim(Nothing, animSetMain.Name, webStunAnim, 0.43) Then
                    bWebStunInProgress = False
                    bWebStunWaitFinish = True

                    Try
                        Dim tmpWebStunObj As New TWebStunObj(shootDir)
                    Catch
                    End Try
                End If

                timeInCombat = Now
                combatStyle = TCombatStyle.fight
            End If
        End If

        ' Iterates from the end, so indexes stay valid if a tick removes its own entry.
        For i As Int16 = webStunObjList.Count - 1 To 0 Step -1
            webStunObjList(i).tick()
        Next
    End Sub

    Private Sub jumpToHighSpotTick()
        ' Needs the jump-to-spot and web swing inputs together. Clearing bResetTimeScale stops the
        ' cleanup branch from resetting the scale a second time.
        If bJumpToSpotDown AndAlso (GTA.Game.isKeyPressed(hkWebSwing) OrElse myControl.isButtonDown(xhkWebSwing, 0)) Then
            bResetTimeScale = False

            If Not bTakePhotoDown Then setTimeScale(1)

            jumpToSpot(Game.CurrentCamera.Rotation.X)
        End If
    End Sub

    Private Sub healTick()
        healCounter += 1

        ' Only every third call heals, by 1 point, and only below 400. MaxHealth is set to 500 on
        ' each of those calls.
        If healCounter > 2 Then
            healCounter = 0

            If Player.Character.Health < 400 Then
                Dim tmpi As Integer = Player.Character.Health

                Player.MaxHealth = 500
                Player.Character.Health = tmpi + 1
            End If
        End If
    End Sub

    Private Sub throwVehicleTick()
        If Exists(vehToThrow) Then
            If Not myControl.usingController() Then
                ' The prompt is shown again on every tick with duration 30 while a vehicle is
                ' throwable.
                msg("Hold " & hkThrowVehicle.ToString() & " to throw this vehicle.", 30)
            Else
                msg("Hold " & myControl.getButtonName(xhkThrowVehicle) & " to throw this vehicle.", 30)
            End If

            If GTA.Game.isKeyPressed(hkThrowVehicle) OrElse myControl.isButtonDown(xhkThrowVehicle, 0) Then
                ' A model whose dimension vector is 7 or longer counts as large. Large vehicles
                ' get a tenth of the impulse and never scare peds.
                Dim isLargeVehicle As Boolean = (vehToThrow.Model.GetDimensions.Length >= 7.0F)
                Dim bScareNearby As Boolean = True

                bDrawTarget = False

                ' An enemy inside the vehicle within 5 stops the nearby peds from being scared.
                For Each p As Ped In GTA.World.GetPeds(vehToThrow.Position, 5.0F)
                    Try
                        If Exists(p) AndAlso p.CurrentVehicle = vehToThrow AndAlso isAEnemy(p) Then
                            bScareNearby = False
                            Exit For
                        End If
                    Catch
                    End Try
                Next

                If Not isLargeVehicle AndAlso bScareNearby Then scarePeds(Nothing)
                changePlayerHeading(Helper.DirectionToHeading(Vector3.Normalize(vehToThrow.Position - Player.Character.Position)))

                myNative.securePlayAnim(Nothing, animSetMain, "throw_car", 8.0D, AnimationFlags.Unknown01)
                myNative.setAnimSpeed(Nothing, animSetMain.Name, "throw_car", 0.5)
                ' The vehicle is stopped before and again after the wind-up, so its own motion
                ' does not add to the throw.
                vehToThrow.Speed = 0

                While myNative.isPlayingAnim(Nothing, animSetMain.Name, "throw_car", 0.34D)
                    Wait(10)
                    camTick(0, True)
                End While

                myNative.setAnimSpeed(Nothing, animSetMain.Name, "throw_car", 0.4)

                ' The default direction is the camera's, scaled to 2. A target ped takes priority
                ' over a target vehicle, also at length 2.
                Dim v As Vector3 = Game.CurrentCamera.Direction * 2

                If Exists(targetPed) AndAlso Exists(vehToThrow) Then
                    v = Vector3.Normalize(targetPed.Position - vehToThrow.Position) * 2
                ElseIf Exists(targetVeh) AndAlso Exists(vehToThrow) Then
                    v = Vector3.Normalize(targetVeh.Position - vehToThrow.Position) * 2
                End If

                ' A direction more than 90 degrees from the player's heading is replaced by the
                ' facing direction. The upward part is capped at 0.58.
                If Math.Abs(SomeNativeCalls.headingDiff(Helper.DirectionToHeading(v), Player.Character.Heading)) > 90 Then v = Player.Character.Direction
                If v.Z > 0.58 Then v.Z = 0.58

                SomeNativeCalls.playSoundFromPos("molotov_woof_near1", Player.Character.Position + Vector3.WorldDown * 5 + Player.Character.Direction * 5, -1)

                If Exists(vehToThrow) Then
                    vehToThrow.Speed = 0

                    ' With v of length 2, that gives a horizontal push of up to 20 plus 2 upward.
                    ' Large vehicles get 10% of this.
                    Dim velo As Vector3 = (v * 10) + Vector3.WorldUp * 2

                    If isLargeVehicle Then velo *= 0.1
                    vehToThrow.ApplyForce(velo)
                End If

                ' Cleared straight after the throw so the next tick neither prompts nor throws
                ' again.
                vehToThrow = Nothing

                While myNative.isPlayingAnim(Nothing, animSetMain.Name, "throw_car", 0.5D)
                    Wait(10)
                    camTick(0, True)
                End While

                myNative.setAnimSpeed(Nothing, animSetMain.Name, "throw_car", 0.6)

                While myNative.isPlayingAnim(Nothing, animSetMain.Name, "throw_car", 0.87D)
                    Wait(10)
                    camTick(0, True)
                    ' While the animation finishes, the player turns 20% of the remaining heading
                    ' difference toward the throw each step.
                    changePlayerHeading(Player.Character.Heading + SomeNativeCalls.headingDiff(Helper.DirectionToHeading(v), Player.Character.Heading) * 0.2)
                End While

                ' Targets are dropped so the next action has to pick new ones.
                targetPed = Nothing
                targetVeh = Nothing
            End If
        End If
    End Sub
End Class
