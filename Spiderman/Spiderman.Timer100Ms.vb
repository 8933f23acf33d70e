' Runs the script's 100-millisecond housekeeping for the player character. timer100MsTick is the
' entry point: it gates itself on elapsed time, then handles photo deletion, melee input, per-tick
' state refreshes and enemy scanning, and finds which nearby car the player is standing on. It
' shares many class fields, such as targetPed, touchedVehicle and groundDistance, with the rest of
' the partial class. The helpers at the end cover crawl animation speed, ground probing and the
' blocking two-phase vault that ends a wall climb.
Imports GTA
Imports System.Windows.Forms
Imports GTA.Native
Imports System.Drawing
Imports NAudio.Wave
Imports System.IO

Partial Public Class Spiderman
    Inherits Script

    ''' <summary>
    ''' Deletes the photo on screen only while Delete is held for about three seconds. Releasing the
    ''' key resets the countdown.
    ''' </summary>
    Private Sub deletePhotoTick()
        Dim idx As Integer
        If Not actualPhotoOnScreen Is Nothing Then
            If Game.isKeyPressed(Keys.Delete) Then
                ' CShort rounds the remaining time, so after holding for 1.4 s this gives 3 - 1.4
                ' = 1.6, which shows as 2.
                Dim secondsLeft As Short = CShort(3 - (Now.Subtract(timeDeletingPhoto).TotalSeconds))
                If secondsLeft <= 0 Then
                    ' The index is read before removal, so the next photo moves into this slot. If
                    ' the last photo was deleted, idx is past the end and no photo stays on screen.
                    ' If the photo is not deleted, it stays on screen.
                    idx = photos.IndexOf(actualPhotoOnScreen)
                    Try
                        System.IO.File.Delete(actualPhotoOnScreen.filename)
                        SomeNativeCalls.waitEx(250)
                        If Not System.IO.File.Exists(actualPhotoOnScreen.filename) Then
                            msg("Photo deleted.", 3000)
                            Dim ph As TPhoto = actualPhotoOnScreen
                            actualPhotoOnScreen = Nothing
                            photos.Remove(ph)
                        Else
                            msg("Photo not deleted, file still there o.O", 3000)
                        End If
                    Catch ex As Exception
                        msg("Error deleting photo: " & ex.Message, 3000)
                    End Try
                    ' The countdown restarts after each attempt, so the next photo moved onto the
                    ' screen needs its own full hold.
                    SomeNativeCalls.waitEx(1500)
                    timeDeletingPhoto = Now
                    If idx <= photos.Count - 1 Then
                        actualPhotoOnScreen = photos(idx)
                    End If
                Else
                    msg("Deleting the photo in " & CStr(secondsLeft) & " sec.", 200)
                End If
            Else
                timeDeletingPhoto = Now
            End If
        End If
    End Sub

    ''' <summary>
    ''' The interval scales with getTimeScale, so at a time scale of 0.5 the body runs about every
    ''' 50 ms instead of 100.
    ''' </summary>
    Private Sub timer100MsTick()

        If Now.Subtract(timer100Ms).TotalMilliseconds > 100 * getTimeScale() Then
            timer100Ms = Date.Now

            deletePhotoTick()

