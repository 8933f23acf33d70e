' Handles an airborne or wall-clinging melee attack that pulls the player onto a target ped along
' two web lines. It also handles a web jump to a ground spot or vehicle, and measures a heading
' offset used by that attack. airAttackTick polls input and starts airAttack. airAttack plays a
' clip, waits for set clip fractions to show the webs and launch, then pushes the player each step
' until close, past the target or timed out, and finally hits the target. jumpToSpot follows the
' same clip-fraction, then force-loop pattern toward targetGround or targetVeh, and can hand
' control to the helicopter hang-on state. The methods share class fields such as targetPed,
' targetVeh, groundDistance, the web objects, timeInCombat and combatStyle, and they block with
' Wait until done.
Imports System.Math
Imports System.Timers
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native

Partial Public Class Spiderman
    Inherits Script

    ''' <summary>
    ''' Acts only while the player is airborne or on a wall and a target ped exists; any of the
    ''' punch or kick key or button inputs starts the blocking attack.
    ''' </summary>
    Private Sub airAttackTick()
        If tmpIsInAir OrElse playerInWall Then
            If Exists(targetPed) Then
                If Game.IsKeyPressed(hkPunchAttack) OrElse myControl.isButtonDown(xhkPunchAttack, 0) OrElse
 Game.IsKeyPressed(hkKickAttack) OrElse myControl.isButtonDown(xhkKickAttack, 0) Then
                    airAttack()
                End If
            End If
        End If
    End Sub

    Private Sub airAttack()
        bDrawTarget = False
        bResetTimeScale = False

        'Reset Time Scale, if necessary
        If Not bTakePhotoDown Then setTimeScale(1.0)
        ' Refreshes groundDistance so the abort check below uses the current height.
        getGroundDistTick()

        'Get Target Ped
        ' For a bike, the first ped within 3 units sitting on it becomes the target, never the
        ' player himself. Errors for a single ped are swallowed.
        If Exists(targetVeh) AndAlso targetVeh.Model.isBike Then
            For Each nearPed As Ped In World.GetPeds(targetVeh.Position, 3.0F)
                Try
                    If Exists(nearPed) AndAlso nearPed.CurrentVehicle = targetVeh AndAlso nearPed <> Player.Character Then
                        targetPed = nearPed
                        Exit For
                    End If
                Catch
                End Try
            Next
        End If

        ' Aborts with no target, when the player is under 3 units above ground, or when the target
        ' is 2 or more units below the player; e.g. player Z 20 and target Z 17.5 gives -2.5, so
        ' no attack.
        If Not Exists(targetPed) OrElse groundDistance < 3.0 OrElse (targetPed.Position.Z - Player.Character.Position.Z <= -2) Then
            Exit Sub
        End If

        endHeliRide()

        ' On a wall the player is unfrozen and jumps backwards off it before the attack, so the
        ' later forces can move him.
        If playerInWall Then
            Player.Character.FreezePosition = False
            performJumpAnim(12, 0.6, Player.Character.Direction * -3.5, False)
        End If

        If Exists(targetPed) Then scarePeds(targetPed)

        webSwingAccVelocity = Vector3.Zero

        ' Defaults are for the close attack: clip, playback speed, the clip fraction at which the
        ' webs appear (0.22) and the one at which the launch starts (0.42).
        Dim targetCharAtt As String = "airAttack0"
        Dim targetCharSpeed As Double = 1.5
        Dim speedUpFactor As Double = 1.0
        Dim webHitLeftPercent As Double = 0.22
        Dim webHitRightPercent As Double = 0.42

        Dim webTargetLeft As Vector3 = targetPed.Position
        Dim webTargetRight As Vector3 = targetPed.Position
        Dim applyForceTime As Double = 0.67

        Dim animFlags As AnimationFlags = 0
        Dim targetRot As Vector3 = Helper.DirectionToRotation(Vector3.Normalize(targetPed.Position - Player.Character.Position))

        ' integFrameStart and integFrameEnd bound the clip range looped during the pull;
        ' integPlayAnimMid and integPlayAnimCamTick stay 0 unless the long-range branch sets them,
        ' and 0 skips the later jump and follow steps.
        Dim integFrameStart As Double = 0.47
        Dim integFrameEnd As Double = 0.77
        ' Half of the attacks also drag the target toward the player; without the pull, the webs
        ' aim along the camera instead of at the ped.
        Dim bPullTarget As Boolean = TRandom.NextDouble <= 0.5
        Dim addHeadingFix As Double = headingFix

        Dim integPlayAnimMid As Double = 0
        Dim integPlayAnimCamTick As Double = 0

        'Check Aim
        Dim bAimedAtPed = Math.Abs(targetRot.X) <= 40
        ' The X of the rotation toward the target within ±40 counts as aimed, so no heading offset
        ' is added; otherwise airAttack2 is used with integFrameEnd 2.0, far above the 0.77
        ' default, which effectively disables the rewind in the pull loop.
        If bAimedAtPed Then
            addHeadingFix = 0

            Dim disToTarget As Double = targetPed.Position.DistanceTo(Player.Character.Position)
            ' Beyond 15 units the long-range clip is used; with bTakePhotoDown its speed falls
            ' with distance as 4.4 - 2.2*(d/38), e.g. d=19 gives 3.3 and d=38 gives 2.2.
            If disToTarget > 15.0 Then
                targetCharAtt = "airAttack1"
                If bTakePhotoDown Then
                    targetCharSpeed = 4.4 - 2.2 * (disToTarget / 38.0)
                Else
                    targetCharSpeed = 1.7
                End If

                ' Long range shows the webs at once and launches at 0.1; after the pull the clip
                ' jumps to 0.62 and the camera follows it up to 0.9.
                webHitLeftPercent = 0.0
                webHitRightPercent = 0.1

                applyForceTime = 0.17
                animFlags = AnimationFlags.Unknown06
                integPlayAnimMid = 0.62
                integPlayAnimCamTick = 0.9
            End If

        Else
            targetCharAtt = "airAttack2"

            animFlags = AnimationFlags.Unknown06

            integFrameEnd = 2.0
        End If

        ' Faces the target, adding headingFix only when the target was not within the aim range.
        changePlayerHeading(Helper.DirectionToHeading(Vector3.Normalize(targetPed.Position - Player.Character.Position)) + addHeadingFix)

        ' Each web end is 1.5 units left or right of the player, moved along the camera direction
        ' by the target distance, so the lines follow the camera rather than the ped.
        If Not bPullTarget Then
            webTargetLeft = Player.Character.GetOffsetPosition(Vector3.RelativeLeft * 1.5) + Game.CurrentCamera.Direction * (targetPed.Position.DistanceTo(Player.Character.Position))
            webTargetRight = Player.Character.GetOffsetPosition(Vector3.RelativeRight * 1.5) + Game.CurrentCamera.Direction * (targetPed.Position.DistanceTo(Player.Character.Position))
        End If

        'Play Animation
        If animFlags <> 0 Then
            ' Unknown06 is added only for the long-range and off-aim clips, the only branches that
            ' set animFlags.
            myNative.securePlayAnim(Nothing, animSetMain, targetCharAtt, 8.0, AnimationFlags.Unknown01 Or animFlags)
        Else
            myNative.securePlayAnim(Nothing, animSetMain, targetCharAtt, 8.0, AnimationFlags.Unknown01)
        End If

        'Play web fling sounds
        getAObject(webSwingModelLeft, sWebObject)
        If Exists(webSwingModelLeft) Then
            webSwingModelLeft.Detach()
            webSwingModelLeft.FreezePosition = True
            webSwingModelLeft.Collision = False
            webSwingModelLeft.Visible = False

            playWebObjectAnim(webSwingModelLeft, 0.2)
        End If
        playWebSound()

        getAObject(webSwingModelRight, sWebObject)
        If Exists(webSwingModelRight) Then
            webSwingModelRight.Detach()
            webSwingModelRight.FreezePosition = True
            webSwingModelRight.Collision = False
            webSwingModelRight.Visible = False

            playWebObjectAnim(webSwingModelRight, 0.2)
        End If
        playWebSound()

        If Exists(targetPed) Then
            ' Targets with health up to 200 scream and, if pulled, go ragdoll for 2000 ms;
            ' healthier targets are never pulled.
            If targetPed.Health <= 200 Then
                [Function].Call("ON_FIRE_SCREAM", targetPed)

                If bPullTarget Then
                    targetPed.PreventRagdoll = False
                    targetPed.ForceRagdoll(2000, True)
                End If
            Else
                bPullTarget = False
            End If
        End If

        'Change Animation Speed
        Wait(10)
        ' The short wait lets the clip start before its speed is changed.
        myNative.setAnimSpeed(Nothing, animSetMain.Name, targetCharAtt, targetCharSpeed)

        'Change Animation Frame
        Do While myNative.isPlayingAnim(Nothing, animSetMain.Name, targetCharAtt, webHitLeftPercent)
            Wait(10)
            camTick(0, True)
            changePlayerHeading(Helper.DirectionToHeading(Vector3.Normalize(targetPed.Position - Player.Character.Position)) + addHeadingFix)
        Loop

        ' At the web frame each web snaps to its hand, turns toward its end point and becomes
        ' visible unless bVideoEditorFix is set.
        If Exists(webSwingModelRight) Then
            webSwingModelRight.Position = Player.Character.GetBonePosition(Bone.RightHand)
            webSwingModelRight.Rotation = Helper.DirectionToRotation(Vector3.Normalize(webTargetRight - webSwingModelRight.Position))
            webSwingModelRight.Visible = Not bVideoEditorFix
        End If

        If Exists(webSwingModelLeft) Then
            webSwingModelLeft.Position = Player.Character.GetBonePosition(Bone.LeftHand)
            webSwingModelLeft.Rotation = Helper.DirectionToRotation(Vector3.Normalize(webTargetLeft - webSwingModelLeft.Position))
            webSwingModelLeft.Visible = Not bVideoEditorFix
        End If

        ' Until the launch fraction the webs are re-placed on the hands every step, since the
        ' hands move with the clip.
        Do While myNative.isPlayingAnim(Nothing, animSetMain.Name, targetCharAtt, webHitRightPercent)
            Wait(10)
            camTick(0, True)
            changePlayerHeading(Helper.DirectionToHeading(Vector3.Normalize(targetPed.Position - Player.Character.Position)) + addHeadingFix)

            If Exists(webSwingModelRight) Then
                webSwingModelRight.Position = Player.Character.GetBonePosition(Bone.RightHand)
                webSwingModelRight.Rotation = Helper.DirectionToRotation(Vector3.Normalize(webTargetRight - webSwingModelRight.Position))
            End If

            If Exists(webSwingModelLeft) Then
                webSwingModelLeft.Position = Player.Character.GetBonePosition(Bone.LeftHand)
                webSwingModelLeft.Rotation = Helper.DirectionToRotation(Vector3.Normalize(webTargetLeft - webSwingModelLeft.Position))
            End If
        Loop

        'Launch Charakter
        Dim launchTime As DateTime = Now


        ' The launch sound comes from a point 10 below and 5 ahead of the player.
        SomeNativeCalls.playSoundFromPos("molotov_woof_near1", Player.Character.Position + Vector3.WorldDown * 10 + Player.Character.Direction * 5, -1)

        Dim tmpCharacterVel As Vector3
        Player.Character.PreventRagdoll = True

        ' dirToTarget is fixed at launch; the aim point and the overshoot test below both use it.
        Dim dirToTarget As Vector3
        If Exists(targetPed) Then
            dirToTarget = Vector3.Normalize(targetPed.Position - Player.Character.Position)
        End If

        ' Pulled targets are ragdolled again, for 5000 ms, to cover the flight.
        If bPullTarget Then
            targetPed.PreventRagdoll = False
            targetPed.ForceRagdoll(5000, True)
        End If

        ' tmpCharacterVel is a running average that halves the old value each step, so one slow
        ' frame alone does not end the flight.
        tmpCharacterVel = Player.Character.Velocity
        Do While True
            Wait(10)

            tmpCharacterVel = (Player.Character.Velocity + tmpCharacterVel) * 0.5
            Dim deltaTime As Double = Now.Subtract(launchTime).TotalMilliseconds
            ' AndAlso binds tighter than OrElse: the flight ends after 1000 ms scaled by the time
            ' scale once the averaged speed is under 3, or after 4000 ms scaled regardless; at
            ' time scale 0.5 these are 500 and 2000 ms.
            If (deltaTime > 1000 * getTimeScale()) AndAlso tmpCharacterVel.Length() < 3 OrElse (deltaTime > 4000 * getTimeScale()) Then
                Exit Do
            End If

            If Exists(targetPed) Then
                camTick(0, True)

                If Exists(webSwingModelRight) Then
                    webSwingModelRight.Position = Player.Character.GetBonePosition(Bone.RightHand)
                    webSwingModelRight.Rotation = Helper.DirectionToRotation(Vector3.Normalize(webTargetRight - webSwingModelRight.Position))
                End If

                If Exists(webSwingModelLeft) Then
                    webSwingModelLeft.Position = Player.Character.GetBonePosition(Bone.LeftHand)
                    webSwingModelLeft.Rotation = Helper.DirectionToRotation(Vector3.Normalize(webTargetLeft - webSwingModelLeft.Position))
                End If
                getGroundDistTick()

                ' The aim point lies 0.4 above the target and 2 beyond it along the launch
                ' direction; the player is pushed at 10 per step only while more than 2 from it
                ' and over 1.5 above ground.
                Dim nextPosTarget As Vector3 = targetPed.Position + Vector3.WorldUp * 0.4 + dirToTarget * 2.0
                If Player.Character.Position.DistanceTo(nextPosTarget) > 2.0 AndAlso groundDistance > 1.5 Then
                    applyForceToPlayer(Vector3.Normalize(nextPosTarget - Player.Character.Position) * 10.0 * speedUpFactor, Vector3.Zero, False)
                Else
                    Exit Do
                End If

                ' Once the point one unit further along dirToTarget is nearer than the aim point,
                ' the player has passed it and the pull stops.
                If (Player.Character.Position.DistanceTo(nextPosTarget) > Player.Character.Position.DistanceTo(nextPosTarget + dirToTarget)) Then
                    Exit Do
                End If

                ' Rewinds the clip to integFrameStart each time it passes integFrameEnd, so the
                ' flight pose loops for as long as the pull lasts.
                If Player.Character.Animation.GetCurrentAnimationTime(animSetMain, targetCharAtt) > integFrameEnd Then
                    myNative.setAnimPercent(Nothing, animSetMain.Name, targetCharAtt, integFrameStart)
                End If

                ' A pulled target is pushed toward the player with 5 times getAttackPhysicsForce
                ' each step.
                If bPullTarget Then
                    targetPed.ApplyForce(Vector3.Normalize(Player.Character.Position - targetPed.Position) * 5.0 * getAttackPhysicsForce(targetPed))
                End If
            Else
                Exit Do
            End If
        Loop

        'Remove & Detach Web Model
        If Exists(webSwingModelLeft) Then
            webSwingModelLeft.FreezePosition = False
            webSwingModelLeft.Collision = False
            webSwingModelLeft.Detach()
            webSwingModelLeft.Visible = False
        End If
        If Exists(webSwingModelRight) Then
            webSwingModelRight.FreezePosition = False
            webSwingModelRight.Collision = False
            webSwingModelRight.Detach()
            webSwingModelRight.Visible = False
        End If

        ' The player keeps 80% of his velocity after the pull.
        changePlayerVelocity(getPlayerVelocity() * 0.8)
        If integPlayAnimMid > 0 Then myNative.setAnimPercent(Nothing, animSetMain.Name, targetCharAtt, integPlayAnimMid)

        ' The hit lands only within 2.5 units of the target; with a vehicle, the first other rider
        ' found within 3 units is also stripped of tasks and put into a being-shot reaction for
        ' 5000 ms.
        If Exists(targetPed) AndAlso Player.Character.Position.DistanceTo(targetPed.Position) < 2.5 Then
            hitPed(targetPed, Player.Character.Direction * 5, 400, "head_front")
            If Exists(targetVeh) Then
                For Each tmpPed As Ped In World.GetPeds(targetVeh.Position, 3.0F)
                    Try
                        If Exists(tmpPed) AndAlso tmpPed.CurrentVehicle = targetVeh AndAlso tmpPed <> Player.Character Then
                            tmpPed.Task.ClearAllImmediately()
                            tmpPed.PreventRagdoll = False
                            tmpPed.Euphoria.BeingShot.Start(5000)
                            Exit For
                        End If
                    Catch
                    End Try
                Next
            End If
        End If

        'Follow Animation of Character
        If integPlayAnimCamTick > 0 Then
            launchTime = Now
            Do While myNative.isPlayingAnim(Nothing, animSetMain.Name, targetCharAtt, integPlayAnimCamTick)
                Wait(10)
                camTick(0, False)
                Dim lastingTime As Double = Now.Subtract(launchTime).TotalMilliseconds
                If lastingTime > 2000 * getTimeScale() Then Exit Do
            Loop
        End If

        ' Stamps the combat time and returns the style to normal.
        timeInCombat = Now
        combatStyle = TCombatStyle.normal

    End Sub

    ''' <summary>
    ''' xRot above -10 picks the mid clip at speed 2.0, else the low clip at 1.0; the spot is
    ''' targetGround, replaced by the vehicle position when targetVeh exists.
    ''' </summary>
    Private Sub jumpToSpot(xRot As Double)
        Dim targetCharAtt As String
        Dim webHitRightPercent As Double
        Dim dimension As Double
        Dim searchForCarFrame As Double
        Dim targetCharSpeed As Double
        Dim applyForceSpeed, applyForceTime As Double
        Dim applyForceDistance As Double

        Dim webTargetRight As Vector3

        bDrawTarget = False

        If Exists(targetVeh) Then
            targetGround = targetVeh.Position
            hideAirObject()
        End If
        ' With no target ground set, nothing happens; the fields changed above stay changed.
        If targetGround = Nothing Then Exit Sub

        bSprintJumpInProcess = False
        endHeliRide()

        webSwingAccVelocity = Vector3.Zero
        Player.Character.FreezePosition = False
        ' From a wall the player leaves wall state, counts as airborne and jumps off backward;
        ' from the ground without a vehicle a plain jump comes first.
        If playerInWall Then
            playerInWall = False
            tmpIsInAir = True
            performJumpAnim(12, 0.6, Player.Character.Direction * -3.5, False)
        End If

        If Not tmpIsInAir AndAlso Not Exists(targetVeh) Then performJumpAnim(10.0, 0.45, Vector3.Zero, False)

        webSwingAccVelocity = Vector3.Zero
        targetCharAtt = "jumpToSpotLow"
        webHitRightPercent = 0.16
        searchForCarFrame = 0.27
        applyForceTime = 0.69
        targetCharSpeed = 1.0
        applyForceSpeed = 0.8
        applyForceDistance = 20

        webTargetRight = targetGround
        If xRot > -10 Then
            targetCharAtt = "jumpToSpotMid"
            webHitRightPercent = 0.16
            searchForCarFrame = 0.3
            applyForceTime = 0.99
            targetCharSpeed = 2.0
        End If

        ' The pull stops within 20 units of the spot, or within 80% of the current distance if
        ' that is less; e.g. 15 units away gives 12. With a vehicle it is later set to 2.
        If applyForceDistance > webTargetRight.DistanceTo(Player.Character.Position) * 0.8 Then
            applyForceDistance = webTargetRight.DistanceTo(Player.Character.Position) * 0.8
        End If

        'Start Animation
        myNative.securePlayAnim(Nothing, animSetMain, targetCharAtt, 8.0, AnimationFlags.Unknown01 Or AnimationFlags.Unknown06)
        Wait(10)

        myNative.setAnimSpeed(Nothing, animSetMain.Name, targetCharAtt, targetCharSpeed)

        ' Until the web frame the player turns toward the spot, which follows a moving vehicle.
        Do While myNative.isPlayingAnim(Nothing, animSetMain.Name, targetCharAtt, webHitRightPercent)
            Wait(10)
            camTick(0, True)

            If Exists(targetVeh) Then
                webTargetRight = targetVeh.Position
            End If
            changePlayerHeading(Helper.DirectionToHeading(Vector3.Normalize(webTargetRight - Player.Character.Position)))
        Loop

        ' The single web is fetched only after the web frame, hidden until the next loop shows it.
        getAObject(webSwingModelRight, sWebObject)
        If Exists(webSwingModelRight) Then
            webSwingModelRight.Detach()
            webSwingModelRight.FreezePosition = True
            webSwingModelRight.Collision = False
            webSwingModelRight.Visible = False
            playWebObjectAnim(webSwingModelRight, 0.2)
        End If
        playWebSound()

        ' Until searchForCarFrame the web is held at the right hand, aimed at the spot.
        Do While myNative.isPlayingAnim(Nothing, animSetMain.Name, targetCharAtt, searchForCarFrame)
            Wait(10)
            camTick(0, True)

            If Exists(targetVeh) Then
                webTargetRight = targetVeh.Position
            End If
            changePlayerHeading(Helper.DirectionToHeading(Vector3.Normalize(webTargetRight - Player.Character.Position)))

            If Exists(webSwingModelRight) Then
                webSwingModelRight.Position = Player.Character.GetBonePosition(Bone.RightHand)
                webSwingModelRight.Rotation = Helper.DirectionToRotation(Vector3.Normalize(webTargetRight - webSwingModelRight.Position))
                webSwingModelRight.Visible = Not bVideoEditorFix
            End If
        Loop

        Dim launchTime As DateTime = Now
        ' A vehicle aim point is offset by 85% of the model height; if the dimensions cannot be
        ' read, dimension stays 0 and the centre is used.
        If Exists(targetVeh) Then
            applyForceDistance = 2.0
            Try
                dimension = targetVeh.Model.GetDimensions().Z * 0.85
            Catch
            End Try
            Player.Character.PreventRagdoll = True
        End If

        'Follow Character
        Dim isHeli As Boolean = False
        Try
            If Exists(targetVeh) AndAlso targetVeh.Model.isHelicopter Then isHeli = True
        Catch
        End Try

        ' Besides reaching the radius, the pull also ends on overshoot or on touching the vehicle.
        ' It ends too after 3000 ms, scaled by time scale, once slower than 10 or under 2 from the
        ' ground.
        ' The launch direction: the player has overshot once the point beyond the target along it
        ' is nearer than the target.
        Dim tmpTargetDir As Vector3 = Vector3.Normalize(webTargetRight - Player.Character.Position)
        ' Each step pushes the player toward the spot at 10 * 0.8 = 8 and recomputes the vehicle
        ' aim point, below the centre for a helicopter and above it otherwise.
        Do While Player.Character.Position.DistanceTo(webTargetRight) > applyForceDistance
            Wait(10)
            camTick(0, True)

            If Exists(targetVeh) Then
                If isHeli Then
                    webTargetRight = targetVeh.Position + Vector3.WorldDown * dimension
                Else
                    webTargetRight = targetVeh.Position + Vector3.WorldUp * dimension
                End If

            End If

            changePlayerHeading(Helper.DirectionToHeading(Vector3.Normalize(webTargetRight - Player.Character.Position)))

            applyForceToPlayer(Vector3.Normalize(webTargetRight - Player.Character.Position) * 10.0 * applyForceSpeed, Vector3.Zero, False)
            getGroundDistTick()

            If Player.Character.Position.DistanceTo(webTargetRight) > Player.Character.Position.DistanceTo(webTargetRight + tmpTargetDir) Then
                Exit Do
            End If
            Dim deltaTime As Double = Now.Subtract(launchTime).TotalMilliseconds
            If deltaTime > 3000 * getTimeScale() AndAlso (getPlayerVelocity().Length() < 10.0 OrElse groundDistance < 2.0) Then
                Exit Do
            End If

            ' webSwingAccVelocity carries twice the current velocity while the pull lasts.
            webSwingAccVelocity = Player.Character.Velocity * 2
            If Exists(targetVeh) Then
                ' Contact records the vehicle in isTouchingVehicle and touchedVehicle for other
                ' code and ends the pull.
                If isPlayerTouchingVeh(targetVeh) Then
                    isTouchingVehicle = True
                    touchedVehicle = targetVeh
                    Exit Do
                Else
                    Player.Character.PreventRagdoll = True
                End If
            End If
        Loop

        'Set Player Velocity
        If Exists(targetVeh) Then
            ' With a vehicle the player takes its heading and speed, so he lands moving with it.
            changePlayerHeading(targetVeh.Heading)
            changePlayerVelocity(Player.Character.Direction * targetVeh.Speed)

            ' On a bike the touch state is cleared, every rider found within 3 units is knocked
            ' off with a being-shot reaction and a hit, and the bike is pushed away from the
            ' player.
            If targetVeh.Model.isBike Then
                isTouchingVehicle = False
                touchedVehicle = Nothing

                For Each tmpPed As Ped In World.GetPeds(targetVeh.Position, 3.0F)
                    Try
                        If Exists(tmpPed) AndAlso tmpPed.CurrentVehicle = targetVeh Then
                            tmpPed.Task.ClearAllImmediately()
                            tmpPed.PreventRagdoll = False
                            tmpPed.Euphoria.BeingShot.Start(5000)
                            hitPed(tmpPed, Vector3.Normalize(tmpPed.Position - Player.Character.Position) * 5.0, 200, "")
                        End If
                    Catch
                    End Try
                Next
                targetVeh.ApplyForce(Vector3.Normalize(targetVeh.Position - Player.Character.Position) * 5.0, Vector3.WorldNorth + Vector3.WorldEast)

            ElseIf isHeli AndAlso targetVeh.Position.Z - Player.Character.Position.Z > 1.0 AndAlso Player.Character.Position.DistanceTo(targetVeh.Position) < 50.0 Then
                helicopterHangOn = targetVeh
                helicopterHangOnStartup = True

                Exit Sub

            End If

        End If

        If Exists(webSwingModelRight) Then
            webSwingModelRight.FreezePosition = False
            webSwingModelRight.Visible = False
        End If

        'Play Landing Animation while still jumping up
        myNative.setAnimSpeed(Nothing, animSetMain.Name, targetCharAtt, 1.5)
        Do While myNative.isPlayingAnim(Nothing, animSetMain.Name, targetCharAtt, applyForceTime) AndAlso groundDistance > 2.0
            Wait(10)
            camTick(0, True)
            getGroundDistTick()

            If Exists(targetVeh) Then
                webTargetRight = targetVeh.Position
            End If
            Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(webTargetRight - Player.Character.Position))
        Loop

        ' Still high means a short fall is pending, so only its timestamp is set; otherwise the
        ' land clip plays.
        If groundDistance > 2.0 Then
            timeKeepSmallFallAnim = Now
        Else
            Player.Character.Animation.Play(animSetMain, "land", 8, AnimationFlags.Unknown01)
        End If

        ' Without a vehicle the player keeps 70% of his velocity.
        If Not Exists(targetVeh) Then
            Player.Character.Velocity *= 0.7
        End If

        timeInCombat = Now
        combatStyle = TCombatStyle.normal
    End Sub

    ''' <summary>
    ''' Hides the player, holds punch1 still at 27.5% for 250 ms and, if the right hand is within
    ''' 2.2 of the point one unit to his right, sets headingFix to 30, which airAttack adds when a
    ''' target is outside the aim range.
    ''' </summary>
    Private Sub setHeadingFix()
        headingFix = 0

        If bUseHeadingFix Then

            Player.Character.Visible = False
            myNative.securePlayAnim(Nothing, animSetMain, "punch1", 8.0, 0)
            myNative.setAnimSpeed(Nothing, animSetMain.Name, "punch1", 0.0)
            myNative.setAnimPercent(Nothing, animSetMain.Name, "punch1", 0.275)
            Wait(250)

            Dim tmpDistance1 = Player.Character.GetBonePosition(Bone.RightHand).DistanceTo(Player.Character.GetOffsetPosition(Vector3.RelativeRight))
            If tmpDistance1 < 2.2 Then
                headingFix = 30.0
            End If

            ' An empty clip name ends the held pose before the player is shown again.
            Player.Character.Animation.Play(animSetMain, "", 8, AnimationFlags.Unknown01)
            Wait(200)
            Player.Character.Visible = True
        End If

    End Sub
End Class
