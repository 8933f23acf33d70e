' Drives the player's web swing every tick. Two swing routines read the current time of a swing
' animation to decide when web objects attach to or leave the hands, when a new aim point ahead of
' the player is picked, and how hard and in which direction the player is pushed. They share
' class-level state that persists between ticks: bWebSwingInProcess, webSwingNextTargetPos/Dir,
' webSwingVelocity and the web models. webSwingTickv3 also starts a swing once the key or button
' is held, the roof is high enough and a cooldown has passed, waiting inside launch animations
' with Wait loops. When the swing stops, it plays one after-swing animation taken from a shuffled
' queue that randomizeAfterSwingList refills. performJumpAnim is the shared helper that plays a
' launch animation and adds upward velocity partway through it.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports SomeNativeCalls

Partial Public Class Spiderman
    Inherits Script


    ''' <summary>
    ''' Runs one tick of the older swing variant. While a swing is in progress, everything is keyed
    ''' off the current time of the "swing" animation. Otherwise both webs are released, velocity is
    ''' zeroed and the code checks whether a new swing may start.
    ''' </summary>
    Private Sub webSwingTickv1()
        If bWebSwingInProcess Then
            camTick(0, False)
            ' Once this check fails, the Else below clears bWebSwingInProcess, and the next tick
            ' releases the webs through the outer Else.
            If myNative.isPlayingAnim(Nothing, animSetMain.Name, "swing", 0.98) Then
                'Webs attach at some time while swinging
                myNative.setAnimSpeed(Nothing, animSetMain.Name, "swing", 0.75)
                ' timeThis is the animation's progress as a fraction, and every window below is
                ' expressed on that scale.
                Dim timeThis As Double = Player.Character.Animation.GetCurrentAnimationTime(animSetMain, "swing") 'Current Time of Swinging Animation
                ' The web model is passed with sWebObject to getAObject before each use, and the
                ' Exists check below skips all left-web handling when no object is present.
                getAObject(webSwingModelLeft, sWebObject)
                If Exists(webSwingModelLeft) Then
                    ' The left web is shown only between 0.45 and 0.8. At 0.5 it attaches once,
                    ' because the isAttachedSomewhere test stops a re-attach on every tick. At
                    ' 0.85 it is detached and hidden again.
                    If timeThis > 0.45 AndAlso timeThis < 0.8 Then
                        If Not webSwingModelLeft.isAttachedSomewhere Then

                            ' Attaches at the left hand with no offset, tilted 15 degrees and
                            ' turned -90 degrees; both angles are converted to radians.
                            webSwingModelLeft.AttachToPed(Player.Character, Bone.LeftHand, Vector3.Zero, New Vector3(Helper.DegreeToRadian(15), 0, Helper.DegreeToRadian(-90)))
                            ' The web's own animation starts slowly at speed 0.1 and is reset to
                            ' time 0, so each shot starts from the beginning.
                            [Function].Call("PLAY_OBJECT_ANIM", webSwingModelLeft, "webshoot_o", animSetMain.Name, 1000.0, 0, 1)
                            [Function].Call("SET_OBJECT_ANIM_SPEED", webSwingModelLeft, "webshoot_o", animSetMain.Name, 0.1)
                            [Function].Call("SET_OBJECT_ANIM_CURRENT_TIME", webSwingModelLeft, "webshoot_o", animSetMain.Name, 0.0)
                            ' With bVideoEditorFix set, the web is attached but kept invisible.
                            webSwingModelLeft.Visible = Not bVideoEditorFix
                            bResetWeb = True
                            playWebSound()
                        End If
                        ' On every tick inside the window, the web is re-aimed from its own
                        ' position toward a spot 50 units above the next target, so it keeps
                        ' tracking while the player moves.
                        webSwingModelLeft.Rotation = Helper.DirectionToRotation((Vector3.Normalize(webSwingNextTargetPos + Vector3.WorldUp * 50 - webSwingModelLeft.Position)), 0)

                    Else
                        If webSwingModelLeft.isAttachedSomewhere Then
                            webSwingModelLeft.Detach()
                            webSwingModelLeft.Visible = False
                        End If
                    End If
                End If

                getAObject(webSwingModelRight, sWebObject)
                If Exists(webSwingModelRight) Then
                    ' The right web covers the start of the swing, from 0 up to 0.38. The two
                    ' hands therefore alternate: right first, then left from 0.45 to 0.8.
                    If timeThis < 0.38 Then
                        If Not webSwingModelRight.isAttachedSomewhere Then
                            ' Mirrors the left web: the same attach and animation steps, but
                            ' tilted -15 degrees and attached to the bone given by this numeric
                            ' value.
                            webSwingModelRight.AttachToPed(Player.Character, CType(1225, Bone), Vector3.Zero, New Vector3(Helper.DegreeToRadian(-15), 0, Helper.DegreeToRadian(-90)))
                            [Function].Call("PLAY_OBJECT_ANIM", webSwingModelRight, "webshoot_o", animSetMain.Name, 1000.0, 0, 1)
                            [Function].Call("SET_OBJECT_ANIM_SPEED", webSwingModelRight, "webshoot_o", animSetMain.Name, 0.1)
                            [Function].Call("SET_OBJECT_ANIM_CURRENT_TIME", webSwingModelRight, "webshoot_o", animSetMain.Name, 0.0)
                            webSwingModelRight.Visible = Not bVideoEditorFix
                            bResetWeb = True
                            playWebSound()
                        End If
                        webSwingModelRight.Rotation = Helper.DirectionToRotation((Vector3.Normalize(webSwingNextTargetPos + Vector3.WorldUp * 50 - webSwingModelRight.Position)), 0)
                    Else
                        If webSwingModelRight.isAttachedSomewhere Then
                            webSwingModelRight.Detach()
                            webSwingModelRight.Visible = False
                        End If
                    End If
                End If

                ' Near 0.94 or 0.35 (within 0.01), the swing continues only while the swing key or
                ' button is still held and the player is not sprinting. A new target is placed
                ' along the camera direction at twice webSwingDistance.
                If closeTo(timeThis, 0.94, 0.01) OrElse closeTo(timeThis, 0.35, 0.01) Then
                    bWebSwingInProcess = (Game.isKeyPressed(hkWebSwing) OrElse myControl.isButtonDown(xhkWebSwing, 0)) AndAlso Not bSprint
                    webSwingNextTargetPos = Player.Character.Position + Game.CurrentCamera.Direction * webSwingDistance * 2
                    webSwingNextTargetDir = Vector3.Normalize(webSwingNextTargetPos - Player.Character.Position)
                    webSwingSetMidPos = False
                End If

                ' Near 0.24 and 0.74, a fresh target is set without re-reading input, and
                ' webSwingSetMidPos marks it as a mid-swing target.
                If closeTo(timeThis, 0.24, 0.01) OrElse closeTo(timeThis, 0.74, 0.01) Then
                    webSwingNextTargetPos = Player.Character.Position + Game.CurrentCamera.Direction * webSwingDistance * 2
                    webSwingNextTargetDir = Vector3.Normalize(webSwingNextTargetPos - Player.Character.Position)
                    webSwingSetMidPos = True
                End If

                'Velocity individuellSwing
                If closeTo(timeThis, 0.24, 0.05) OrElse closeTo(timeThis, 0.74, 0.05) OrElse closeTo(timeThis, 0.94, 0.01) OrElse closeTo(timeThis, 0.35, 0.01) Then
                    ' Inside the wider windows around the target-change times, velocity decays by
                    ' 0.05 per tick. Elsewhere it grows by 0.2 per tick while it is below 2, so
                    ' starting from 0 it takes about ten ticks to reach 2.
                    If webSwingVelocity > 0 Then
                        webSwingVelocity -= 0.05
                    End If
                Else
                    If webSwingVelocity < 2 Then
                        webSwingVelocity += 0.2
                    End If
                End If

                'Distance Check
                Dim currentSwingDistance As Double = Player.Character.Position.DistanceTo(webSwingNextTargetPos)
                ' Distance to a point one unit past the target along its direction. If the player
                ' is nearer to that point than to the target itself, the target has been passed.
                Dim currentSwingNextDistance As Double = Player.Character.Position.DistanceTo(webSwingNextTargetPos + webSwingNextTargetDir)            ' Ohne *2 aus wegen Geschwindigkeit

                ' A new target ahead along the camera is chosen once the player is within 1 unit
                ' of the target or has overshot it. For a target 10 units ahead, moving 9.5 units
                ' along the direction leaves 0.5, which triggers the change.
                If (currentSwingDistance < 1 OrElse currentSwingDistance > currentSwingNextDistance) Then
                    If webSwingSetMidPos Then

                        webSwingNextTargetPos = Player.Character.Position + Game.CurrentCamera.Direction * webSwingDistance * 2
                        webSwingNextTargetDir = Vector3.Normalize(webSwingNextTargetPos - Player.Character.Position)
                    Else
                        webSwingNextTargetPos = Player.Character.Position + Game.CurrentCamera.Direction * webSwingDistance * 2
                        webSwingNextTargetDir = Vector3.Normalize(webSwingNextTargetPos - Player.Character.Position)
                    End If
                End If

                'Apply Force
                Dim CurrentForceDirection As Vector3 = Vector3.Normalize(webSwingNextTargetPos - Player.Character.Position)
                ' The Z offsets are added after normalizing, so they bend the push up or down.
                ' Around 0 (±0.13) and 0.63 (±0.25) the push drops by 0.5. Around 0.34 (±0.1) and
                ' 1.0 (±0.3) it rises by 0.5. Where these windows overlap, the two offsets cancel.
                If closeTo(timeThis, 0.0, 0.13) OrElse closeTo(timeThis, 0.63, 0.25) Then
                    CurrentForceDirection.Z -= 0.5
                End If
                If closeTo(timeThis, 0.34, 0.1) OrElse closeTo(timeThis, 1.0, 0.3) Then
                    CurrentForceDirection.Z += 0.5
                End If
                ' The push scales with webSwingVelocity. The vector is no longer unit length:
                ' (0.6, 0.8, 0) with Z lowered by 0.5 has length about 1.12, which gives about
                ' 2.24 at velocity 2.
                applyForceToPlayer(CurrentForceDirection * webSwingVelocity, Vector3.Zero, False)


            Else
                bWebSwingInProcess = False
            End If
        Else
            ' Velocity is zeroed outside a swing, so each new swing ramps up again from nothing.
            webSwingVelocity = 0
            If Exists(webSwingModelLeft) Then
                If webSwingModelLeft.isAttachedSomewhere Then
                    webSwingModelLeft.Detach()
                    webSwingModelLeft.Visible = False
                End If
            End If
            If Exists(webSwingModelRight) Then
                If webSwingModelRight.isAttachedSomewhere Then
                    webSwingModelRight.Detach()
                    webSwingModelRight.Visible = False
                End If
            End If

            If Game.isKeyPressed(hkWebSwing) OrElse myControl.isButtonDown(xhkWebSwing, 0) Then
                ' A swing starts only when buildingRoofPos is more than 5 units above the player.
                ' With the roof at Z 40, a player at Z 30 can swing (difference 10), but a player
                ' at Z 36 cannot (difference 4).
                If buildingRoofPos.Z - Player.Character.Position.Z > 5 Then
                    bWebSwingInProcess = True
                    ' The character turns to the camera heading so the swing heads where the
                    ' camera looks.
                    Player.Character.Heading = Game.CurrentCamera.Heading
                    If Not Player.Character.Animation.isPlaying(animSetMain, "dive_start") AndAlso Not Player.Character.Animation.isPlaying(animSetMain, "dive_loop") Then
                        ' performJumpAnim waits inside its own loops, so the swing animation below
                        ' starts only after the launch; this step is skipped when a dive is
                        ' already playing.
                        performJumpAnim(15, 0.7, Vector3.Zero, False) ' Abflug nach oben
                    End If
                    myNative.securePlayAnim(Nothing, animSetMain, "swing", 8, AnimationFlags.Unknown01)
                    webSwingNextTargetPos = Player.Character.Position + Game.CurrentCamera.Direction * webSwingDistance * 2
                    webSwingZLowLimit = Player.Character.Position.Z + 1
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Runs one tick of the current swing variant. A swing stays active only while the player is
    ''' not ragdolled and not in water. When idle, it handles the start: the key check, the
    ''' cooldown, leaving a wall, picking a side, launch animations and attaching the web. It also
    ''' plays the after-swing animation once a swing ends.
    ''' </summary>
    Private Sub webSwingTickv3()

        If bWebSwingInProcess AndAlso Not Player.Character.isRagdoll AndAlso Not bPlayerInWater Then
            camTick(0, False)
            ' swing_run is the ground-contact form of the swing. While it plays, target timing is
            ' skipped and a separate force path applies.
            Dim bSwingRunPlaying As Boolean = myNative.isPlayingAnim(Nothing, animSetMain.Name, "swing_run", 1)
            ' When neither animation passes this check, the Else below ends the swing and restarts
            ' the cooldown clock.
            If myNative.isPlayingAnim(Nothing, animSetMain.Name, currentSwingAnim, 0.36) OrElse bSwingRunPlaying Then
                'Webs attach at some time while swinging
                Dim timeThis As Double = Player.Character.Animation.GetCurrentAnimationTime(animSetMain, currentSwingAnim) 'Current Time of Swinging Animation

                If Exists(webSwingModelRight) Then
                    ' This variant uses only the right web, and it is released once the animation
                    ' passes 0.35.
                    If timeThis > 0.35 Then
                        If webSwingModelRight.isAttachedSomewhere Then
                            webSwingModelRight.Detach()
                            webSwingModelRight.Visible = False
                        End If
                    End If
                End If

                Dim webshootTargetDirection As Vector3
                ' With bTakePhotoDown, aiming follows the character's facing instead of the
                ' camera.
                If bTakePhotoDown Then
                    webshootTargetDirection = Player.Character.Direction
                Else
                    webshootTargetDirection = Game.CurrentCamera.Direction
                End If
                If Not bSwingRunPlaying Then
                    ' At the start (0 ±0.02) and at 0.15 ±0.02, a target is placed three times
                    ' webSwingDistance ahead; the second one is flagged as mid-swing.
                    If closeTo(timeThis, 0, 0.02) Then
                        'Neues
                        webSwingNextTargetPos = Player.Character.Position + webshootTargetDirection * webSwingDistance * 3
                        webSwingNextTargetDir = Vector3.Normalize(webSwingNextTargetPos - Player.Character.Position)
                        webSwingSetMidPos = False
                    End If
                    If closeTo(timeThis, 0.15, 0.02) Then
                        webSwingNextTargetPos = Player.Character.Position + webshootTargetDirection * webSwingDistance * 3
                        webSwingNextTargetDir = Vector3.Normalize(webSwingNextTargetPos - Player.Character.Position)
                        webSwingSetMidPos = True
                    End If
                Else
                    ' swing_run is restarted at most once per swing, because swingRunTries is
                    ' reset to 0 when a swing starts. After that, or while it is still playing, a
                    ' small forward-and-up force is applied on each tick.
                    If swingRunTries < 1 AndAlso Not myNative.isPlayingAnim(Nothing, animSetMain.Name, "swing_run", 0.98) Then
                        Player.Character.Animation.Play(animSetMain, "swing_run", 8, AnimationFlags.Unknown01)
                        swingRunTries += 1
                    Else
                        Player.Character.ApplyForce(Player.Character.Direction + Vector3.WorldUp * 0.5)
                    End If

                End If

                'Velocity individuellSwing
                If closeTo(timeThis, 0.4, 0.05) OrElse closeTo(timeThis, 0.0, 0.05) Then
                    ' Near 0.0 and 0.4 (±0.05), velocity drops by 0.1 per tick, but only while it
                    ' is above 0.5. Elsewhere it grows by 0.2 per tick up to about 2.
                    If webSwingVelocity > 0.5 Then
                        webSwingVelocity -= 0.1
                    End If
                Else
                    If webSwingVelocity < 2 Then
                        webSwingVelocity += 0.2
                    End If
                End If

                'Distance Check
                Dim currentSwingDistance As Double = Player.Character.Position.DistanceTo(webSwingNextTargetPos)
                Dim currentSwingNextDistance As Double = Player.Character.Position.DistanceTo(webSwingNextTargetPos + webSwingNextTargetDir)            ' Ohne *2 aus wegen Geschwindigkeit

                If (currentSwingDistance < 1 OrElse currentSwingDistance > currentSwingNextDistance) Then
                    If webSwingSetMidPos Then

                        webSwingNextTargetPos = Player.Character.Position + webshootTargetDirection * webSwingDistance * 3
                        webSwingNextTargetDir = Vector3.Normalize(webSwingNextTargetPos - Player.Character.Position)
                    Else
                        webSwingNextTargetPos = Player.Character.Position + webshootTargetDirection * webSwingDistance * 3
                        webSwingNextTargetDir = Vector3.Normalize(webSwingNextTargetPos - Player.Character.Position)
                    End If
                End If

                'Apply Force
                Dim CurrentForceDirection As Vector3 = Vector3.Normalize(webSwingNextTargetPos - Player.Character.Position)
                ' Near the start, outside swing_run, the push is lowered by 0.75. Between about
                ' 0.13 and 0.35 it is raised by 1.1.
                If Not bSwingRunPlaying AndAlso closeTo(timeThis, 0.0, 0.13) Then
                    CurrentForceDirection.Z -= 0.75

                End If
                If closeTo(timeThis, 0.24, 0.11) Then
                    CurrentForceDirection.Z += 1.1
                End If
                ' Close to the ground, any downward push is replaced by a fixed Z of 1. Below 1.6,
                ' the ground run takes over. Above 1.8, the swing resumes. The gap between 1.6 and
                ' 1.8 keeps the two animations from trading places on every tick.
                If groundDistance < 3 Then
                    If CurrentForceDirection.Z < 0 Then
                        CurrentForceDirection.Z = 1
                    End If
                    If groundDistance < 1.6 Then
                        If Not Player.Character.Animation.isPlaying(animSetMain, "swing_run") Then
                            Player.Character.Animation.Play(animSetMain, "swing_run", 8, AnimationFlags.Unknown01)
                        End If
                    End If
                End If
                If groundDistance > 1.8 AndAlso bSwingRunPlaying Then
                    If Not Player.Character.Animation.isPlaying(animSetMain, currentSwingAnim) Then
                        myNative.securePlayAnim(Nothing, animSetMain, currentSwingAnim, 8, AnimationFlags.Unknown01)
                        ' The swing resumes at 0.11 and normal speed rather than from its
                        ' beginning.
                        myNative.setAnimPercent(Nothing, animSetMain.Name, currentSwingAnim, 0.11)
                        myNative.setAnimSpeed(Nothing, animSetMain.Name, currentSwingAnim, 1)
                    End If
                End If

                Dim currentVelocity As Vector3 = getPlayerVelocity()
                ' Rising faster than 25 cancels the vertical part of the push. At a total speed of
                ' 60 or more, no push is applied at all.
                If currentVelocity.Z > 25 Then
                    CurrentForceDirection.Z = 0
                End If
                If currentVelocity.Length < 60 Then
                    ' swingExtraDir adds a flat pull toward the building at half weight. It
                    ' shrinks by 1% per tick until its length is 0.05 or less, which takes about
                    ' 298 ticks from unit length.
                    applyForceToPlayer(CurrentForceDirection * webSwingVelocity + swingExtraDir * webSwingVelocity * 0.5, Vector3.Zero, False)
                End If
                If swingExtraDir.Length > 0.05 Then
                    swingExtraDir *= 0.99
                End If
                webSwingAccVelocity = getPlayerVelocity()
            Else
                ' The swing animation has ended, so the swing ends: the web is released and
                ' timeWaitNextWebSwing restarts the cooldown measured below.
                bWebSwingInProcess = False

                If Exists(webSwingModelRight) Then
                    If webSwingModelRight.isAttachedSomewhere Then
                        webSwingModelRight.Detach()
                        webSwingModelRight.Visible = False
                    End If
                End If
                timeWaitNextWebSwing = Now
            End If
        Else
            'Else für webSwingInProcess
            If webSwingVelocity > 0.5 Then
                ' Outside a swing, velocity fades by 0.1 per tick toward about 0.5 instead of
                ' being zeroed, so a quick new swing keeps some speed.
                webSwingVelocity -= 0.1
            End If
            ' This branch is also reached on ragdoll or in water, which ends any running swing.
            bWebSwingInProcess = False

            If helicopterHangOnStartup Then            ' Helikopterhalteseil
                If Exists(webSwingModelRight) Then
                    If webSwingModelRight.isAttachedSomewhere Then
                        webSwingModelRight.Detach()
                        webSwingModelRight.Visible = False
                    End If
                End If
            End If

            Dim bKeyDown As Boolean = Game.isKeyPressed(hkWebSwing) OrElse myControl.isButtonDown(xhkWebSwing, 0)
            ' When the swing input and bJumpToSpotDown are both held, nothing else in this tick
            ' runs, including the after-swing animation.
            If bKeyDown AndAlso bJumpToSpotDown Then
                Return
            End If
            Dim timeDifference As TimeSpan = Now.Subtract(timeWaitNextWebSwing)
            ' Cooldown of 1300 ms multiplied by getTimeScale(). With a value of 0.5, only 650 ms
            ' must pass since timeWaitNextWebSwing.
            If timeDifference.TotalMilliseconds > 1300 * getTimeScale() Then       ' Nur Swingstarten wenn Taste gedrückt und Jumpspot losgelassen wurde

                If bKeyDown Then
                    bDrawTarget = False


                    If (buildingRoofPos.Z - Player.Character.Position.Z > 5) Then

                        ' While in a wall, the swing starts only when the aim heading differs from
                        ' the character's heading by at least 80 degrees, as measured by
                        ' headingDiff. For example, facing 90 with the camera at 120 gives 30 and
                        ' returns. In photo mode the aim is the character heading minus 180.
                        If playerInWall Then                ' Zu weit weg von Wand zum ausweichen?
                            Dim headingDifference As Double = Game.CurrentCamera.Heading
                            If bTakePhotoDown Then
                                headingDifference = Player.Character.Heading - 180
                            End If
                            If Math.Abs(headingDiff(Player.Character.Heading, headingDifference)) < 80 Then
                                Return
                            End If

                            ' Leaving the wall clears the wall state and sets groundDistance to 10
                            ' so the player counts as airborne. The player is then unfrozen and
                            ' jumps 3.5 away from the wall.
                            playerInWall = False
                            wallCollisionCount = 0
                            timeIgnoreWall = Now
                            groundDistance = 10
                            Player.Character.FreezePosition = False
                            performJumpAnim(12, 0.6, Player.Character.Direction * -3.5)


                        End If
                        bWebSwingInProcess = True
                        ' Any helicopter ride is ended before the swing takes over.
                        endHeliRide()

                        swingRunTries = 0
                        If Not bTakePhotoDown Then
                            Player.Character.Heading = Game.CurrentCamera.Heading
                        End If

                        ' The web is prepared but stays hidden until it is attached to the hand
                        ' further down.
                        getAObject(webSwingModelRight, sWebObject)
                        If Exists(webSwingModelRight) Then
                            webSwingModelRight.Visible = False
                            bResetWeb = True
                        End If

                        ' Near the ground or touching a vehicle, the player first jumps upward.
                        ' performJumpAnim waits here until the launch is done.
                        If groundDistance < 3 OrElse isTouchingVehicle Then
                            performJumpAnim(15, 0.7, Vector3.Zero) ' Abflug nach oben
                        End If
                        ' The side is picked by comparing the building's 2D distance from points
                        ' 15 units to the right and left. With the building 10 units to the right,
                        ' the right point is about 5 away, which is less than 10, so swing_r is
                        ' used with a pull toward the building.
                        Dim currentDistance As Double = buildingRoofPos.DistanceTo2D(Player.Character.Position)
                        If (buildingRoofPos.DistanceTo2D(Player.Character.GetOffsetPosition(Vector3.RelativeRight * 15)) < currentDistance) Then            ' Middle part is on the right side, so check if position on the right side is **closer** than point picked in the air
                            currentSwingAnim = "swing_r"
                            currentSwingLaunchAnim = "swing_launch_r"
                            swingExtraDir = Vector3.Normalize(buildingRoofPos - Player.Character.Position)
                            swingExtraDir.Z = 0
                        ElseIf (buildingRoofPos.DistanceTo2D(Player.Character.GetOffsetPosition(Vector3.RelativeLeft * 15)) < currentDistance) Then
                            currentSwingAnim = "swing_l"
                            currentSwingLaunchAnim = "swing_launch_l"
                            swingExtraDir = Vector3.Normalize(buildingRoofPos - Player.Character.Position)
                            swingExtraDir.Z = 0
                        Else
                            ' Neither side point is closer, so the straight swing is used with no
                            ' sideways pull.
                            currentSwingAnim = "swing"
                            currentSwingLaunchAnim = "swing_launch1"
                            swingExtraDir = Vector3.Zero
                        End If

                        ' bDidJump stays True at 5 or less above the ground, and the web then
                        ' attaches after the swing animation starts. Higher up, launch animations
                        ' play first and the web attaches during them.
                        Dim bDidJump As Boolean = True
                        If groundDistance > 5 Then
                            ' swing_fall plays only if no dive or after-swing animation is
                            ' running. The loop ends when the fall passes 0.35 or the ground is
                            ' within 2. Each 10 ms step adds 0.5 forward and 0.05 down to the
                            ' velocity.
                            If Not Player.Character.Animation.isPlaying(animSetMain, "dive_loop") AndAlso Not Player.Character.Animation.isPlaying(animSetMain, "swing_after1") AndAlso Not Player.Character.Animation.isPlaying(animSetMain, "swing_after2") AndAlso Not Player.Character.Animation.isPlaying(animSetMain, "sprint_jump") AndAlso Not Player.Character.Animation.isPlaying(animSetMain, "dive_start") Then
                                myNative.securePlayAnim(Nothing, animSetMain, "swing_fall", 8, AnimationFlags.Unknown01)
                                Wait(10)
                                While myNative.isPlayingAnim(Nothing, animSetMain.Name, "swing_fall", 0.35) AndAlso groundDistance > 2
                                    Wait(10)
                                    camTick(0, False)
                                    ' groundDistance must be refreshed inside the loop because the
                                    ' loop condition reads it.
                                    getGroundDistTick()
                                    changePlayerVelocity(getPlayerVelocity() + Player.Character.Direction * 0.5 + Vector3.WorldDown * 0.05)
                                End While
                            End If

                            ' Waits through the first part of the launch animation, up to 0.33,
                            ' while pushing forward the same way.
                            myNative.securePlayAnim(Nothing, animSetMain, currentSwingLaunchAnim, 8, AnimationFlags.Unknown01)
                            Wait(10)
                            While (myNative.isPlayingAnim(Nothing, animSetMain.Name, currentSwingLaunchAnim, 0.33))
                                Wait(10)
                                camTick(0, False)
                                changePlayerVelocity(getPlayerVelocity() + Player.Character.Direction * 0.5 + Vector3.WorldDown * 0.05)
                            End While
                            bDidJump = False
                        End If

                        ' For airborne starts, the web goes to the right hand partway through the
                        ' launch, before the rest of the launch plays out.
                        If Not bDidJump AndAlso Exists(webSwingModelRight) Then
                            webSwingModelRight.Detach()
                            webSwingModelRight.AttachToPed(Player.Character, Bone.RightHand, Vector3.Zero, New Vector3(Helper.DegreeToRadian(0), 0, Helper.DegreeToRadian(-90)))
                            playWebObjectAnim(webSwingModelRight, 0.2)
                            webSwingModelRight.Visible = Not bVideoEditorFix
                            bResetWeb = True
                            playWebSound()
                        End If
                        ' Waits for the launch animation to finish. If it is not playing, as on
                        ' ground starts, the loop is skipped.
                        While (myNative.isPlayingAnim(Nothing, animSetMain.Name, currentSwingLaunchAnim, 0.98))
                            Wait(10)
                            camTick(0, False)
                        End While


                        myNative.securePlayAnim(Nothing, animSetMain, currentSwingAnim, 8, AnimationFlags.Unknown01)
                        If (bTakePhotoDown) Then
                            ' The target is set three times webSwingDistance ahead, along the
                            ' character's facing in photo mode or otherwise along the camera.
                            webSwingNextTargetPos = Player.Character.Position + Player.Character.Direction * webSwingDistance * 3                     ' Take player direction so transition to swing is smooth
                        Else

                            webSwingNextTargetPos = Player.Character.Position + Game.CurrentCamera.Direction * webSwingDistance * 3
                        End If
                        webSwingZLowLimit = Player.Character.Position.Z + 1
                        If bDidJump Then
                            If bTakePhotoDown Then
                                ' In photo mode, the web attach waits until the swing animation
                                ' passes 0.02.
                                While myNative.isPlayingAnim(Nothing, animSetMain.Name, currentSwingAnim, 0.02)
                                    Wait(10)                                        ' Wait until the Animation starts with has an ANim Time with > 0.5 (see TimedAnim.v3.ini) with swing_r animation and backflip
                                End While
                            End If
                            If Exists(webSwingModelRight) Then
                                webSwingModelRight.Detach()
                                webSwingModelRight.AttachToPed(Player.Character, Bone.RightHand, Vector3.Zero, New Vector3(Helper.DegreeToRadian(0), 0, Helper.DegreeToRadian(-90)))
                                playWebObjectAnim(webSwingModelRight, 0.2)
                                webSwingModelRight.Visible = Not bVideoEditorFix
                                bResetWeb = True
                                playWebSound()
                            End If
                        End If
                        ' Marks that an after-swing animation should play once swinging stops on a
                        ' later tick.
                        bPlayWebSwingEndAnim = True
                    End If
                End If
            End If
            ' Runs only after bWebSwingInProcess has fallen. The flag is cleared even when nothing
            ' plays, either because the player is in water or is within 5 of the ground.
            If Not bWebSwingInProcess AndAlso bPlayWebSwingEndAnim Then
                bPlayWebSwingEndAnim = False
                If Not bPlayerInWater Then
                    getGroundDistTick()
                    If groundDistance > 5 Then
                        ' Defaults are end time 0.39 and speed 1; the branches below override them
                        ' per animation name.
                        Dim tempAnimBlendFactor As Double = 8
                        Dim timeStartrandomAnimAfterWebSwing As Double = 0
                        timeEndrandomAnimAfterWebSwing = 0.39
                        randomAnimAfterWebSwingSpeed = 1
                        ' The list works as a shuffled queue. Each pick removes the front entry,
                        ' and the list is refilled once empty, so all five animations play before
                        ' any repeats.
                        If afterSwingAnimsRandomList.Count = 0 Then
                            randomizeAfterSwingList()
                        End If
                        randomAnimAfterWebSwing = afterSwingAnimsRandomList(0)
                        afterSwingAnimsRandomList.RemoveAt(0)
                        If randomAnimAfterWebSwing = "swing_after1" Then
                            timeEndrandomAnimAfterWebSwing = 0.5
                            randomAnimAfterWebSwingSpeed = 1
                        ElseIf randomAnimAfterWebSwing = "swing_after2" Then
                            timeEndrandomAnimAfterWebSwing = 0.78
                        ElseIf randomAnimAfterWebSwing = "sprint_jump" Then
                            timeEndrandomAnimAfterWebSwing = 0.25
                        ElseIf randomAnimAfterWebSwing = "sprint_jump_ground1" Then
                            randomAnimAfterWebSwingSpeed = 3.25
                            timeEndrandomAnimAfterWebSwing = 0.9
                        ElseIf randomAnimAfterWebSwing = "flip1" Then
                            randomAnimAfterWebSwingSpeed = 0.75
                            timeEndrandomAnimAfterWebSwing = 0.7
                        End If

                        myNative.securePlayAnim(Nothing, animSetMain, randomAnimAfterWebSwing, tempAnimBlendFactor, AnimationFlags.Unknown01)

                        If timeStartrandomAnimAfterWebSwing > 0 Then
                            myNative.setAnimPercent(Nothing, animSetMain.Name, randomAnimAfterWebSwing, timeStartrandomAnimAfterWebSwing)
                        End If
                        myNative.setAnimSpeed(Nothing, animSetMain.Name, randomAnimAfterWebSwing, randomAnimAfterWebSwingSpeed)
                        ' The cooldown clock restarts here, so the next swing also waits 1300 ms
                        ' (time-scaled) after the end animation starts.
                        timeWaitNextWebSwing = Now ' Zeit setzen wann der letzte Webswing stattfand

                    End If
                End If
            End If


        End If
    End Sub

    ''' <summary>
    ''' Fills the five after-swing names on first use. It then builds a random order by drawing
    ''' indexes repeatedly and keeping only names not yet added, stopping once every name is
    ''' present.
    ''' </summary>
    Private Sub randomizeAfterSwingList()
        If afterSwingAnims.Count = 0 Then
            afterSwingAnims.Add("swing_after1")
            afterSwingAnims.Add("swing_after2")
            afterSwingAnims.Add("sprint_jump")
            afterSwingAnims.Add("sprint_jump_ground1")
            afterSwingAnims.Add("flip1")
        End If
        afterSwingAnimsRandomList.Clear()
        ' The number of draws varies because duplicates are thrown away. With five names it
        ' averages about 11.4 draws (5 × (1 + 1/2 + 1/3 + 1/4 + 1/5)).
        While (afterSwingAnimsRandomList.Count < afterSwingAnims.Count)
            Dim randomValue As Double = TRandom.Next(0, 100)
            ' Next(0, 100) gives 0 to 99. With five entries, 0–19 gives 0, 20–39 gives 1, 40–59
            ' gives 2, 60–79 gives 3 and 80–99 gives 4.
            Dim randomEntry As Short = CShort(Math.Floor(randomValue * afterSwingAnims.Count / 100))
            If randomEntry < 0 Then
                randomEntry = 0
            End If
            If Not afterSwingAnimsRandomList.Contains(afterSwingAnims(randomEntry)) Then
                afterSwingAnimsRandomList.Add(afterSwingAnims(randomEntry))
            End If
        End While
    End Sub


    ''' <summary>
    ''' Plays jump1_launch0 and waits until it passes 0.06. It then adds jumpForce upward plus
    ''' additionalVelocity to the current velocity and waits until the animation passes endTime.
    ''' Each wait is capped at 1000 ms multiplied by getTimeScale(), and Wait pauses this script in
    ''' between.
    ''' </summary>
    Private Sub performJumpAnim(ByVal jumpForce As Double, ByVal endTime As Double, ByVal additionalVelocity As Vector3, Optional ByVal bDontChangeCamera As Boolean = False)        ' jumpForce in Vector3.Z
        myNative.securePlayAnim(Nothing, animSetMain, "jump1_launch0", 8, AnimationFlags.Unknown01)
        Wait(10)
        ' If the animation failed to start after the 10 ms wait, no velocity is added at all.
        If Player.Character.Animation.isPlaying(animSetMain, "jump1_launch0") Then
            Dim timeStart As Date = Now
            While myNative.isPlayingAnim(Nothing, animSetMain.Name, "jump1_launch0", 0.06) AndAlso (Now.Subtract(timeStart)).TotalMilliseconds < 1000 * getTimeScale()
                Wait(10)
                ' In this first loop only, bSecondCameraMode forces camera updates even when
                ' bDontChangeCamera is set.
                If Not bDontChangeCamera OrElse bSecondCameraMode Then


                    camTick(0, False)

                End If
            End While
            ' Velocity is added to, not replaced. A current velocity of (0, 0, -2) with jumpForce
            ' 12 and additionalVelocity (1, 0, 0) becomes (1, 0, 10).
            changePlayerVelocity(getPlayerVelocity() + Vector3.WorldUp * jumpForce + additionalVelocity)
            timeStart = Now
            ' The second wait uses endTime and a fresh one-second cap. For example, an endTime of
            ' 0.7 holds the script until the launch passes 0.7.
            While myNative.isPlayingAnim(Nothing, animSetMain.Name, "jump1_launch0", endTime) AndAlso (Now.Subtract(timeStart)).TotalMilliseconds < 1000 * getTimeScale()
                Wait(10)
                If Not bDontChangeCamera Then
                    camTick(0, False)
                End If

            End While
        End If
    End Sub

End Class