#Region "Exec Hand to Hand Combat"
            ' AndAlso binds tighter than OrElse, so this reads as a ped target, or a vehicle
            ' target that is a bike.
            If Exists(targetPed) OrElse Exists(targetVeh) AndAlso targetVeh.Model.isBike Then
                Dim bVehicleIsBike As Boolean = False
                Dim bNotFound As Boolean = False
                ' Any existing vehicle target, or a ped target sitting in it, enters this branch.
                ' Only a bike with a found rider keeps melee enabled, so a car target or its
                ' occupant gets no melee input.
                If Exists(targetVeh) OrElse (Exists(targetPed) AndAlso Exists(targetPed.CurrentVehicle) AndAlso targetPed.CurrentVehicle = targetVeh) Then
                    bVehicleIsBike = Exists(targetVeh) AndAlso targetVeh.Model.isBike
                    If bVehicleIsBike Then
                        Dim bFound As Boolean = False
                        ' The bike's rider is taken from peds within 3 m of the bike who sit in it
                        ' and are not the player, and becomes targetPed.
                        For Each p As Ped In World.GetPeds(targetVeh.Position, 3)
                            Try
                                If Exists(p) AndAlso p.CurrentVehicle = targetVeh AndAlso p <> player.character Then
                                    bFound = True
                                    targetPed = p
                                    Exit For
                                End If
                            Catch
                            End Try
                        Next
                        bVehicleIsBike = bFound
                    End If
                    If Not bVehicleIsBike Then
                        bNotFound = True
                    End If
                End If
                If Not bNotFound Then
                    ' The Disarm key and the controller button fire only at a target that holds a
                    ' weapon.
                    If (Game.isKeyPressed(hkDisarm) OrElse myControl.isButtonDown(xhkDisarm, 0)) AndAlso targetPed.Weapons.Current <> Weapon.Unarmed Then
                        webshootTick(False, False, True)
                    ElseIf targetPed.Position.DistanceTo(Player.Character.Position) <= 6.5 OrElse bVehicleIsBike Then
                        If Game.isKeyPressed(hkPunchAttack) OrElse myControl.isButtonDown(xhkPunchAttack, 0) Then
                            webshootTick(False, True, False)
                        ElseIf Game.isKeyPressed(hkKickAttack) OrElse myControl.isButtonDown(xhkKickAttack, 0) Then
                            webshootTick(True, False, False)
                        End If
                    End If
                End If
            End If
