' Runs the player's melee attack and the vehicle damage it causes. punchAttackTick picks a punch
' or kick animation from a combo counter, chooses a target ped, moves or leaps the player toward
' it, then plays the animation in three timed loops, striking peds and vehicles in front during
' the hit window. hitVehicle is called on every tick of that window. Calls share state through
' comboCounter, timeSinceLastPunch/timeSinceLastKick, lastPedAttacked with its clear flag and
' timestamp, and the punchAttackDown/kickAttackDown latches. The method blocks with Wait, so one
' call spans many game frames before it returns.
Imports GTA
Imports System.Windows.Forms

Partial Public Class Spiderman
    Inherits Script

    ''' <summary>
    ''' Performs one punch or kick from start to finish. forceAttackPed skips the state guard and
    ''' the key latch and aims at that ped, and the two flags trigger an attack without a key. When
    ''' both punch and kick are requested, punch wins, because the kick settings sit in the Else
    ''' branch.
    ''' </summary>
    Private Sub punchAttackTick(Optional forceAttackPed As Ped = Nothing, Optional bPunchAttack As Boolean = False, Optional bKickAttack As Boolean = False)
        ' Without a forced target, no attack starts during a web swing, while in a wall, or during
        ' the landing animation.
        If Not Exists(forceAttackPed) Then
            If bWebSwingInProcess OrElse playerInWall OrElse bPlayLandAnim Then Exit Sub
        End If


        Dim bPunch, bKick As Boolean
        Dim animPlaySpeedBonus As Double
        Dim pedsInReach As List(Of Ped)
        Dim animToPlay, attackAnimName As String
        Dim animHitEnd, animComboTime As Double
        Dim attackedPed As Ped
        Dim animHitStart As Double
        Dim damage As Short
        Dim animPlaySpeed, zVelOnHit, animEndTime As Double
        Dim offsetVel As Vector3
        Dim attackHeading As Double
        Dim headingPrePunch As Double
        Dim playerDirection As Vector3
        Dim timeout As Date
        Dim bKickPressed, bPunchPressed As Boolean
        Dim bOK As Boolean
        Dim leapForce As Double
        Dim peds() As Ped
        Dim leapPos, targetSpot, vNPC As Vector3

        ' A key or a pad button each count as a press.
        bKickPressed = (Game.isKeyPressed(hkKickAttack) OrElse myControl.isButtonDown(xhkKickAttack, 0))
        bPunchPressed = (Game.isKeyPressed(hkPunchAttack) OrElse myControl.isButtonDown(xhkPunchAttack, 0))

        If Player.Character.Animation.isPlaying(animSetMain, "jump1_launch0") OrElse Player.Character.Animation.isPlaying(animSetMain, "jump1_launch") Then
            'dont continue
            Exit Sub
        End If

        'banji bike

        bOK = Exists(targetVeh) AndAlso targetVeh.Model.isBike

        'Select ped

        If bOK Then
            ' If targetVeh is a bike, the first ped other than the player riding it within 3 units
            ' becomes targetPed. The method then returns without attacking. A ped that throws
            ' while being checked is skipped.
            bOK = False
            peds = World.GetPeds(targetVeh.Position, 3)

            For i As Integer = 0 To peds.Length - 1

                Try
                    If Exists(peds(i)) AndAlso peds(i).CurrentVehicle = targetVeh AndAlso peds(i) <> Player.Character Then
                        bOK = True
                        targetPed = peds(i)
                        Exit For
                    End If
                Catch

                End Try

            Next

            If bOK Then Exit Sub
        End If

        ' Latch: a held key fires only once. The latch clears in the animation loops below once
        ' the key is released. Forced attacks bypass it.
        If Not Exists(forceAttackPed) Then
            If bKickPressed Then
                If kickAttackDown Then Exit Sub
                kickAttackDown = True
            End If
            If bPunchPressed Then
                If punchAttackDown Then Exit Sub
                punchAttackDown = True
            End If
        End If

        bKick = bKickPressed OrElse bKickAttack
        bPunch = bPunchPressed OrElse bPunchAttack

        animPlaySpeedBonus = 0

        If Not (bKick OrElse bPunch) Then Exit Sub

        'Clear last ped
        If bClearLastPedAttacked Then
            ' A remembered target is dropped once its Health is below 0, or 2000 ms times
            ' getTimeScale() after the previous attack ended. Until then each new attack locks
            ' onto it.
            If Exists(lastPedAttacked) AndAlso (lastPedAttacked.Health < 0 OrElse Now.Subtract(timeClearLastPedAttacked).TotalMilliseconds > 2000 * getTimeScale()) Then
                bClearLastPedAttacked = False
                lastPedAttacked = Nothing
            End If
        End If

        If bKickAttack Then
            animPlaySpeedBonus = 0.4
        ElseIf bPunchAttack Then
            animPlaySpeedBonus = 0.7
        End If

        timeInCombat = Now
        combatStyle = TCombatStyle.fight

        bDrawTarget = False


        ' These defaults are the punch1 settings, because the punch Case Else only sets the name.
        ' They give speed 2.2, a hit window from 0.22 to 0.275, damage 25, and a knockback of
        ' length 2 toward front-left.
        animPlaySpeed = 2.2
        attackHeading = Player.Character.Heading
        animHitStart = 0.22

        animHitEnd = 0.275
        animEndTime = 0.82
        offsetVel = Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeLeft + Vector3.RelativeFront * 3) - Player.Character.Position) * 2


        zVelOnHit = 4

        attackAnimName = "head_left"

        damage = 25
        animComboTime = 0.4

        ' Worked sequence with presses under 1500 ms apart: 0 (basic), 1, 2, 3 (Case Else, basic
        ' again). On the next press 3 is reset to 0 and then incremented to 1, so the chain
        ' repeats 1, 2, basic.
        If comboCounter >= 3 Then Me.comboCounter = 0

        'check combo
        If bPunch AndAlso Now.Subtract(timeSinceLastPunch).TotalMilliseconds < 1500 * getTimeScale() Then
            comboCounter += 1
        ElseIf bKick AndAlso Now.Subtract(timeSinceLastKick).TotalMilliseconds < 1500 * getTimeScale() Then
            comboCounter += 1
        Else
            Me.comboCounter = 0
        End If

        If bPunch Then

            ' A forced punch always uses the punch3 finisher settings.
            If Exists(forceAttackPed) Then
                animPlaySpeed = 1
                punchAnimName = "punch3"
                animHitStart = 0.3
                animHitEnd = 0.33
                offsetVel = Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeTop * 3 + Vector3.RelativeFront * 5) - Player.Character.Position) * 3
                zVelOnHit = 6
                attackAnimName = "head_front"
                animEndTime = 0.9
                damage = 100
                animComboTime = 0.66
            Else
                ' Combo steps: 1 is punch2 (damage 50, knockback to front-right), 2 is punch3
                ' (damage 100, upward knockback of length 3), and anything else is punch1.
                Select Case comboCounter
                    Case 1
                        animPlaySpeed = 1
                        punchAnimName = "punch2"
                        animHitStart = 0.24
                        animHitEnd = 0.3
                        attackAnimName = "head_right"
                        offsetVel = Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeRight + Vector3.RelativeFront * 3) - Player.Character.Position) * 2
                        animEndTime = 0.9
                        damage = 50
                        animComboTime = 0.43
                    Case 2
                        animPlaySpeed = 1
                        punchAnimName = "punch3"
                        animHitStart = 0.3
                        animHitEnd = 0.33
                        offsetVel = Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeTop * 3 + Vector3.RelativeFront * 5) - Player.Character.Position) * 3
                        zVelOnHit = 6
                        attackAnimName = "head_front"
                        animEndTime = 0.9
                        damage = 100
                        animComboTime = 0.66
                    Case Else
                        'Default = 0

                        punchAnimName = "punch1"
                End Select
            End If

            animToPlay = punchAnimName

        Else 'bKick 
            If Exists(forceAttackPed) Then
                ' A forced kick picks kick2 or the ground backflip with equal odds.
                If TRandom.NextDouble < 0.5 Then
                    animPlaySpeed = 1.5
                    kickAnimName = "kick2"
                    animHitStart = 0.56
                    animHitEnd = 0.73
                    offsetVel = Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeTop * 3 + Vector3.RelativeFront * 5) - Player.Character.Position) * 3
                    zVelOnHit = 6
                    attackAnimName = "head_right"
                    animEndTime = 0.99
                    damage = 40
                    animComboTime = 0.79
                Else
                    'backFlipGround
                    kickAnimName = "backFlipGround"
                    animPlaySpeed = 1.45
                    animHitStart = 0.25
                    animHitEnd = 0.32
                    offsetVel = Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeTop + Vector3.RelativeFront * 3) - Player.Character.Position) * 3
                    zVelOnHit = 10
                    attackAnimName = "head_front"
                    animEndTime = 0.99
                    damage = 200
                    animComboTime = 0.67

                End If
            Else

                ' Kick steps: 1 is kick2 (damage 40), 2 is the backflip (damage 200, zVelOnHit
                ' 10), and anything else is kick1 (speed 1.3, damage 40).
                Select Case comboCounter
                    Case 1
                        animPlaySpeed = 1.5
                        kickAnimName = "kick2"
                        animHitStart = 0.56
                        animHitEnd = 0.73
                        offsetVel = Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeTop * 3 + Vector3.RelativeFront * 5) - Player.Character.Position) * 3
                        zVelOnHit = 6
                        attackAnimName = "head_right"
                        animEndTime = 0.99
                        damage = 40
                        animComboTime = 0.79
                    Case 2
                        'backFlipGround
                        kickAnimName = "backFlipGround"
                        animPlaySpeed = 1.45
                        animHitStart = 0.25
                        animHitEnd = 0.32
                        offsetVel = Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeTop + Vector3.RelativeFront * 3) - Player.Character.Position) * 3
                        zVelOnHit = 10
                        attackAnimName = "head_front"
                        animEndTime = 0.99
                        damage = 200
                        animComboTime = 0.67
                    Case Else
                        'Default = 0
                        animPlaySpeed = 1.3

                        kickAnimName = "kick1"
                        animHitStart = 0.46
                        animHitEnd = 0.52
                        offsetVel = Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeLeft + Vector3.RelativeFront * 3) - Player.Character.Position) * 2
                        zVelOnHit = 4
                        attackAnimName = "head_left"
                        animEndTime = 0.99
                        damage = 40
                        animComboTime = 0.8

                End Select
            End If


            animToPlay = kickAnimName
        End If

        ' animPlaySpeed is the value passed to setAnimSpeed, so the optional attack flags speed up
        ' the animation by 0.4 (kick) or 0.7 (punch).
        animPlaySpeed += animPlaySpeedBonus

        ' Random offset between -10 and 10. For example, punch3's 100 can land on either side of
        ' the 100 threshold that hitVehicle uses to break doors.
        damage += TRandom.Next(-10, 10)

        ' Candidates are on-foot peds within 10 units, other than the player, with Health of 0 or
        ' more.
        pedsInReach = New List(Of Ped)

        Dim peds1() As Ped = World.GetPeds(Player.Character.Position, 10)

        For i As Integer = 0 To peds1.Length - 1

            attackedPed = peds1(i)

            Try
                If Exists(attackedPed) AndAlso attackedPed <> Player.Character AndAlso Not Exists(attackedPed.CurrentVehicle) AndAlso attackedPed.Health >= 0 Then
                    pedsInReach.Add(attackedPed)
                End If
            Catch
            End Try
        Next i

        'Select target to attack
        Dim targetAttackPed As Ped, dist As Double
        Dim pedOffset As Vector3

        targetAttackPed = Nothing
        ' 100 acts as a "no target yet" distance that any real ped within reach beats.
        dist = 100
        pedOffset = Vector3.Zero

        ' When headingFix is positive, the hit probe used in the hit window moves 0.7 units to the
        ' right.
        If headingFix > 0 Then
            pedOffset = Vector3.RelativeRight * 0.7
        End If

        If Exists(targetAttackPed) AndAlso Not targetAttackPed.isRagdoll Then
            targetAttackPed.PreventRagdoll = True
        End If

        ' targetPed is kept from ragdolling for the whole attack. The flag is reset after the
        ' recovery loop.
        If Exists(targetPed) AndAlso Not targetPed.isRagdoll Then
            targetPed.PreventRagdoll = True
        End If

        ' Target priority: lastPedAttacked, then forceAttackPed, then targetPed, then, only when
        ' there is no targetVeh, the candidate nearest the point one camera-direction step ahead
        ' of the player.
        If Not Exists(lastPedAttacked) Then
            If Not Exists(forceAttackPed) Then
                If Exists(targetPed) Then
                    targetAttackPed = targetPed
                    dist = targetPed.Position.DistanceTo(Player.Character.Position)
                ElseIf Not Exists(targetVeh) Then
                    For Each vped As Ped In pedsInReach
                        Try
                            If Exists(vped) AndAlso vped.Position.DistanceTo(Player.Character.Position + Game.CurrentCamera.Direction) < dist Then
                                ' Accepts only peds closer to that camera point than to the player
                                ' itself, which means peds on the camera-facing side of the
                                ' player.
                                If vped.Position.DistanceTo(Player.Character.Position) > vped.Position.DistanceTo(Player.Character.Position + Game.CurrentCamera.Direction) Then
                                    dist = vped.Position.DistanceTo(Player.Character.Position + Game.CurrentCamera.Direction)
                                    targetAttackPed = vped
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If
            Else
                ' dist 2 puts the forced target inside the 3-unit close range. Adding it to
                ' pedsInReach keeps the candidate list complete.
                targetAttackPed = forceAttackPed
                dist = 2
                If Not pedsInReach.Contains(forceAttackPed) Then
                    pedsInReach.Add(forceAttackPed)
                End If

            End If
        Else
            ' A remembered ped takes precedence even over forceAttackPed.
            targetAttackPed = lastPedAttacked
            dist = lastPedAttacked.Position.DistanceTo(Player.Character.Position)
        End If

        ' Within 3 units, 35% of the target's velocity is added to the knockback and the attack
        ' faces the target.
        If Exists(targetAttackPed) AndAlso dist < 3 Then
            offsetVel += (targetAttackPed.Velocity * 0.35)
            attackHeading = Helper.DirectionToHeading(Vector3.Normalize(targetAttackPed.Position - Player.Character.Position))
        End If

        ' For the headingFix branch this keeps the direction from before the turn. The other
        ' branch refreshes it after turning.
        playerDirection = Player.Character.Direction

        'has target ped?

        If (Not Exists(targetAttackPed) OrElse dist >= 3) AndAlso animToPlay = "punch1" Then
            ' For punch1 with no close target, the player turns by headingFix for the swing.
            ' headingPrePunch holds the prior heading that is restored at the end.
            headingPrePunch = Player.Character.Heading
            Player.Character.Heading = attackHeading + headingFix
        Else
            Player.Character.Heading = attackHeading
            headingPrePunch = Player.Character.Heading
            playerDirection = Player.Character.Direction
        End If

        ' Leap branch. A target between 3 and 7 units away, with no targetVeh, is frozen, and the
        ' player jumps to a point 30% of the way plus 1 up. For example, at dist 5 that point is
        ' 1.5 units along; leapForce is capped at 5. Each wait phase gives up after 1000 ms multiplied
        ' by getTimeScale().
        If Not Exists(targetAttackPed) OrElse dist > 3 Then
            If Not Exists(targetVeh) AndAlso Exists(targetAttackPed) AndAlso dist < 7 Then
                vNPC = Vector3.Normalize(targetAttackPed.Position - Player.Character.Position)
                leapPos = Player.Character.Position + vNPC * dist * 0.3 + Vector3.WorldUp
                targetSpot = targetAttackPed.Position
                leapForce = dist
                If leapForce > 5 Then leapForce = 5
                ' The target is frozen so the leap lands where it stood.
                targetAttackPed.PreventRagdoll = True
                targetAttackPed.Velocity = Vector3.Zero
                Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(targetAttackPed.Position - Player.Character.Position))
                Player.Character.Velocity = Vector3.Zero
                performJumpAnim(leapForce, 0.2, Vector3.Normalize(leapPos - Player.Character.Position) * dist * 2, True)

                timeout = Now
                ' The first phase ends within 2 units of the leap point. takePhotoTick keeps
                ' running every 10 ms while waiting.
                While Player.Character.Position.DistanceTo(leapPos) > 2 AndAlso Now.Subtract(timeout).TotalMilliseconds < 1000 * getTimeScale()
                    Wait(10)
                    takePhotoTick(True)
                End While

                ' If the target stayed within 2 units of its original spot, aim at where it is
                ' now. Otherwise keep the original spot.
                If targetAttackPed.Position.DistanceTo(targetSpot) < 2 Then targetSpot = targetAttackPed.Position
                ' Speed scales with distance. For example, dist 5 gives a velocity of length 25.
                changePlayerVelocity(Vector3.Normalize(targetSpot - Player.Character.Position) * dist * 5)

                timeout = Now
                While Player.Character.Position.DistanceTo(targetSpot) > 3 AndAlso Now.Subtract(timeout).TotalMilliseconds < 1000 * getTimeScale()
                    Wait(10)
                    takePhotoTick(True)
                End While
            Else
                ' No target, a target at 7 or more, or a targetVeh present: push forward by
                ' zVelOnHit along playerDirection, for example 4 for punch1.
                changePlayerVelocity(getPlayerVelocity() + playerDirection * zVelOnHit)
            End If
        Else
            ' Reached for targets within 3 units, dist exactly 3 included. Adds a pull toward the
            ' target of length dist times 4, for example 8 at 2 units.
            changePlayerVelocity(getPlayerVelocity() + Vector3.Normalize(targetAttackPed.Position - Player.Character.Position) * dist * 4)
        End If


        ' Phases follow animation time. Before animHitStart is wind-up, up to animHitEnd is
        ' the hit window, and after that is recovery. setAnimSpeed is reapplied every tick.
        myNative.securePlayAnim(Nothing, animSetMain, animToPlay, 8, AnimationFlags.Unknown01)

        ' The speed is set right after starting and again on every tick of the loops below.
        myNative.setAnimSpeed(Nothing, animSetMain.Name, animToPlay, animPlaySpeed)

        Wait(10)


        ' Wind-up loop. It also ends early if the animation stops playing.
        While Player.Character.Animation.isPlaying(animSetMain, animToPlay) AndAlso Player.Character.Animation.GetCurrentAnimationTime(animSetMain, animToPlay) < animHitStart

            Wait(10)

            myNative.setAnimSpeed(Nothing, animSetMain.Name, animToPlay, animPlaySpeed)

            ' Each latch only clears here, never sets, so it falls once the key is released.
            If punchAttackDown Then punchAttackDown = (Game.isKeyPressed(hkPunchAttack) OrElse myControl.isButtonDown(xhkPunchAttack, 0))
            If kickAttackDown Then kickAttackDown = (Game.isKeyPressed(hkKickAttack) OrElse myControl.isButtonDown(xhkKickAttack, 0))

            takePhotoTick(True)

        End While

        ' The sound is placed 10 units below and 5 ahead of the player.
        SomeNativeCalls.playSoundFromPos("molotov_woof_near1", Player.Character.Position + (Vector3.WorldDown * 10) + (playerDirection * 5), -1)

        ' Vehicles are gathered once before the hit window and passed to hitVehicle, so it skips
        ' its own search.
        Dim vehiclesInRadius As New List(Of Vehicle)
        For Each veh As Vehicle In World.GetVehicles(Player.Character.Position, 10)
            Try
                If Exists(veh) Then vehiclesInRadius.Add(veh)
            Catch
            End Try
        Next

        ' Hit window. It strikes every tick until the animation time reaches animHitEnd or the
        ' animation stops.
        While Player.Character.Animation.isPlaying(animSetMain, animToPlay) AndAlso Player.Character.Animation.GetCurrentAnimationTime(animSetMain, animToPlay) < animHitEnd

            Wait(10)

            myNative.setAnimSpeed(Nothing, animSetMain.Name, animToPlay, animPlaySpeed)

            If Exists(forceAttackPed) Then

                ' The forced target is hit with a fixed 200 each tick it stays within 2 units of
                ' the point 0.5 ahead. The rolled damage is not used, and the ped is not removed,
                ' so it can be hit on several ticks.
                If forceAttackPed.Position.DistanceTo(Player.Character.GetOffsetPosition(Vector3.RelativeFront * 0.5)) < 2 Then
                    'correct velocity
                    changePlayerVelocity(getPlayerVelocity() + (Vector3.Normalize(forceAttackPed.Position - Player.Character.Position) * forceAttackPed.Position.DistanceTo(Player.Character.Position) * 1.2))
                    hitPed(forceAttackPed, offsetVel, 200, attackAnimName)
                End If

            Else

                ' Walks backwards because of RemoveAt. Removing a ped once it is hit limits each
                ' candidate to one hit per attack. The probe is a 1-unit radius around the point
                ' one unit ahead, plus pedOffset.
                For i As Short = pedsInReach.Count - 1 To 0 Step -1
                    Try
                        If pedsInReach(i).Position.DistanceTo(Player.Character.GetOffsetPosition(Vector3.RelativeFront + pedOffset)) < 1 Then

                            changePlayerVelocity(getPlayerVelocity() + (Vector3.Normalize(pedsInReach(i).Position - Player.Character.Position) * pedsInReach(i).Position.DistanceTo(Player.Character.Position)))
                            hitPed(pedsInReach(i), offsetVel, damage, attackAnimName)
                            ' Remembering the ped with the clear flag off makes the next attack
                            ' lock onto it. The flag and timer are set again after the recovery
                            ' loop.
                            lastPedAttacked = pedsInReach(i)
                            bClearLastPedAttacked = False
                            pedsInReach.RemoveAt(i)
                        End If
                    Catch
                    End Try
                Next
            End If


            'apply physics
            hitVehicle(damage, vehiclesInRadius)

            If punchAttackDown Then punchAttackDown = (Game.isKeyPressed(hkPunchAttack) OrElse myControl.isButtonDown(xhkPunchAttack, 0))
            If kickAttackDown Then kickAttackDown = (Game.isKeyPressed(hkKickAttack) OrElse myControl.isButtonDown(xhkKickAttack, 0))

            takePhotoTick(True)

        End While

        ' Recovery loop. It exits at animEndTime, when the animation stops, or on an early combo
        ' press.
        While Player.Character.Animation.isPlaying(animSetMain, animToPlay)

            Wait(10)

            myNative.setAnimSpeed(Nothing, animSetMain.Name, animToPlay, animPlaySpeed)

            ' Raw key states are used here, so a key still held from the start also ends the
            ' animation once past animComboTime.
            bPunchPressed = (Game.isKeyPressed(hkPunchAttack) OrElse myControl.isButtonDown(xhkPunchAttack, 0))
            bKickPressed = (Game.isKeyPressed(hkKickAttack) OrElse myControl.isButtonDown(xhkKickAttack, 0))

            ' animEndTime is the normal end time. A new press after animComboTime cuts the
            ' animation short, which is what lets a combo chain.
            If Player.Character.Animation.GetCurrentAnimationTime(animSetMain, animToPlay) > animEndTime OrElse (Player.Character.Animation.GetCurrentAnimationTime(animSetMain, animToPlay) > animComboTime AndAlso (bPunchPressed OrElse bKickPressed)) Then
                Exit While
            End If

            If punchAttackDown Then punchAttackDown = bPunchPressed
            If kickAttackDown Then kickAttackDown = bKickPressed

            takePhotoTick(True)

        End While

        'Set a flag to clear last ped attacked
        If Exists(lastPedAttacked) AndAlso Not bClearLastPedAttacked Then
            ' The 2000 ms release timer starts only if it is not already running.
            bClearLastPedAttacked = True
            timeClearLastPedAttacked = Now
        End If

        If Exists(targetAttackPed) Then targetAttackPed.PreventRagdoll = False
        If Exists(targetPed) Then targetPed.PreventRagdoll = False

        ' Restores the heading saved before the swing.
        Player.Character.Heading = headingPrePunch

        ' Both timestamps are updated whichever attack ran, so a combo can mix punches and kicks.
        timeSinceLastPunch = Now
        timeSinceLastKick = Now

        timeInCombat = Now
        combatStyle = TCombatStyle.fight

    End Sub

    ''' <summary>
    ''' Tests six points on each vehicle against the point 0.5 ahead of the player, and the first
    ''' one within 1 unit wins. Side points sit at half width and 20% of the length forward or back.
    ''' With dimensions 2 by 4, the right-front point is 1 right and 0.8 forward. The index goes to
    ''' SMASH_CAR_WINDOW, and also to BREAK_CAR_DOOR when damage is 100 or more.
    ''' </summary>
    Private Sub hitVehicle(damage As Double, vehList As List(Of Vehicle))
        Dim dimensions As Vector3
        Dim hitPos As Vector3 = Player.Character.GetOffsetPosition(Vector3.RelativeFront * 0.5)
        Dim vehicles As New List(Of Vehicle)
        Dim windowIndex As Short

        ' With a supplied list, that list is used. Otherwise the method searches 5 units around
        ' the player.
        If Exists(vehList) Then
            vehicles = vehList
        Else
            For Each veh As Vehicle In World.GetVehicles(Player.Character.Position, 5)
                Try
                    If Exists(veh) Then vehicles.Add(veh)
                Catch
                End Try
            Next
        End If

        For Each veh As Vehicle In vehicles
            Try
                If Exists(veh) Then
                    Try
                        ' If the model size cannot be read, width 2 and length 4 are assumed.
                        dimensions = veh.Model.GetDimensions()
                    Catch ex As Exception
                        dimensions.X = 2
                        dimensions.Y = 4
                    End Try

                    windowIndex = -1

                    ' Mapping: right-front 1, right-rear 3, left-front 0, left-rear 2, front
                    ' centre 4, rear centre 5.
                    If veh.GetOffsetPosition(Vector3.RelativeRight * dimensions.X * 0.5 + Vector3.RelativeFront * dimensions.Y * 0.2).DistanceTo(hitPos) < 1 Then
                        windowIndex = 1
                    ElseIf veh.GetOffsetPosition(Vector3.RelativeRight * dimensions.X * 0.5 + Vector3.RelativeBack * dimensions.Y * 0.2).DistanceTo(hitPos) < 1 Then
                        windowIndex = 3
                    ElseIf veh.GetOffsetPosition(Vector3.RelativeLeft * dimensions.X * 0.5 + Vector3.RelativeFront * dimensions.Y * 0.2).DistanceTo(hitPos) < 1 Then
                        windowIndex = 0
                    ElseIf veh.GetOffsetPosition(Vector3.RelativeLeft * dimensions.X * 0.5 + Vector3.RelativeBack * dimensions.Y * 0.2).DistanceTo(hitPos) < 1 Then
                        windowIndex = 2
                    ElseIf veh.GetOffsetPosition(Vector3.RelativeFront * dimensions.Y * 0.5).DistanceTo(hitPos) < 1 Then
                        windowIndex = 4
                    ElseIf veh.GetOffsetPosition(Vector3.RelativeBack * dimensions.Y * 0.5).DistanceTo(hitPos) < 1 Then
                        windowIndex = 5
                    End If

                    If windowIndex > -1 Then
                        GTA.Native.Function.Call("SMASH_CAR_WINDOW", veh, CInt(windowIndex))

                        If damage >= 100 Then
                            GTA.Native.Function.Call("BREAK_CAR_DOOR", veh, CInt(windowIndex), False)
                        End If

                        SomeNativeCalls.playSoundFromVehicle("random_main_metal_collisions", veh, -1)

                        Dim vehHitDir As Vector3 = veh.Position - Player.Character.Position

                        ' Peds within 5 units whose current vehicle is this one are told to leave
                        ' at once and are scared.
                        For Each occupant As Ped In World.GetPeds(veh.Position, 5)
                            Try
                                If Exists(occupant) AndAlso occupant.CurrentVehicle = veh Then
                                    occupant.Task.LeaveVehicleImmediately(veh)
                                    scarePeds(occupant)
                                End If
                            Catch
                            End Try
                        Next
                    End If
                End If
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Force equals 2 - 0.0025 × health, clamped to the range 0 to 1.1. Health 100 gives 1.75,
    ''' clamped to 1.1. Health 400 gives 1.0. Health 800 and above gives 0.
    ''' </summary>
    Private Function getAttackPhysicsForce(p As Ped) As Double
        getAttackPhysicsForce = 2 + p.Health * -0.0025
        If getAttackPhysicsForce < 0 Then getAttackPhysicsForce = 0 Else If getAttackPhysicsForce > 1.1 Then getAttackPhysicsForce = 1.1
    End Function
End Class
