' Runs the player's web-stun shots, tracked enemies, per-frame movement and idle animation,
' console command, and screen drawing, plus small holder classes for suits and photos. A web-stun
' shot takes a hidden object from webStunIdleObjects, or creates one, and registers itself in
' webStunObjList. Its tick flies the object along a fixed direction, damages peds it touches, and
' then removes itself from that list by throwing into its own catch. TEnemy entries live in
' enemyList and remove themselves and their blips once the ped dies or is far away. idleAnimTick
' picks the player's animation from the move flags each tick and then turns the character toward a
' camera-relative heading. GraphicsEventHandler draws the photo preview, the menus and the HUD
' from the shared fields.
Imports GTA
Imports GTA.Native
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports NAudio.Wave
Imports System.Media
Imports System.Collections.Generic
Imports System.Threading

Partial Public Class Spiderman
    Inherits GTA.Script

    ''' <summary>
    ''' One fired web-stun shot: the constructor finds a pooled object that no active shot is using,
    ''' and tick moves it until it hits something or times out.
    ''' </summary>
    Private Class TWebStunObj
        ''' <summary>
        ''' Stays Nothing when no object could be found or created; the instance is then never added
        ''' to webStunObjList.
        ''' </summary>
        Public wObj As GTA.Object = Nothing
        ''' <summary>
        ''' Construction time; tick measures from it for the 25 ms detach delay and the 100 ms
        ''' (time-scaled) collision grace.
        ''' </summary>
        Private timeIgnoreCol As Date
        ''' <summary>
        ''' True while collision recording is still off; tick clears it and switches recording on
        ''' once the grace period has passed.
        ''' </summary>
        Private bStartupColDetection As Boolean = True
        Private shootDir As Vector3
        Private wObjRotation As Vector3
        ''' <summary>
        ''' Start of the 2000 ms (time-scaled) lifetime checked in tick.
        ''' </summary>
        Private timeOut As Date
        Public Sub New(ByVal tDir As Vector3)
            Try
                ' Walks the pool backwards so that RemoveAt(i) in the catch never shifts an index
                ' still to be visited. Null entries throw on purpose to reach that catch and be
                ' dropped. A candidate is kept only if no active shot in webStunObjList already
                ' holds it.
                For i As Int16 = webStunIdleObjects.Count - 1 To 0 Step -1
                    Try
                        If webStunIdleObjects(i) IsNot Nothing Then
                            wObj = webStunIdleObjects(i)
                            For Each objWebStun In webStunObjList
                                Try
                                    If webStunIdleObjects(i) = objWebStun.wObj Then
                                        wObj = Nothing
                                        Exit For
                                    End If
                                Catch : End Try
                            Next
                            If wObj IsNot Nothing Then
                                Exit For
                            End If
                        Else
                            Throw New Exception("ne")
                        End If
                    Catch : webStunIdleObjects.RemoveAt(i) : End Try
                Next

                ' When getAObject returns True for a "cj_ld_poolball_16" object, that object is
                ' detached, unfrozen and given collision so it can fly freely.
                If wObj Is Nothing Then
                    If getAObject(wObj, "cj_ld_poolball_16") Then
                        wObj.Detach() : wObj.FreezePosition = False : wObj.Collision = True
                    End If
                End If
                If wObj IsNot Nothing Then
                    ' Newly created objects join the pool for reuse. The object starts hidden and
                    ' attached to the player's character at bone 1219 with no offset, until tick
                    ' releases it.
                    If Not webStunIdleObjects.Contains(wObj) Then webStunIdleObjects.Add(wObj)
                    wObj.Visible = False
                    wObj.AttachToPed(Game.LocalPlayer.Character, CType(1219, Bone), New Vector3(0, 0, 0), Vector3.Zero)
                    webStunObjList.Add(Me)

                    ' Recording stays off here and tick turns it back on after the startup window,
                    ' so contact at launch is not treated as a hit.
                    GTA.Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", wObj, False)

                    timeIgnoreCol = Now
                    shootDir = tDir
                    ' The rotation is computed once from the direction; tick reapplies it every
                    ' frame so the object keeps facing along its path.
                    wObjRotation = Helper.DirectionToRotation(tDir, 0)
                    timeOut = Now
                End If
            Catch : End Try
        End Sub

        ''' <summary>
        ''' Called once per frame for each active shot. Every exception, including the deliberate
        ''' "end" and "timeout" throws and any failure on a deleted object, removes the shot from
        ''' webStunObjList. The object itself stays in webStunIdleObjects for later shots.
        ''' </summary>
        Public Sub tick()
            Try
                ' Once 25 ms have passed the object is released, shown and given collision.
                ' isAttachedSomewhere makes this happen only once: at 30 ms it detaches, and on
                ' later ticks it is already free.
                If Now.Subtract(timeIgnoreCol).TotalMilliseconds > 25 AndAlso wObj.isAttachedSomewhere Then
                    wObj.Detach() : wObj.Visible = True : wObj.Collision = True
                    playWebSound() : playWebSound() : playWebSound() : playWebSound()
                End If

                ' Setting the velocity on every tick holds the speed at 50 times shootDir,
                ' whatever gravity or earlier collisions did.
                wObj.Velocity = shootDir * 50 'apply velocity
                wObj.Rotation = wObjRotation

                If bStartupColDetection Then
                    ' The grace period scales with getTimeScale: a value of 0.5 turns recording
                    ' back on after 50 ms.
                    If Now.Subtract(timeIgnoreCol).TotalMilliseconds > 100 * getTimeScale() Then
                        bStartupColDetection = False
                        GTA.Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", wObj, True)
                    End If
                Else
                    ' On a hit, the object is hidden, a particle effect plays at the hit point,
                    ' and a sound plays 7 times shootDir beyond it. Then every ped within 3 units
                    ' that is not the player, not in a vehicle and touching the object is
                    ' ragdolled, pushed and damaged.
                    If GTA.Native.Function.Call(Of Boolean)("has_object_collided_with_anything", wObj) Then
                        Dim thePos As Vector3 = wObj.Position
                        wObj.Visible = False
                        SomeNativeCalls.triggerPTFX("dest_plastic_clear_water", thePos, Helper.DirectionToRotation(shootDir, 0), 0.4)
                        SomeNativeCalls.playSoundFromPos("ped_collisions_body_collision", thePos + shootDir * 7, -1)

                        For Each collPed In World.GetPeds(thePos, 3)
                            Try
                                If collPed IsNot Nothing AndAlso collPed <> Game.LocalPlayer.Character AndAlso collPed.CurrentVehicle Is Nothing AndAlso collPed.isTouching(wObj) Then
                                    collPed.Euphoria.BeingShot.Start(500)
                                    collPed.ApplyForce(shootDir * 0.5, Vector3.RelativeTop)
                                    ' Deals random damage from TRandom.Next(25, 50), then branches
                                    ' on whether the ped survived.
                                    GTA.Native.Function.Call("damage_char", collPed, TRandom.Next(25, 50), 2)
                                    ' A ped pushed to zero health or below gets a longer ragdoll
                                    ' and the full, unscaled push.
                                    If collPed.Health <= 0 Then
                                        collPed.PreventRagdoll = False
                                        collPed.Euphoria.BeingShot.Start(5000)
                                        collPed.Velocity = Vector3.Zero
                                        collPed.ApplyForce(shootDir, Vector3.RelativeTop)
                                    Else
                                        ' Survivors turn hostile toward the player's relationship
                                        ' group.
                                        collPed.ChangeRelationship(GTA.RelationshipGroup.Player, Relationship.Hate)
                                    End If
                                    scarePeds(collPed)
                                End If
                            Catch : End Try
                        Next
                        ' Ends the shot through the catch below, just like the timeout.
                        Throw New Exception("end")
                    End If
                    ' The timeout is checked only after the startup window; at a time scale of 1 a
                    ' shot that hits nothing ends after 2 s.
                    If Now.Subtract(timeOut).TotalMilliseconds > 2000 * getTimeScale() Then
                        Throw New Exception("timeout")
                    End If
                End If
            Catch ex As Exception
                webStunObjList.Remove(Me)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' A ped tracked as an enemy or as armed, together with its map blip; only instances that the
    ''' constructor adds to enemyList stay alive.
    ''' </summary>
    Private Class TEnemy
        Public p As Ped = Nothing
        Public b As GTA.Blip = Nothing
        ''' <summary>
        ''' bArmedOnly picks the "Armed people" blip over the "Enemy" one. If the ped is already
        ''' listed, an armed-only call changes nothing and this instance is dropped without a blip,
        ''' so an enemy entry is never downgraded to armed.
        ''' </summary>
        Public Sub New(ByVal e As Ped, ByVal bArmedOnly As Boolean)
            If e IsNot Nothing Then
                Try
                    Dim existing As Boolean = False
                    p = e

                    ' Walks backwards because RemoveAt may run. At most one entry is handled,
                    ' since Exit For stops at the first match.
                    For i As Int16 = enemyList.Count - 1 To 0 Step -1
                        If enemyList(i).p = e Then
                            existing = True
                            ' An armed-only call leaves an existing entry alone; a plain call
                            ' replaces it with an enemy entry, and its blip with a new one.
                            If Not bArmedOnly Then
                                Try : enemyList(i).b.Delete() : Catch : End Try
                                enemyList.RemoveAt(i)
                            End If
                            Exit For
                        End If
                    Next

                    ' This is the same as Not existing OrElse Not bArmedOnly. For a ped already
                    ' listed, an armed-only call adds nothing, while a plain call re-adds it with
                    ' a new "Enemy" blip.
                    If Not existing OrElse (existing AndAlso Not bArmedOnly) Then
                        b = e.AttachBlip()
                        b.Scale = 0.65
                        b.Display = CType(2, BlipDisplay)
                        If bArmedOnly Then
                            b.Color = CType(6, BlipColor)
                            b.Name = "Armed people"
                        Else
                            b.Color = CType(9, BlipColor)
                            b.Name = "Enemy"
                        End If
                        enemyList.Add(Me)
                    End If
                Catch : End Try
            End If
        End Sub

        ''' <summary>
        ''' Drops the entry once the ped's health is at or below 0, or it is more than 200 units
        ''' from the player on the ground plane. Any exception while reading the ped also removes
        ''' it. A Nothing ped is kept.
        ''' </summary>
        Public Sub tick()
            Try
                If p IsNot Nothing AndAlso (p.Health <= 0 OrElse p.Position.DistanceTo2D(Game.LocalPlayer.Character.Position) > 200) Then
                    Throw New Exception("gone h")
                End If
            Catch ex As Exception
                [remove]()
            End Try
        End Sub
        ''' <summary>
        ''' Deletes the blip, ignoring failure (b is Nothing for a ped already dead on arrival),
        ''' releases the ped through NoLongerNeededSafely, and unlists the entry.
        ''' </summary>
        Public Sub [remove]()
            Try : b.Delete() : Catch : End Try
            myNative.NoLongerNeededSafely(p)
            enemyList.Remove(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Runs each tick. It first handles game key 21 by clearing the player's tasks, playing
    ''' animSetMain with an empty animation name, and stamping timeAvoidAnims. The rest of the
    ''' method is then skipped for 5 s (time-scaled).
    ''' </summary>
    Private Sub idleAnimTick()
        If Not playerInWall AndAlso helicopterHangOnStartup AndAlso Not bWebStunInProgress AndAlso Game.isGameKeyPressed(CType(21, GameKey)) Then
            timeAvoidAnims = Now
            Player.Character.Task.ClearAllImmediately()
            Player.Character.Animation.Play(animSetMain, "", 8, AnimationFlags.Unknown01)
        End If

        ' While the player is in water or inside that 5 s window, nothing else runs.
        If bPlayerInWater OrElse Now.Subtract(timeAvoidAnims).TotalMilliseconds < 5000 * getTimeScale() Then
        Else
            ' Counts as airborne any state the ground animations must not override: the listed
            ' mode flags, or one of the landing, jump-launch or web-shoot animations still
            ' playing, as checked by myNative.isPlayingAnim with a value given per animation.
            Dim PlayerInAir As Boolean = Not helicopterHangOnStartup OrElse bWebStunInProgress OrElse playerInWall OrElse tmpIsInAir OrElse bWebSwingInProcess OrElse _
            myNative.isPlayingAnim(Nothing, animSetMain.Name, "land", 0.98) OrElse myNative.isPlayingAnim(Nothing, animSetMain.Name, "land0", 0.98) OrElse _
            myNative.isPlayingAnim(Nothing, animSetMain.Name, "breakfall", 0.67) OrElse _
            myNative.isPlayingAnim(Nothing, animSetMain.Name, "jump1_launch", 2) OrElse myNative.isPlayingAnim(Nothing, animSetMain.Name, "jump1_launch0", 2) OrElse _
            myNative.isPlayingAnim(Nothing, animSetMain.Name, "webshoot", 0.9) OrElse myNative.isPlayingAnim(Nothing, animSetMain.Name, "webshoot_stun", 0.8)

            ' Ground speed above 4 (when not touching a vehicle) or any held move key keeps the
            ' idle animation from starting.
            bAvoidIdleAnim = (Not PlayerInAir AndAlso getPlayerVelocity().Length() > 4 AndAlso Not isTouchingVehicle) OrElse bMoveForward OrElse bMoveBackward OrElse bMoveLeft OrElse bMoveRight
            ' The forward/side branch and the backward branch below are nearly the same. Backward
            ' sprinting at full speed adds an upward force of 0.2. Starting the forward walk moves
            ' timeInCombat 10 s into the past, which closes the 1 s combat-sprint window at once.
            If bMoveForward OrElse bMoveLeft OrElse bMoveRight Then
                If Not PlayerInAir Then
                    bCancelMoveAnim = True : bAvoidIdleAnim = True
                    If bCrouched AndAlso Not isTouchingVehicle Then
                        If Not Player.Character.Animation.isPlaying(animSetMain, "crawl") Then
                            ' While crouched, crawl starts only after idle_crouched has played
                            ' past 0.015; otherwise idle_crouched is started first.
                            If Player.Character.Animation.GetCurrentAnimationTime(animSetMain, "idle_crouched") > 0.015 Then
                                myNative.securePlayAnim(Nothing, animSetMain, "crawl", 8, CType(17, AnimationFlags))
                            ElseIf Not Player.Character.Animation.isPlaying(animSetMain, "idle_crouched") Then
                                myNative.securePlayAnim(Nothing, animSetMain, "idle_crouched", 6, CType(145, AnimationFlags))
                            End If
                        Else
                            ' Crawl playback follows ground speed: actualForce = speed × 0.64, and
                            ' the animation speed is 0.6 × that. A speed of 2.5 gives 1.6 and an
                            ' animation speed of 0.96. Below 2.5 the player is also pushed
                            ' forward.
                            Dim actualForce As Double = getPlayerVelocity().Length() * 100 / 2.5 * 0.016
                            If getPlayerVelocity().Length() < 2.5 Then applyForceToPlayer(Vector3.RelativeFront, Vector3.Zero, True)
                            myNative.setAnimSpeed(Nothing, animSetMain.Name, "crawl", 0.6 * actualForce)
                        End If
                    ElseIf bSprint OrElse Now.Subtract(timeInCombat).TotalMilliseconds < 1000 * getTimeScale() Then
                        If Not Player.Character.Animation.isPlaying(animSetMain, "sprint") Then
                            myNative.securePlayAnim(Nothing, animSetMain, "sprint", 8, CType(17, AnimationFlags))
                            sprintSpeedDecrease = 0.6
                        Else
                            If sprintSpeedDecrease < 1 Then sprintSpeedDecrease += 0.02
                            myNative.setAnimSpeed(Nothing, animSetMain.Name, "sprint", sprintSpeedDecrease)
                        End If
                    ElseIf sprintSpeedDecrease > 0.6 AndAlso Player.Character.Animation.isPlaying(animSetMain, "sprint") Then
                        myNative.setAnimSpeed(Nothing, animSetMain.Name, "sprint", sprintSpeedDecrease)
                        If sprintSpeedDecrease > 0.6 Then sprintSpeedDecrease -= 0.02
                    ElseIf Not Player.Character.Animation.isPlaying(animSetMain, "walk") Then
                        myNative.securePlayAnim(Nothing, animSetMain, "walk", 8, CType(17, AnimationFlags))
                        timeInCombat = Now.Subtract(New TimeSpan(0, 0, 10))
                    End If
                End If
            ElseIf bMoveBackward Then
                If Not PlayerInAir Then
                    bCancelMoveAnim = True : bAvoidIdleAnim = True
                    If bCrouched AndAlso Not isTouchingVehicle Then
                        If Not Player.Character.Animation.isPlaying(animSetMain, "crawl") Then
                            If Player.Character.Animation.GetCurrentAnimationTime(animSetMain, "idle_crouched") > 0.015 Then
                                myNative.securePlayAnim(Nothing, animSetMain, "crawl", 8, CType(17, AnimationFlags))
                            ElseIf Not Player.Character.Animation.isPlaying(animSetMain, "idle_crouched") Then
                                myNative.securePlayAnim(Nothing, animSetMain, "idle_crouched", 6, CType(145, AnimationFlags))
                            End If
                        Else
                            Dim actualForce As Double = getPlayerVelocity().Length() * 100 / 2.5 * 0.016
                            If getPlayerVelocity().Length() < 2.5 Then applyForceToPlayer(Vector3.RelativeFront, Vector3.Zero, True)
                            myNative.setAnimSpeed(Nothing, animSetMain.Name, "crawl", 0.6 * actualForce)
                        End If
                    ElseIf bSprint OrElse Now.Subtract(timeInCombat).TotalMilliseconds < 1000 * getTimeScale() Then
                        If Not Player.Character.Animation.isPlaying(animSetMain, "sprint") Then
                            myNative.securePlayAnim(Nothing, animSetMain, "sprint", 8, CType(17, AnimationFlags))
                            sprintSpeedDecrease = 0.6
                        Else
                            If sprintSpeedDecrease < 1 Then sprintSpeedDecrease += 0.02 Else Player.Character.ApplyForce(Vector3.WorldUp * 0.2)
                            myNative.setAnimSpeed(Nothing, animSetMain.Name, "sprint", sprintSpeedDecrease)
                        End If
                    ElseIf sprintSpeedDecrease > 0.6 AndAlso Player.Character.Animation.isPlaying(animSetMain, "sprint") Then
                        myNative.setAnimSpeed(Nothing, animSetMain.Name, "sprint", sprintSpeedDecrease)
                        If sprintSpeedDecrease > 0.6 Then sprintSpeedDecrease -= 0.02
                    ElseIf Not Player.Character.Animation.isPlaying(animSetMain, "walk") Then
                        myNative.securePlayAnim(Nothing, animSetMain, "walk", 8, CType(17, AnimationFlags))
                    End If
                End If
            Else
                ' With no move keys held, a sprint that is winding down keeps playing and
                ' refreshes timeInCombat each tick. Touching a vehicle snaps the speed to 0.6, so
                ' the next tick falls through to idle.
                If sprintSpeedDecrease > 0.6 AndAlso Player.Character.Animation.isPlaying(animSetMain, "sprint") Then
                    bCancelMoveAnim = True : bAvoidIdleAnim = True
                    If isTouchingVehicle Then
                        sprintSpeedDecrease = 0.6
                    Else
                        If sprintSpeedDecrease > 0.6 Then sprintSpeedDecrease -= 0.02
                        myNative.setAnimSpeed(Nothing, animSetMain.Name, "sprint", sprintSpeedDecrease)
                        timeInCombat = Now : combatStyle = TCombatStyle.normal
                    End If
                ElseIf Not bAvoidIdleAnim OrElse bCancelMoveAnim Then

                    ' The idle branch also runs while bCancelMoveAnim is set, so movement that has
                    ' just stopped goes straight back to an idle animation even if the player is
                    ' still moving.
                    Dim idleBlend As Double = 8
                    If bCrouched Then idleBlend = 6

                    ' Outside a crouch, inCombatAnims selects a combat idle: idle_combat for the
                    ' fight style and idle_combat0 otherwise.
                    If Not bCrouched AndAlso inCombatAnims() Then
                        If combatStyle = TCombatStyle.fight Then
                            If Not Player.Character.Animation.isPlaying(animSetMain, "idle_combat") Then myNative.securePlayAnim(Nothing, animSetMain, "idle_combat", 6, CType(145, AnimationFlags))
                        ElseIf Not Player.Character.Animation.isPlaying(animSetMain, "idle_combat0") Then
                            myNative.securePlayAnim(Nothing, animSetMain, "idle_combat0", 6, CType(145, AnimationFlags))
                        End If
                    ElseIf bCrouched Then
                        If Not Player.Character.Animation.isPlaying(animSetMain, "idle_crouched") Then myNative.securePlayAnim(Nothing, animSetMain, "idle_crouched", idleBlend, CType(145, AnimationFlags))
                    ElseIf Not Player.Character.Animation.isPlaying(animSetMain, "idle_normal") Then
                        myNative.securePlayAnim(Nothing, animSetMain, "idle_normal", 6, CType(145, AnimationFlags))
                    End If
                    ' On the first idle tick after movement, the flag is cleared and the heading
                    ' code below is skipped for that tick.
                    If bCancelMoveAnim Then bCancelMoveAnim = False : Exit Sub
                End If
            End If

            ' With a keyboard the turn step is 45 degrees. With a controller it is
            ' CShort(|leftStick.X| × 0.35), so an X of 100 gives 35.
            Dim turnOffset As Int16 = 45
            If myControl.usingController() Then turnOffset = CShort(Math.Abs(myControl.leftStick.X) * 0.35)
            Dim playerHeading As Double
            ' Headings are measured from the camera, or from the character itself while
            ' bTakePhotoDown is set.
            If Not bTakePhotoDown Then playerHeading = Game.CurrentCamera.Heading Else playerHeading = Player.Character.Heading

            ' With a keyboard and camera heading 0: left gives 90, forward-left 45, right -90,
            ' back -180, and back-right -135.
            If bMoveBackward Then
                desiredPlayerHeading = playerHeading - 180
                If bMoveRight Then
                    desiredPlayerHeading += turnOffset
                ElseIf bMoveLeft Then
                    desiredPlayerHeading -= turnOffset
                End If
            Else
                desiredPlayerHeading = playerHeading
                If bMoveLeft Then
                    desiredPlayerHeading += turnOffset * 2
                    If bMoveForward Then desiredPlayerHeading -= turnOffset
                ElseIf bMoveRight Then
                    desiredPlayerHeading -= turnOffset * 2
                    If bMoveForward Then desiredPlayerHeading += turnOffset
                End If
            End If

            ' Turning is gradual. The difference is clamped to ±15 unless the player is touching a
            ' vehicle, then 15% of it is applied when crawling and 50% otherwise. A difference of
            ' 40 becomes 15, so the player turns 7.5 degrees this tick.
            If Not PlayerInAir AndAlso bAvoidIdleAnim Then
                Dim headDiff As Double = SomeNativeCalls.headingDiff(desiredPlayerHeading, Player.Character.Heading)

                If Not isTouchingVehicle Then
                    If headDiff > 15 Then headDiff = 15 Else If headDiff < -15 Then headDiff = -15
                End If

                If Player.Character.Animation.isPlaying(animSetMain, "crawl") Then
                    changePlayerHeading(Player.Character.Heading + headDiff * 0.15)
                Else
                    changePlayerHeading(Player.Character.Heading + headDiff * 0.5)
                    ' While turning by more than 3 degrees, speeds above 9 are cut by 5% and the
                    ' sprint animation slows by 0.03 while it is above 0.7.
                    If Math.Abs(headDiff) > 3 Then
                        If Player.Character.Velocity.Length() > 9 Then Player.Character.Velocity *= 0.95
                        If sprintSpeedDecrease > 0.7 Then sprintSpeedDecrease -= 0.03
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ignored until bModOK is set. "?" prints the help line and "spiderman" opens the menu.
    ''' </summary>
    Private Sub console_CMD(ByVal sender As Object, ByVal e As GTA.ConsoleEventArgs)
        If Not bModOK Then Exit Sub

        If e.Command = "?" Then
            Game.Console.Print("spiderman - Show SpidermanIV menu")
        ElseIf e.Command = "spiderman" Then
            showMenu()
        End If
    End Sub
    ''' <summary>
    ''' Shows only the main menu and clears actualPhotoOnScreen, so GraphicsEventHandler stops
    ''' drawing the photo preview.
    ''' </summary>
    Private Sub showMenu()
        mControls.Hide()
        mSuits.Hide()
        mMenu.Show()
        actualPhotoOnScreen = Nothing
    End Sub

    Enum TCombatStyle
        fight
        normal
    End Enum

    ''' <summary>
    ''' Draws in this order each frame: messages, the photo preview, the three menus, and then the
    ''' target and crosshair HUD when powers and the HUD are on.
    ''' </summary>
    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GTA.GraphicsEventArgs)
        DisplayMessage.Tick(e)
        If actualPhotoOnScreen IsNot Nothing Then
            If Not photoPreviewFullScreenMode Then
                ' Fifty overlapping rectangles at alpha 10, each from 1 to 50 larger than the
                ' photo, build up a graded dark backdrop behind the preview.
                For i As Int16 = 1 To 50
                    e.Graphics.DrawRectangle(photoPos.X, photoPos.Y, photoSize.X + i, photoSize.Y + i, Color.FromArgb(10, 0, 0, 0))
                Next
                e.Graphics.DrawSprite(actualPhotoOnScreen.texPhoto, photoPos.X, photoPos.Y, photoSize.X, photoSize.Y, 0)
            Else
                e.Graphics.DrawSprite(actualPhotoOnScreen.texPhoto, screenCenter.X, screenCenter.Y, Game.Resolution.Width, Game.Resolution.Height, 0)
            End If
            ' IndexOf is zero-based, so the third of five photos shows "3 from 5".
            e.Graphics.DrawText((photos.IndexOf(actualPhotoOnScreen) + 1) & " from " & photos.Count, Game.Resolution.Width * 0.95, 25, photoFont)
        End If

        mMenu.Tick(e.Graphics)
        mControls.Tick(e.Graphics)
        mSuits.Tick(e.Graphics)
        If bPowersOn AndAlso bDrawHUD Then
            If bDrawTarget Then
                If bTexturesOk Then
                    e.Graphics.DrawSprite(targetTexture, target2dPos.X, target2dPos.Y, targetSize.X, targetSize.Y, 0, targetColor)
                    e.Graphics.DrawSprite(targetTexture, target2dPos.X, target2dPos.Y, targetSize.X, targetSize.Y, 0, targetColor)
                Else
                    ' If the textures failed to load, plain text "x" and "." replace the target
                    ' sprite and the crosshair.
                    e.Graphics.DrawText("x", target2dPos.X, target2dPos.Y, targetColor)
                End If
            End If
            If bTexturesOk Then e.Graphics.DrawSprite(texCrosshair, screenCenter.X, screenCenter.Y, 30, 13, 0, Color.White) Else e.Graphics.DrawText(".", screenCenter.X, screenCenter.Y)
        End If
    End Sub

    ''' <summary>
    ''' One selectable suit, known by its model name; bOK tells whether it can be used.
    ''' </summary>
    Private Class TSuit
        Public [mModel] As Model
        Public playerPed As Boolean
        Public [bOK] As Boolean
        Public [sModel] As String
        Public Sub New(ByVal sModelName As String)
            sModel = sModelName
            ' An empty model name stands for the player's own model (mPlayerModel, see
            ' changePlayerModel), which is always usable.
            If sModel = "" Then
                playerPed = True
                bOK = True
            Else
                mModel = New Model(sModel)
                ' For a named model, bOK is the result of IS_MODEL_IN_CDIMAGE on the model's hash.
                bOK = Native.Function.Call(Of Boolean)("IS_MODEL_IN_CDIMAGE", mModel.Hash)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Loads an image file into a texture and registers itself in photos. If the read fails, the
    ''' constructor throws before the add, so photos holds only loaded images.
    ''' </summary>
    Private Class TPhoto
        Public texPhoto As Texture
        Public filename As String
        Public Sub New(ByVal sFile As String)
            texPhoto = New Texture(File.ReadAllBytes(sFile))
            filename = sFile
            photos.Add(Me)
        End Sub
    End Class
End Class