#End Region


            Player.Character.CancelAmbientSpeech()
            ' Swing velocity built up in the air is dropped as soon as the player is not airborne.
            If Not tmpIsInAir Then
                webSwingAccVelocity = Vector3.Zero
            End If

            healTick()

            ' The first term already excludes a photo in progress, so this is true only when the
            ' player has control, no photo is being taken and no photo is on screen.
            bDrawHUD = Not bTakeAPhotoInProcess AndAlso (Player.CanControlCharacter OrElse bTakeAPhotoInProcess) AndAlso actualPhotoOnScreen Is Nothing

            bBeingArrested = [Function].Call(Of Boolean)("IS_PLAYER_BEING_ARRESTED")

            If Player.Character.isInWater Then timeIsInWater = Now
            [Function].Call("RESET_VISIBLE_PED_DAMAGE", Player.Character)

            ' bPlayerInWater stays true for 2000 ms, scaled by time scale, after the last tick in
            ' water.
            bPlayerInWater = Now.Subtract(timeIsInWater).TotalMilliseconds < 2000 * getTimeScale()

            checkEnemyTick()

            If Exists(wallCheckObject) Then wallCheckObject.Visible = False
            If Exists(airObject) Then airObject.Visible = False
            If Exists(webObjectRightAux) Then webObjectRightAux.Visible = False

            ' Any weapon the player picks up is replaced by unarmed each tick, so the character
            ' always fights bare-handed.
            If Player.Character.Weapons.Current <> Weapon.Unarmed Then
                [Function].Call("GIVE_DELAYED_WEAPON_TO_CHAR", Player.Character, 0, 0, 1)
                Player.Character.Weapons.Unarmed.Ammo = 1
                Player.Character.Weapons.Unarmed.Select()
            End If

            checkCarsAroundPlayerTick()

            getGroundDistTick()

            'Check if buildings are at his right.
            checkBuildingsTick()

            'Search for a target to clench onto in a 200 meters distance.
            'And looks if the existing target passed the 200 meters radius.
            findTargetTick()

            ' Invincibility and all proofs are set again on every tick while the flag is on.
            If bInvincible Then
                Player.Character.Invincible = True
                Player.Character.MakeProofTo(True, True, True, True, True)
            End If

            'Prevent Falling
            Player.Character.PreventRagdoll = (groundDistance > 1.3)

            ' The first qualifying vehicle in carsAroundPlayer becomes touchedVehicle. Bikes and
            ' helicopters are never chosen.
            isTouchingVehicle = False
            touchedVehicle = Nothing
            For Each cv As GTA.Vehicle In carsAroundPlayer
                Try
                    If Not Exists(cv) OrElse (cv.Model.isBike OrElse cv.Model.isHelicopter) Then Continue For
                    Dim touchedVehicleDist As Double
                    Dim touchedVehicleWidth As Double
                    Try
                        ' The height threshold is 1.4 times the model height and the width is the
                        ' model's Y size. If reading the dimensions fails, 3 and 4 are used
                        ' instead.
                        touchedVehicleDist = cv.Model.GetDimensions.Z * 1.4
                        touchedVehicleWidth = cv.Model.GetDimensions.Y
                    Catch ex As Exception
                        touchedVehicleDist = 3
                        touchedVehicleWidth = 4
                    End Try
                    Dim isTouchingVehicleBool As Boolean = False
                    If Not isTouchingVehicleBool Then
                        ' A model 1.5 high gives a threshold of 2.1. A player 1.0 above the car's
                        ' origin passes this test and then needs to be within the width,
                        ' horizontally, of a point 1.05 above the car.
                        If player.character.Position.Z - cv.Position.Z < touchedVehicleDist Then
                            If Player.Character.Position.DistanceTo2D(cv.GetOffsetPosition(Vector3.RelativeTop * touchedVehicleDist * 0.5)) < touchedVehicleWidth Then
                                isTouchingVehicleBool = True
                            End If
                        End If
                    End If
                    If Not isTouchingVehicleBool Then
                        ' A car that fails the first test is skipped only when its origin is more
                        ' than half the threshold below the player. Otherwise it still counts as
                        ' touched.
                        If cv.Position.Z - player.character.Position.Z < touchedVehicleDist * -0.5 Then
                            Continue For
                        End If
                    End If

                    touchedVehicle = cv
                    isTouchingVehicle = True

                    sprintSpeedDecrease = 0.8

                    timeInCombat = Date.Now
                    combatStyle = TCombatStyle.normal


                    touchedVehicleHeight = touchedVehicleDist
                    ' Wall checks are ignored for 3 s after touching a vehicle.
                    timeIgnoreWall = Date.Now.Add(New TimeSpan(0, 0, 3))

                    If cv.Model.isTrain OrElse cv.Model.isBoat Then
                        ' Trains and boats get their driver's secondary tasks cleared and are sent
                        ' cruising at speed 45, so they keep moving with the player aboard.
                        Dim driver As Ped = cv.GetPedOnSeat(VehicleSeat.Driver)
                        If Exists(driver) Then
                            driver.Task.ClearSecondary()
                            driver.Task.CruiseWithVehicle(cv, 45, False)
                        End If
                    End If
                    Exit For
                Catch
                End Try
            Next
        End If
    End Sub


