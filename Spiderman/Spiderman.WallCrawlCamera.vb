' Handles clinging to and crawling along walls, an auxiliary follow camera, and a few periodic
' world scans, all run once per tick. wallCrawlTick keeps an invisible physics probe attached to
' the player. The probe's collision flag is smoothed by a counter and stamps
' timeSinceLastWallDetect. A detection within the last 100 ms (scaled by getTimeScale) puts the
' player in wall mode, where the movement keys choose a velocity and a crawl animation. camTick
' creates and steers camAux and turns the player toward it. Shared timestamps compared with Now
' carry state between ticks.
Imports GTA
Imports GTA.Native
Imports System.Media
Imports NAudio.wave
Imports System.Windows.Forms

Partial Public Class Spiderman
    Inherits Script

    ''' <summary>
    ''' Runs in three stages: keep the probe and its collision counter up to date, honour a
    ''' recent-crawl timeout, then apply wall movement or leave the wall.
    ''' </summary>
    Private Sub wallCrawlTick()
        ' Nothing here runs while isTouchingVehicle is set or while helicopterHangOnStartup is
        ' False, so wall state stays as the last run left it.
        If isTouchingVehicle OrElse Not helicopterHangOnStartup Then Exit Sub
        ' The probe is created lazily. wallCheckObjectStartup is set even when getAObject fails,
        ' so the first tick that finds the probe existing runs the setup branch.
        If Not Exists(wallCheckObject) Then
            ' The probe is detached and made a dynamic, colliding object so that it can be
            ' attached physically on a later tick.
            If getAObject(wallCheckObject, "cj_cash_pile_1") Then
                wallCheckObject.Detach()
                wallCheckObject.Collision = True
                wallCheckObject.FreezePosition = False
            End If
            wallCheckObjectStartup = True
        Else
            ' Any exception while handling the probe releases it through NoLongerNeededSafely and
            ' clears the reference, so the next tick rebuilds it.
            Try
                ' One-time setup hides the probe and toggles collision recording off and on to
                ' clear its collided flag. Script.Wait(100) then delays this whole tick once
                ' before the physical attach to the character.
                If wallCheckObjectStartup Then
                    wallCheckObjectStartup = False
                    [Function].Call("SET_OBJECT_RECORDS_COLLISIONS", wallCheckObject, False)
                    [Function].Call("SET_OBJECT_RECORDS_COLLISIONS", wallCheckObject, True)
                    wallCheckObject.Visible = False
                    Script.Wait(100)
                    [Function].Call("ATTACH_OBJECT_TO_PED_PHYSICALLY", wallCheckObject, Player.Character, False, 0, 0, 0.3, 1.0, 0, 0, 0.05, 0, 0)
                Else
                    ' If the physical attachment has been lost, the startup flag is raised again
                    ' so the probe is reattached on the next tick.
                    If Not wallCheckObject.isAttachedSomewhere Then
                        wallCheckObjectStartup = True
                    Else
                        If [Function].Call(Of Boolean)("has_object_collided_with_anything", wallCheckObject) Then
                            'toggle collision recording to force collision flag on object to be updated
                            [Function].Call("SET_OBJECT_RECORDS_COLLISIONS", wallCheckObject, False)
                            [Function].Call("SET_OBJECT_RECORDS_COLLISIONS", wallCheckObject, True)
                            ' wallCollisionCount gives hysteresis and is capped at 11. It rises by
                            ' one per colliding tick and falls by one per clear tick. Example:
                            ' from 0, eleven colliding ticks in a row reach 11 and detection
                            ' fires; one clear tick drops it to 10, and the next collision brings
                            ' it back to 11 and fires again.
                            If wallCollisionCount < 11 Then
                                wallCollisionCount += 1
                            End If
                            ' A wall counts only when groundDistance is above 2.5, so contacts
                            ' close to the ground never start a crawl.
                            If wallCollisionCount > 10 AndAlso groundDistance > 2.5 Then
                                timeSinceLastWallDetect = Now
                            End If
                        Else
                            If wallCollisionCount > 0 Then wallCollisionCount -= 1
                        End If
                    End If
                End If
            Catch ex As Exception
                myNative.NoLongerNeededSafely(wallCheckObject)
                wallCheckObject = Nothing
            End Try

        End If

        ' For 500 ms (scaled) after timeSinceLastCrawl, wall mode is dropped and the player
        ' unfrozen. Any crawl animation is replaced by an empty-named one at blend 8.0, and the
        ' method returns before any wall handling.
        If (Now.Subtract(timeSinceLastCrawl)).TotalMilliseconds < 500 * getTimeScale Then
            playerInWall = False
            Player.Character.FreezePosition = False
            If bCancelCrawlAnim Then
                bCancelCrawlAnim = False
                Player.Character.Animation.Play(animSetMain, "", 8.0F, AnimationFlags.Unknown01)
            End If
            Exit Sub
        Else
            ' Off the wall, the crawl state is reset so the next attach begins with crawl_up at
            ' its start.
            If Not playerInWall Then
                lastCrawlAnim = "crawl_up"
                lastCrawlAnimPercent = 0
            End If
        End If

        ' Wall mode lasts only while the probe has fired within the last 100 ms (scaled). Once
        ' detections stop for that long, the Else branch leaves the wall.
        If (Now.Subtract(timeSinceLastWallDetect)).TotalMilliseconds < 100 * getTimeScale Then
            ' True stops the camera from turning the player's heading while on the wall.
            camTick(0, True)
            bSprintJumpInProcess = False
            ' For 500 ms after timeIgnoreWall is stamped on release from a frozen hang, detections
            ' are ignored even though the camera still runs.
            If (Now.Subtract(timeIgnoreWall)).TotalMilliseconds > 500 * getTimeScale Then
                ' timePushPlayerAgainstWall is stamped on entry and on every moving tick. It opens
                ' the 1 s window in which an idle player is still pulled back toward the last
                ' crawl position.
                If Not playerInWall Then timePushPlayerAgainstWall = Now
                endHeliRide()
                playerInWall = True
                webSwingAccVelocity = Vector3.Zero
                Dim targetPos As Vector3
                Dim cancelCrawl As Boolean = True
                ' Base speed is 2.5 with an animation-rate factor of 0.8; sprinting makes them 3.7
                ' and 1.05. A sprinting wall run upward with velocity above 1 instead uses 8 and
                ' 0.7, and its target is scaled by 1.5 more, e.g. 12 units straight up.
                Dim directionSpeed As Double = 2.5
                Dim playerSpeedPercent As Double = 0.8
                If bSprint Then
                    directionSpeed += 1.2
                    playerSpeedPercent += 0.25
                End If
                Dim normalFallAnimSpeed As Double = 0
                ' Right and left take priority over forward and back. Diagonals use the normalized
                ' vector from the player to a point offset sideways plus up or down, times the
                ' speed, plus half the facing direction.
                If bMoveRight Then
                    cancelCrawl = False
                    If bMoveForward Then
                        If bSprint AndAlso Player.Character.Velocity.Length > 1 Then
                            lastCrawlAnim = "wallrunright"
                            playerSpeedPercent = 0.7 : directionSpeed = 8
                            targetPos = (Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeRight + Vector3.RelativeTop) - Player.Character.Position) * directionSpeed * 1.5F + Player.Character.Direction * 0.5F)
                        Else
                            lastCrawlAnim = "crawl_45"
                            targetPos = (Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeRight + Vector3.RelativeTop) - Player.Character.Position) * directionSpeed + Player.Character.Direction * 0.5F)
                        End If
                    ElseIf bMoveBackward Then
                        ' Right combined with backward moves diagonally down and plays
                        ' crawl_down45.
                        targetPos = (Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeRight + Vector3.RelativeBottom) - Player.Character.Position) * directionSpeed + Player.Character.Direction * 0.5F)
                        lastCrawlAnim = "crawl_down45"
                    Else
                        targetPos = (Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeRight) - Player.Character.Position) * directionSpeed + Player.Character.Direction * 0.5F)
                        lastCrawlAnim = "crawl_r"
                    End If
                ElseIf bMoveLeft Then
                    cancelCrawl = False
                    If bMoveForward Then
                        If bSprint AndAlso Player.Character.Velocity.Length > 1 Then
                            lastCrawlAnim = "wallrunleft"
                            playerSpeedPercent = 0.7
                            directionSpeed = 8
                            targetPos = (Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeLeft + Vector3.RelativeTop) - Player.Character.Position) * directionSpeed * 1.5F + Player.Character.Direction * 0.5F)
                        Else
                            lastCrawlAnim = "crawl_120"
                            targetPos = (Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeLeft + Vector3.RelativeTop) - Player.Character.Position) * directionSpeed + Player.Character.Direction * 0.5F)
                        End If
                    ElseIf bMoveBackward Then
                        targetPos = (Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeLeft + Vector3.RelativeBottom) - Player.Character.Position) * directionSpeed + Player.Character.Direction * 0.5F)
                        lastCrawlAnim = "crawl_down120"
                    Else
                        ' Plain left crawl uses only the sideways offset, so it has no vertical
                        ' component.
                        targetPos = (Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeLeft) - Player.Character.Position) * directionSpeed + Player.Character.Direction * 0.5F)
                        lastCrawlAnim = "crawl_l"
                    End If

                ElseIf bMoveForward Then
                    cancelCrawl = False
                    If bSprint AndAlso Player.Character.Velocity.Length > 1 Then
                        lastCrawlAnim = "wallrun"
                        playerSpeedPercent = 0.7
                        directionSpeed = 8
                        ' The vertical wall run adds the full facing vector rather than half of
                        ' it.
                        targetPos = (Vector3.WorldUp * directionSpeed * 1.5F + Player.Character.Direction)
                    Else
                        lastCrawlAnim = "crawl_up"
                        targetPos = (Vector3.WorldUp * directionSpeed + Player.Character.Direction)
                    End If
                ElseIf bMoveBackward Then
                    ' Crawling down uses world down, and normalFallAnimSpeed 3 overrides the start
                    ' speed of the crawl_down animation.
                    cancelCrawl = False
                    targetPos = (Vector3.WorldDown * directionSpeed + Player.Character.Direction)
                    lastCrawlAnim = "crawl_down"
                    normalFallAnimSpeed = 3
                End If

                ' With a movement key held, the player is unfrozen and targetPos becomes the
                ' velocity.
                If Not cancelCrawl Then
                    timePushPlayerAgainstWall = Now
                    Player.Character.FreezePosition = False
                    ' offset is computed from the previous velocity, before changePlayerVelocity.
                    ' Example with a level unit facing vector: speed 2.5 against target length
                    ' sqrt(2.5²+1) ≈ 2.69 gives 2.5*100/2.69*0.016 ≈ 1.49. Times
                    ' playerSpeedPercent 0.8, that is an animation rate of about 1.19.
                    Dim offset As Double = (getPlayerVelocity.Length * 100 / targetPos.Length * 0.016)
                    changePlayerVelocity(targetPos)
                    ' A new animation starts at getCrawlStartSpeed, or at 3 for crawl_down. While
                    ' it keeps playing, its rate is adjusted each tick and its progress is stored
                    ' in lastCrawlAnimPercent.
                    If Not Player.Character.Animation.isPlaying(animSetMain, lastCrawlAnim) Then
                        Dim animSpeed As Double = getCrawlStartSpeed()
                        If normalFallAnimSpeed > 0 Then animSpeed = normalFallAnimSpeed
                        Player.Character.Animation.Play(animSetMain, lastCrawlAnim, animSpeed, AnimationFlags.Unknown01 + AnimationFlags.Unknown05)
                    Else
                        myNative.setAnimSpeed(Nothing, animSetMain.Name, lastCrawlAnim, playerSpeedPercent * offset)
                        lastCrawlAnimPercent = Player.Character.Animation.GetCurrentAnimationTime(animSetMain, lastCrawlAnim)
                    End If
                    ' lastPlayerPosInCrawl is the anchor used once the keys are released.
                    ' bCancelCrawlAnim records that a crawl animation must be cleared when the
                    ' wall is left.
                    lastPlayerPosInCrawl = Player.Character.Position
                    bCancelCrawlAnim = True
                Else
                    ' With no key held, the player is nudged for 1 s toward lastPlayerPosInCrawl
                    ' (0.05 along that direction) plus the facing direction. After that the player
                    ' is frozen, and bResetUnfreePlayerOnWall arranges the unfreeze when the wall
                    ' is lost.
                    If (Now.Subtract(timePushPlayerAgainstWall)).TotalMilliseconds < 1000 * getTimeScale Then
                        Player.Character.FreezePosition = False
                        changePlayerVelocity(Vector3.Normalize(lastPlayerPosInCrawl - Player.Character.Position) * 0.05F + Player.Character.Direction)
                    Else
                        Player.Character.FreezePosition = True
                        bResetUnfreePlayerOnWall = True
                    End If
                    bResetPlayerFreezePos = True
                    ' Each moving crawl animation maps to its idle pose. Names not listed,
                    ' including idle names set on an earlier tick, stay unchanged, so repeated
                    ' idle ticks keep the same pose.
                    If lastCrawlAnim = "crawl_up" OrElse lastCrawlAnim = "crawl_45" OrElse lastCrawlAnim = "crawl_120" OrElse
                       lastCrawlAnim = "wallrun" OrElse lastCrawlAnim = "wallrunleft" OrElse lastCrawlAnim = "wallrunright" Then
                        lastCrawlAnim = "idle_crawl_up"
                    ElseIf lastCrawlAnim = "crawl_l" Then
                        lastCrawlAnim = "idle_crawl_l"
                    ElseIf lastCrawlAnim = "crawl_r" Then
                        lastCrawlAnim = "idle_crawl_r"
                    ElseIf lastCrawlAnim = "crawl_down" OrElse lastCrawlAnim = "crawl_down45" OrElse lastCrawlAnim = "crawl_down120" Then
                        lastCrawlAnim = "idle_crawl_down"
                    End If
                    ' The idle pose starts at blend 3.0 only if it isn't already playing, so it
                    ' isn't restarted every tick.
                    If Not Player.Character.Animation.isPlaying(animSetMain, lastCrawlAnim) Then
                        Player.Character.Animation.Play(animSetMain, lastCrawlAnim, 3.0F, AnimationFlags.Unknown01 + AnimationFlags.Unknown05)
                    End If
                End If
            End If
        Else
            ' Losing the wall after a frozen hang unfreezes the player and stamps timeIgnoreWall,
            ' which blocks reattaching for the next 500 ms.
            If bResetUnfreePlayerOnWall Then
                bResetUnfreePlayerOnWall = False
                Player.Character.FreezePosition = False
                timeIgnoreWall = Now
            End If
            If playerInWall Then
                playerInWall = False
                ' Holding forward at the moment the wall is lost calls vaultAfterWallClimb before
                ' the crawl animation is cleared.
                If bMoveForward Then vaultAfterWallClimb()
                If bCancelCrawlAnim Then
                    bCancelCrawlAnim = False
                    Player.Character.Animation.Play(animSetMain, "", 8.0F, AnimationFlags.Unknown01)
                End If
            Else
                bCancelCrawlAnim = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Every tenth call, carsAroundPlayer is rebuilt from the vehicles within 50 units, leaving out
    ''' the one the player is in. Exceptions are swallowed for each vehicle separately, so one bad
    ''' handle doesn't end the scan.
    ''' </summary>
    Private Sub checkCarsAroundPlayerTick()
        counterReloadcarsAroundPlayer += 1
        If counterReloadcarsAroundPlayer >= 10 Then
            counterReloadcarsAroundPlayer = 0
            carsAroundPlayer.Clear()
            Dim nearVehicles() As Vehicle = World.GetVehicles(Player.Character.Position, 50.0F)
            Dim veh As Vehicle
            For Each veh In nearVehicles
                Try
                    If Exists(veh) AndAlso veh <> Player.Character.CurrentVehicle Then carsAroundPlayer.Add(veh)
                Catch
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every second call sets buildingRoofPos. targetGround is reused when it lies more than 5
    ''' units above the player; otherwise ground heights ahead are sampled.
    ''' </summary>
    Private Sub checkBuildingsTick()
        counterCheckBuildings += 1
        If counterCheckBuildings >= 2 Then
            counterCheckBuildings = 0
            If targetGround <> Vector3.Zero AndAlso targetGround.Z - Player.Character.Position.Z > 5 Then
                buildingRoofPos = targetGround
            Else
                buildingRoofPos = Vector3.Zero
                Dim maxHeight As Double = 0
                Dim maxHeightPos As Vector3
                Dim i, j As Short
                Dim roofPos As Vector3
                ' Rows run from 10 to 100 units ahead in steps of 5. Each row samples five points
                ' to the right (3 to 15, step 3), then five to the left, and the scan stops once a
                ' point stands more than 5 units above the player. Example: if nothing rises that
                ' high until 40 units ahead, rows 10 to 35 are scanned in full. If no point ever
                ' qualifies, buildingRoofPos stays Vector3.Zero.
                For i = 10 To 100 Step 5
                    For j = 3 To 15 Step 3
                        roofPos = Player.Character.GetOffsetPosition(Vector3.RelativeFront * i + Vector3.RelativeRight * j)
                        roofPos = World.GetGroundPosition(roofPos, GroundType.Highest)
                        If roofPos.Z - Player.Character.Position.Z > maxHeight Then
                            maxHeight = roofPos.Z - Player.Character.Position.Z
                            maxHeightPos = roofPos
                        End If
                    Next
                    If maxHeight > 5 Then buildingRoofPos = maxHeightPos : Exit For
                    For j = 3 To 15 Step 3
                        roofPos = Player.Character.GetOffsetPosition(Vector3.RelativeFront * i + Vector3.RelativeLeft * j)
                        roofPos = World.GetGroundPosition(roofPos, GroundType.Highest)
                        If roofPos.Z - Player.Character.Position.Z > maxHeight Then
                            maxHeight = roofPos.Z - Player.Character.Position.Z
                            maxHeightPos = roofPos
                        End If
                    Next
                    If maxHeight > 5 Then buildingRoofPos = maxHeightPos : Exit For
                Next
            End If
        End If
    End Sub

    Private Sub getGroundDistTick()
        ' groundDistance is the player's height above the ground point from getGroundPos.
        ' wallCrawlTick compares it with 2.5 and isPlayerOkToAnimate with 5.
        groundDistance = (Player.Character.Position.Z - SomeNativeCalls.getGroundPos(Player.Character.Position, False).Z)
    End Sub

    Private Function checkAirObject() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The wind-sound flag is set only once; at that point any sound held in windSoundID is
    ''' stopped, with -1 meaning none. bResetAirObject is cleared on every call.
    ''' </summary>
    Private Sub hideAirObject()
        If Not bStartWindSound Then
            bStartWindSound = True
            If windSoundID <> -1 Then SomeNativeCalls.stopSound(windSoundID)
        End If
        bResetAirObject = False
        If checkAirObject() Then
            Dim velBeforeDetach As Vector3 = airObject.Velocity
            Dim airObjectPos As Vector3 = Player.Character.Position
            Dim airObjectHeading As Double = Player.Character.Heading
            airObject.Visible = False
            Player.Character.Detach()
            airObject.FreezePosition = True
            airObject.Position = SomeNativeCalls.getGroundPos(airObject.Position, False) + Vector3.WorldDown * 15
            SomeNativeCalls.protectEntities(airObjectPos, 5.0)
            Player.Character.Position = airObjectPos
            Player.Character.Heading = airObjectHeading
            Player.Character.Velocity = velBeforeDetach
            SomeNativeCalls.protectEntities()
        End If
    End Sub

    ''' <summary>
    ''' Creates camAux with FOV 50. On first activation it copies the game camera's rotation and
    ''' attaches the camera to the player, or places it freely in second camera mode. Each tick it
    ''' eases distance, FOV and offset, applies look input to camRotation, and turns the player
    ''' toward the camera unless told not to.
    ''' </summary>
    Private Sub camTick(Optional ByVal headingOffset As Double = 0, Optional ByVal bDontChangePlayerHeading As Boolean = False)
        If Exists(airObject) Then airObject.Heading = Player.Character.Heading
        takePhotoTick(False)
        If Not Exists(camAux) Then
            camAux = New Camera
            If Exists(camAux) Then
                camAux.FOV = 50
                camFOV = 50
            End If
        Else
            Dim playerAux As Vector3 = Vector3.Zero
            ' playerSpeed scales speed by -0.035, so moving at 20 units/s adds -0.7 to the camera
            ' distance and pulls the camera further back.
            Dim playerSpeed As Double = getPlayerVelocity.Length * -0.035
            If playerSpeed > 20 Then playerSpeed = 20
            ' camDistDiff is the negated distance of the game camera plus that term. A negative
            ' distance places the camera behind the player along camAux.Direction.
            Dim camDistDiff As Double = myNative.game_camera.Position.DistanceTo(Player.Character.Position) * -1 + playerSpeed


            ' While the photo key is held, the distance is fixed at -(3 + takePhotoZoom), and each
            ' mouse-wheel step changes takePhotoZoom by 0.3.
            If bTakePhotoDown Then
                playerSpeed = 0
                camDistDiff = (3 + takePhotoZoom) * -1
                myNative.updateMouseWheel()
                If myNative.mouseWheelState = SomeNativeCalls.TMouseWheelState.scrollDown Then
                    takePhotoZoom -= 0.3
                ElseIf myNative.mouseWheelState = SomeNativeCalls.TMouseWheelState.scrollUp Then
                    takePhotoZoom += 0.3
                End If
            End If
            ' camDist moves 10% of the way toward its target each tick; from 0 toward -5 it goes
            ' -0.5, -0.95, -1.355.
            camDist += (camDistDiff - camDist) * 0.1
            ' On activation, unless bSecondCameraMode is set, the camera is reattached to the ped
            ' with a non-relative offset. The offset is 1.2 times the game camera distance back
            ' along its direction, with Y zeroed. camDist is then set straight to its target, with
            ' no easing.
            If Not camAux.isActive Then
                camRotation = Game.CurrentCamera.Rotation
                camAux.Rotation = camRotation
                Dim camOffset As Vector3 = camAux.Direction * myNative.game_camera.Position.DistanceTo(Player.Character.Position) * -1.2F
                camOffset.Y = 0

                [Function].Call("unATTACH_CAM", camAux)
                If Not bSecondCameraMode Then
                    [Function].Call("ATTACH_CAM_TO_ped", camAux, Player.Character)
                    [Function].Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", camAux, 0)
                    [Function].Call("SET_CAM_ATTACH_OFFSET", camAux, camOffset.X, camOffset.Y, camOffset.Z)
                End If
                camDist = camDistDiff
                Dim camDif As Vector3 = camAux.Direction * camDist
                ' Off the wall, a 0.75 shoulder offset toward the player's upper right is added.
                If Not playerInWall Then
                    playerAux += Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeRight + Vector3.RelativeTop * 2) - Player.Character.Position) * 0.75
                End If
                camDif += playerAux
                If bSecondCameraMode Then camAux.Position = Player.Character.Position + camDif
                camAux.Activate()
            End If

            ' FOV widens by 0.2 per tick while vertical speed exceeds 10, relaxes by 0.3 toward 50
            ' otherwise, and is capped at 80. From 50, 150 ticks of fast falling reach 80.
            Dim playerVelocity As Vector3 = getPlayerVelocity()
            If Math.Abs(playerVelocity.Z) > 10 Then
                camFOV += 0.2
            Else
                If camFOV > 50 Then camFOV -= 0.3
            End If
            If camFOV > 80 Then camFOV = 80
            camAux.FOV = camFOV
            camAux.Rotation = camRotation
            Dim camDiff As Vector3 = camAux.Direction * camDist
            playerAux += Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeRight + Vector3.RelativeTop * 2) - Player.Character.Position) * 0.75
            camDiff += playerAux
            ' The free camera eases 45% of the way toward its target each tick; the attached
            ' camera just gets a new attach offset.
            If bSecondCameraMode Then
                camAux.Position += (Player.Character.Position + camDiff - camAux.Position) * 0.45
            Else
                ' On the wall, when the camera heading is more than 80 degrees from the player's,
                ' the offset is raised by 0.5.
                If playerInWall AndAlso Math.Abs(SomeNativeCalls.headingDiff(Player.Character.Heading, Game.CurrentCamera.Heading)) > 80 Then
                    [Function].Call("SET_CAM_ATTACH_OFFSET", camAux, camDiff.X, camDiff.Y, camDiff.Z + 0.5)
                Else
                    [Function].Call("SET_CAM_ATTACH_OFFSET", camAux, camDiff.X, camDiff.Y, camDiff.Z)
                End If
            End If

            ' Stick axes turn camRotation by 0.025 per unit and mouse pixels by 0.1 each. Pitch is
            ' then clamped between -75 and 65 degrees.
            If myControl.usingController() Then
                If useLeftStickForAirCamera Then
                    camRotation.Z += myControl.leftStick.X * -0.025
                    camRotation.X += myControl.leftStick.Y * -0.025
                Else
                    camRotation.Z += myControl.rightStick.X * -0.025
                    camRotation.X += myControl.rightStick.Y * -0.025
                End If
            Else
                camRotation.Z += SomeNativeCalls.getMouseMovementPixel(False).X * -0.1
                camRotation.X += SomeNativeCalls.getMouseMovementPixel(False).Y * -0.1
            End If
            If camRotation.X > 65 Then
                camRotation.X = 65
            ElseIf camRotation.X < -75 Then
                camRotation.X = -75
            End If

            ' The heading closes a quarter of the gap to the camera heading plus headingOffset
            ' each tick, so a 40-degree gap shrinks by 10 degrees.
            If Not bDontChangePlayerHeading AndAlso Not bResetTakePhoto Then changePlayerHeading(Player.Character.Heading + SomeNativeCalls.headingDiff(camAux.Heading + headingOffset, Player.Character.Heading) * 0.25)
            ' Holding the photo key sets the time scale to 0 and marks bResetTakePhoto. On the
            ' first tick after release the scale goes back to 1; heading-follow stays off on that
            ' tick too.
            If bTakePhotoDown Then
                bResetTakePhoto = True
                setTimeScale(0)
            ElseIf bResetTakePhoto Then
                bResetTakePhoto = False
                setTimeScale(1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hands the view back to the game camera, passing camAux's heading in radians so the view
    ''' keeps its direction. camFOV is reset to 50, and nothing happens while the photo key is held.
    ''' </summary>
    Private Sub deactivateCamAux()
        If Not bTakePhotoDown AndAlso Exists(camAux) AndAlso camAux.isActive Then
            [Function].Call("SET_GAME_CAM_HEADING", Helper.DegreeToRadian(camAux.Heading))
            camAux.Deactivate()
            camFOV = 50
        End If
    End Sub

#Region "timing"
    ''' <summary>
    ''' Returns True only if the player is not on fire, not being arrested, has health of at least
    ''' 0, is not entering a vehicle or getting up, and has control or is taking a photo. It also
    ''' needs more than 1 s (scaled) since the last low ragdoll, more than 1.5 s since the enter-car
    ''' stamp, and no playerCar.
    ''' </summary>
    Private Function isPlayerOkToAnimate() As Boolean
        ' A ragdoll within 5 units of the ground keeps restamping timeInRagdoll, which blocks
        ' animation. With powers on, a higher ragdoll lasting more than 3 s since the last
        ' non-ragdoll tick is cancelled and a landing is started through landTick.
        If Player.Character.isRagdoll Then
            getGroundDistTick()
            If groundDistance < 5 Then
                timeInRagdoll = Now
            ElseIf bPowersOn AndAlso (Now.Subtract(timeRestoreRagdoll)).TotalMilliseconds > 3000 * getTimeScale Then
                Player.Character.PreventRagdoll = True
                Player.Character.isRagdoll = False
                bStartBigFallAnim = False
                bPlayLandAnim = True
                timeKeepSmallFallAnim = Now
                landTick()
            End If
        Else
            timeRestoreRagdoll = Now
        End If

        ' Without a controller, the enter-car key clears all tasks when there's no playerCar and
        ' stamps timeEnteringCar, which blocks animation for 1.5 s (scaled).
        If Game.isGameKeyPressed(GameKey.EnterCar) AndAlso Not myControl.usingController() Then
            If Not Exists(playerCar) Then Player.Character.Task.ClearAllImmediately()
            timeEnteringCar = Now
        End If
        Return Not Player.Character.isOnFire AndAlso Not bBeingArrested AndAlso Not Player.Character.Health < 0 AndAlso Not Player.Character.isGettingIntoAVehicle AndAlso
        Not Player.Character.isGettingUp AndAlso (Now.Subtract(timeInRagdoll)).TotalMilliseconds > 1000 * getTimeScale AndAlso
        (Player.CanControlCharacter OrElse bTakeAPhotoInProcess) AndAlso ((Now.Subtract(timeEnteringCar)).TotalMilliseconds > 1500 * getTimeScale AndAlso Not Exists(playerCar))
    End Function

#End Region


End Class