#Region "CheckEnemyTick"
    ''' <summary>
    ''' The body runs only on every sixth call, about every 600 ms at normal time scale.
    ''' </summary>
    Private Sub checkEnemyTick()
        checkEnemyCounter += 1
        If checkEnemyCounter > 5 Then
            checkEnemyCounter = 0

            ' Walking the list from the end means entries removed while looping do not shift the
            ' ones still to be visited. A failing tick is skipped so the rest still run.
            Dim idx As Short = enemyList.Count - 1
            Do While (idx >= 0)
                Try
                    enemyList(idx).tick()
                Catch ex As Exception

                End Try
                idx -= 1
            Loop

            'Check if got any enemy nearby.
            Dim playerPos As Vector3 = Player.Character.Position.ToGround
            ' The area check is cheap, so the per-ped scan over a 125 m radius only runs when some
            ' enemy is reported.
            If [Function].Call(Of Boolean)("ARE_ENEMY_PEDS_IN_AREA", Player.Character, playerPos.X, playerPos.Y, playerPos.Z, 125.0) Then
                Dim bFound As Boolean = False
                For Each nearPed As Ped In World.GetPeds(Player.Character.Position, 125)
                    Try
                        ' Candidates are living peds, other than the player, not yet in the enemy
                        ' list, that carry ammo for any firearm group.
                        If Exists(nearPed) AndAlso nearPed <> Player.Character AndAlso nearPed.Health > 0 AndAlso Not isAEnemy(nearPed) AndAlso _
                            ((nearPed.Weapons.AnyAssaultRifle.Ammo > 0 OrElse nearPed.Weapons.AnyHandgun.Ammo > 0 OrElse _
                             nearPed.Weapons.AnyHeavyWeapon.Ammo > 0 OrElse nearPed.Weapons.AnyShotgun.Ammo > 0 OrElse _
                             nearPed.Weapons.AnySMG.Ammo > 0 OrElse nearPed.Weapons.AnySniperRifle.Ammo > 0)) Then
                            Dim pos As Vector3 = nearPed.Position
                            [Function].Call("SET_CHAR_WILL_MOVE_WHEN_INJURED", nearPed, False)
                            [Function].Call("SET_CHAR_WILL_LEAVE_CAR_IN_COMBAT", nearPed, False)
                            [Function].Call("SET_CHAR_WILL_DO_DRIVEBYS", nearPed, True)
                            ' A ped is treated as hostile when an enemy is reported within 3 m of
                            ' its own position. Any such ped triggers the spider-sense sound once
                            ' for this pass.
                            If [Function].Call(Of Boolean)("ARE_ENEMY_PEDS_IN_AREA", Player.Character, pos.X, pos.Y, pos.Z, 3.0) Then
                                bFound = True
                                If nearPed.PedType <> CType(2, GTA.PedType) Then
                                    Dim newEnemy As New TEnemy(nearPed, False)
                                End If
                            End If
                        End If
                    Catch
                    End Try
                Next
                If bFound Then
                    playSpiderSenseSound(False)
                End If
            End If
        End If

    End Sub
#End Region

    Private Function getGroundPosAux(ByVal pos As Vector3) As Vector3
        Dim grndPos As Vector3 = SomeNativeCalls.getGroundPos(pos, False)
        ' A ground Z of 0 is taken as no ground found. The probe is raised by one WorldUp step and
        ' tried again, up to the height that getGroundPos looks down from the sky.
        Do While (grndPos.Z = 0) AndAlso pos.Z < 1000
            pos += Vector3.WorldUp
            grndPos = SomeNativeCalls.getGroundPos(pos, False)
        Loop
        ' If the probe reaches 1000 without a hit, the returned position still has Z 0, so callers
        ' must treat that as no ground.
        Return grndPos
    End Function
    ''' <summary>
    ''' Returns a start speed from the last two crawl animations and shifts lastCrawlAnim into
    ''' lastCrawlAnimAux as history. It gives 6 for two wall runs in a row, 2 for a change into a
    ''' wall run, a direct reversal or idle_crawl_down, and 4 for changes between the two diagonal
    ''' angles. Any other pair, or an empty name, gives 8.
    ''' </summary>
    Private Function getCrawlStartSpeed()

        Dim prevCrawlAnim As String = lastCrawlAnimAux
        lastCrawlAnimAux = lastCrawlAnim
        ' On the first call after a reset, prevCrawlAnim is empty, so the default 8 is used.
        If lastCrawlAnim <> "" AndAlso prevCrawlAnim <> "" Then
            If (lastCrawlAnimAux = "wallrun" OrElse lastCrawlAnimAux = "wallrunleft" OrElse _
                lastCrawlAnimAux = "wallrunright") AndAlso _
                (prevCrawlAnim = "wallrun" OrElse prevCrawlAnim = "wallrunleft" OrElse _
                prevCrawlAnim = "wallrunright") Then
                Return 6
            ElseIf (lastCrawlAnimAux = "wallrun" OrElse lastCrawlAnimAux = "wallrunleft" OrElse _
                lastCrawlAnimAux = "wallrunright") Then
                Return 2
            ElseIf (lastCrawlAnim = "crawl_up" AndAlso prevCrawlAnim = "crawl_down") Then
                Return 2
            ElseIf (lastCrawlAnim = "crawl_down" AndAlso prevCrawlAnim = "crawl_up") Then
                Return 2
            ElseIf (lastCrawlAnim = "crawl_l" AndAlso prevCrawlAnim = "crawl_r") Then
                Return 2
            ElseIf (lastCrawlAnim = "crawl_r" AndAlso prevCrawlAnim = "crawl_l") Then
                Return 2
            ElseIf (lastCrawlAnim = "crawl_45" AndAlso prevCrawlAnim = "crawl_down120") Then
                Return 2
            ElseIf (lastCrawlAnim = "crawl_down120" AndAlso prevCrawlAnim = "crawl_45") Then
                Return 2
            ElseIf (lastCrawlAnim = "crawl_120" AndAlso prevCrawlAnim = "crawl_down45") Then
                Return 2
            ElseIf (lastCrawlAnim = "crawl_down45" AndAlso prevCrawlAnim = "crawl_120") Then
                Return 2
            ElseIf (lastCrawlAnim = "crawl_45" AndAlso prevCrawlAnim = "crawl_120") Then
                Return 4
            ElseIf (lastCrawlAnim = "crawl_120" AndAlso prevCrawlAnim = "crawl_45") Then
                Return 4
            ElseIf (lastCrawlAnim = "crawl_down45" AndAlso prevCrawlAnim = "crawl_down120") Then
                Return 4
            ElseIf (lastCrawlAnim = "crawl_down120" AndAlso prevCrawlAnim = "crawl_down45") Then
                Return 4
            ElseIf (lastCrawlAnim = "idle_crawl_down") Then
                Return 2
            End If
        End If
        Return 8
    End Function

    ''' <summary>
    ''' Ends a wall climb by releasing the wall state and then driving the player through a two-part
    ''' vault. It blocks with Wait until both animations finish, updating the camera on each step.
    ''' </summary>
    Private Sub vaultAfterWallClimb()
        hideAirObject()

        Player.Character.FreezePosition = False
        bCancelCrawlAnim = False
        playerInWall = False
        webSwingAccVelocity = Vector3.Zero

        ' The web models are detached and hidden only when a reset was requested.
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

        ' groundDistance is refreshed before the vault, so the flags that depend on it start from
        ' the player's current position.
        getGroundDistTick()

        'Let the player vault after climbing the wall
        Dim newPos, aimPos As Vector3
        ' The first phase aims at a point 2.5 m opposite the facing direction and 6 m up. The
        ' velocity is set again every 10 ms toward that point until vault_start reaches 99
        ' percent.
        newPos = Player.Character.Position - (Player.Character.Direction * 2.5)
        newPos.Z = newPos.Z + 6
        myNative.securePlayAnim(Nothing, animSetMain, "vault_start", 6, AnimationFlags.Unknown01)
        Do While myNative.isPlayingAnim(Nothing, animSetMain.Name, "vault_start", 0.99)
            Wait(10)
            changePlayerVelocity((newPos - Player.Character.Position))
            camTick(0, False)
        Loop
        ' The second phase aims 3 m ahead and 4 m up, with vault_end at 1.2 times speed, until it
        ' reaches 90 percent.
        aimPos = Player.Character.Position + (Player.Character.Direction * 3) + (Vector3.WorldUp * 4)
        myNative.securePlayAnim(Nothing, animSetMain, "vault_end", 6, AnimationFlags.Unknown01)
        myNative.setAnimSpeed(Nothing, animSetMain.Name, "vault_end", 1.2)
        Do While myNative.isPlayingAnim(Nothing, animSetMain.Name, "vault_end", 0.9)
            Wait(10)
            changePlayerVelocity((aimPos - Player.Character.Position))
            camTick(0, False)
        Loop

        ' Resetting these timestamps keeps the camera active and restarts the crawl and small-fall
        ' timers from the end of the vault.
        timeKeepCamActive = Now
        timeSinceLastCrawl = Now
        timeKeepSmallFallAnim = Now
        bSprintJumpInProcess = False
    End Sub

End Class
