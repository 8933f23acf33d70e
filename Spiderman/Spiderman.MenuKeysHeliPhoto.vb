' Handles menu key input, the photo viewer and camera, hanging from a helicopter on a web, and
' routing of force, velocity and heading to the right physical body. fakeKeyDown gives each key
' first to the open photo, then to one open menu, checked as suits, then controls, then main; the
' main menu's photo item loads the photos and opens the viewer. The physics helpers act on
' airObject when bResetAirObject is set and that object exists, and on the player character
' otherwise. hangOnHeliTick runs each tick and ends every ride by throwing, which leads to
' endHeliRide and landTick. A photo is taken in three steps: takePhotoTick toggles photo mode,
' takeAPhoto picks a file name and a start time, and scheduledSS hides the HUD and captures the
' screen about 100 ms later, after which screenFadeTick fades a white flash.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native
Imports System.Drawing

Partial Public Class Spiderman
    Inherits Script

    ''' <summary>
    ''' Back in the photo viewer returns at once, so no menu sees it. F, Left and Right change the
    ''' viewer and then still reach whichever menu is open.
    ''' </summary>
    Private Sub fakeKeyDown(ByVal key As System.Windows.Forms.Keys)
        If bModOK = False Then Exit Sub
        If Not actualPhotoOnScreen Is Nothing Then
            If key = System.Windows.Forms.Keys.F Then
                photoPreviewFullScreenMode = Not photoPreviewFullScreenMode
            ElseIf key = System.Windows.Forms.Keys.Left Then
                ' The index wraps at the start of the list: with 3 photos at index 0, Left gives
                ' -1, which becomes 2. If IndexOf finds nothing it gives -1, and Left then wraps
                ' to the last photo.
                Dim index As Short = photos.IndexOf(actualPhotoOnScreen)
                index -= 1
                If index < 0 Then index = photos.Count - 1
                actualPhotoOnScreen = photos.Item(index)
            ElseIf key = System.Windows.Forms.Keys.Right Then
                ' The index wraps at the end: with 3 photos at index 2, Right gives 3, which is
                ' past the last index, so it becomes 0.
                Dim index As Short = photos.IndexOf(actualPhotoOnScreen)
                index += 1
                If index > photos.Count - 1 Then index = 0
                actualPhotoOnScreen = photos.Item(index)
            ElseIf key = System.Windows.Forms.Keys.Back Then
                actualPhotoOnScreen = Nothing
                Exit Sub
            End If
        End If
        If mSuits.bMenuON Then
            ' When keydown returns True, the highlighted item acts: "close" goes back to the main
            ' menu, and any other item puts on its oVariable as the player model.
            If mSuits.keydown(key) = True Then
                If mSuits.actualItem.name = "close" Then
                    mSuits.Hide()
                    mMenu.Show()
                Else
                    changePlayerModel(mSuits.actualItem.oVariable)
                End If
            ElseIf key = System.Windows.Forms.Keys.Back Then
                mSuits.Hide()
                mMenu.Show()
            ElseIf key = System.Windows.Forms.Keys.Z Then
                ' Z stores the highlighted suit as the initial suit and writes its sModel under
                ' initial_suit in the general section, without putting the suit on.
                Me.initialSuit = mSuits.actualItem.oVariable
                myNative.mainSettings.WriteINI("initial_suit", "general", Me.initialSuit.sModel)
                msg("Suit set as the initial suit...", 3000)
            End If
        ElseIf mControls.bMenuON Then
            ' OrElse means keydown runs only for keys other than Back, and Back leaves at once.
            If key = System.Windows.Forms.Keys.Back OrElse (mControls.keydown(key) AndAlso mControls.actualItem.name = "back") Then
                mControls.Hide()
                mMenu.Show()
            End If
        ElseIf mMenu.bMenuON Then
            ' Back closes the main menu and also closes any photo on screen.
            If key = System.Windows.Forms.Keys.Back Then
                mMenu.Hide()
                actualPhotoOnScreen = Nothing
            ElseIf mMenu.keydown(key) = True Then
                If mMenu.actualItem.name = "photos" Then
                    ' Photos load only when none is shown, and the first one is opened. Exit Sub
                    ' skips the check at the end, which would otherwise clear the photo just
                    ' opened.
                    If actualPhotoOnScreen Is Nothing Then
                        loadPhotos()
                        If photos.Count > 0 Then
                            actualPhotoOnScreen = photos.Item(0)
                        Else
                            msg("You don't have any photo.", 5000)
                        End If
                    End If
                    Exit Sub
                ElseIf mMenu.actualItem.name = "suits" Then
                    mMenu.Hide()
                    mSuits.Show()
                ElseIf mMenu.actualItem.name = "bUsePlayerShakeFix" Then
                    mMenu.Hide()
                    ' Each toggle item follows one pattern: hide the menu, flip the flag, show the
                    ' new value through descriptionAdd, and write "1" or "0" to the general
                    ' section.
                    Me.bUsePlayerShakeFix = Not Me.bUsePlayerShakeFix
                    mMenu.actualItem().descriptionAdd = Me.bUsePlayerShakeFix
                    If Me.bUsePlayerShakeFix Then
                        msg("Player shake Fix enabled.", 3000)
                        myNative.mainSettings.WriteINI("bUsePlayerShakeFix", "general", "1")
                    Else
                        msg("Player shake Fix disabled.", 3000)
                        myNative.mainSettings.WriteINI("bUsePlayerShakeFix", "general", "0")
                    End If

                ElseIf mMenu.actualItem.name = "bUseHeadingFix" Then
                    mMenu.Hide()
                    Me.bUseHeadingFix = Not Me.bUseHeadingFix
                    mMenu.actualItem().descriptionAdd = Me.bUseHeadingFix
                    If Me.bUseHeadingFix Then
                        msg("Heading Fix enabled.", 3000)
                        myNative.mainSettings.WriteINI("bUseHeadingFix", "general", "1")
                    Else
                        msg("Heading Fix disabled.", 3000)
                        myNative.mainSettings.WriteINI("bUseHeadingFix", "general", "0")
                    End If
                    ' setHeadingFix runs after the flag flips, so the new setting applies right
                    ' away.
                    setHeadingFix()
                ElseIf mMenu.actualItem.name = "close" Then
                    mMenu.Hide()
                ElseIf mMenu.actualItem.name = "controls" Then
                    mMenu.Hide()
                    mControls.Show()
                ElseIf mMenu.actualItem.name = "modon" Then
                    mMenu.Hide()
                    togglePowers(False)
                ElseIf mMenu.actualItem.name = "invincible" Then
                    mMenu.Hide()
                    Me.bInvincible = Not Me.bInvincible
                    mMenu.actualItem().descriptionAdd = Me.bInvincible
                    If Me.bInvincible Then
                        msg("Invincible mode On...", 3000)
                    Else
                        msg("Invincible mode Off...", 3000)
                        ' Turning invincibility off clears Invincible and all five proof flags
                        ' here. Turning it on only sets the flag in this method.
                        Player.Character.Invincible = False
                        Player.Character.MakeProofTo(False, False, False, False, False)
                    End If
                ElseIf mMenu.actualItem.name = "videoEditorFix" Then
                    mMenu.Hide()
                    Me.bVideoEditorFix = Not Me.bVideoEditorFix
                    mMenu.actualItem().descriptionAdd = Me.bVideoEditorFix
                    If Me.bVideoEditorFix Then
                        myNative.mainSettings.WriteINI("bVideoEditorFix", "general", 1)
                        msg("Video editor mode enabled, now the web object should not appear.", 7000)
                    Else
                        myNative.mainSettings.WriteINI("bVideoEditorFix", "general", 0)
                        msg("Video editor Fix disabled.", 3000)
                    End If
                ElseIf mMenu.actualItem.name = "bStartWithPowersOn" Then
                    mMenu.Hide()
                    Me.bStartWithPowersOn = Not Me.bStartWithPowersOn
                    mMenu.actualItem().descriptionAdd = Me.bStartWithPowersOn
                    If Me.bStartWithPowersOn Then
                        myNative.mainSettings.WriteINI("bStartWithPowersOn", "general", 1)
                        msg("Now the powers will be enabled when script loads.", 5000)
                    Else
                        myNative.mainSettings.WriteINI("bStartWithPowersOn", "general", 0)
                        msg("Use the menu to enable or disable the powers.", 5000)
                    End If
                End If
            End If
            ' This runs after any main-menu key, Back included, and closes the photo unless the
            ' highlighted item is "photos".
            If mMenu.actualItem.name <> "photos" Then
                actualPhotoOnScreen = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releasing the kick or punch hotkey clears its held flag.
    ''' </summary>
    Private Sub keyUp(ByVal sender As System.Object, ByVal e As GTA.KeyEventArgs)
        If bModOK = False Then Exit Sub
        If e.Key = hkKickAttack Then kickAttackDown = False
        If e.Key = hkPunchAttack Then punchAttackDown = False
    End Sub


    ''' <summary>
    ''' The force goes to airObject while bResetAirObject is set and that object exists, and to the
    ''' player character otherwise. The next four helpers choose their target the same way.
    ''' </summary>
    Private Sub applyForceToPlayer(ByVal dir As GTA.Vector3, ByVal rot As GTA.Vector3, ByVal bRelative As Boolean)
        If bResetAirObject AndAlso Exists(airObject) Then
            If bRelative Then
                airObject.ApplyForceRelative(dir, rot)
            Else
                airObject.ApplyForce(dir, rot)
            End If
        Else
            If bRelative Then
                Player.Character.ApplyForceRelative(dir, rot)
            Else
                Player.Character.ApplyForce(dir, rot)
            End If
        End If
    End Sub

    Private Sub changePlayerVelocity(ByVal dir As GTA.Vector3)
        If bResetAirObject AndAlso Exists(airObject) Then
            airObject.Velocity = dir
        Else
            Player.Character.Velocity = dir
        End If
    End Sub

    Private Sub changePlayerHeading(ByVal newHeading As Double)
        If bResetAirObject AndAlso Exists(airObject) Then
            airObject.Heading = newHeading
        Else
            Player.Character.Heading = newHeading
        End If
    End Sub

    Private Function getPlayerVelocity() As GTA.Vector3
        If bResetAirObject AndAlso Exists(airObject) Then
            Return airObject.Velocity
        Else
            Return Player.Character.Velocity
        End If
    End Function

    ''' <summary>
    ''' A vehicle that doesn't exist counts as not touching. With the air object active, contact is
    ''' checked against that object through the IS_VEHICLE_TOUCHING_OBJECT native.
    ''' </summary>
    Private Function isPlayerTouchingVeh(ByVal v As Vehicle) As Boolean
        If Exists(v) = False Then Return False

        If bResetAirObject AndAlso Exists(airObject) Then
            Return GTA.Native.Function.Call(Of Boolean)("IS_VEHICLE_TOUCHING_OBJECT", v, airObject)
        Else
            Return Player.Character.isTouching(v)
        End If
    End Function

    ''' <summary>
    ''' Every exit goes through an exception, whether the web key, drift, the ground, rising above
    ''' the helicopter or the helicopter being gone. The catch does not read the message; it always
    ''' ends the ride and runs landTick.
    ''' </summary>
    Private Sub hangOnHeliTick()
        Try
            If Exists(helicopterHangOn) Then
                If Game.isKeyPressed(hkWebShoot) OrElse myControl.isButtonDown(xhkWebShoot, 0) Then
                    Throw New Exception("cancel")
                End If
                webSwingAccVelocity = GTA.Vector3.Zero
                If Player.Character.Animation.isPlaying(animSetMain, "swing") = False Then
                    Player.Character.Animation.Play(animSetMain, "swing", 8.0F, AnimationFlags.Unknown01)
                Else
                    Dim animationPercent As Double = Player.Character.Animation.GetCurrentAnimationTime(animSetMain, "swing")
                    Dim adjustAnimTime As Double = 0
                    If bUseHeadingFix Then adjustAnimTime = 0.1
                    ' The swing animation plays at normal speed until 3% (13% with the heading
                    ' fix), then is nearly frozen and set from the flat distance. Without the fix,
                    ' at 3 m the result is 0.08 - 0.04 = 0.04, times 0.13/0.08 = 0.065. At 0 m it
                    ' is 0.13.
                    If animationPercent < 0.03 + adjustAnimTime Then
                        myNative.setAnimSpeed(Nothing, animSetMain.Name, "swing", 1)
                    Else
                        myNative.setAnimSpeed(Nothing, animSetMain.Name, "swing", 0.0001)
                        Dim speeddist As GTA.Vector3 = helicopterHangOn.Position - Player.Character.Position
                        speeddist.Z = 0
                        Dim aTime As Double
                        aTime = 0.08 + adjustAnimTime - (speeddist.Length() * (0.04 + adjustAnimTime) / 3)
                        aTime *= (0.13 + adjustAnimTime) / (0.08 + adjustAnimTime)
                        myNative.setAnimPercent(Nothing, animSetMain.Name, "swing", aTime)
                    End If
                End If
                ' This block runs once, on the first tick with a helicopter. It records the
                ' offset, the starting distance and the ground distance, then attaches the
                ' right-hand web object.
                If helicopterHangOnStartup Then
                    helicopterHangOnStartup = False
                    helicopterHangOnAttachOffset = Player.Character.Position - helicopterHangOn.Position
                    helicopterHangOnStartDist = Player.Character.Position.DistanceTo(helicopterHangOn.Position)
                    getGroundDistTick()

                    getAObject(webSwingModelRight, sWebObject)
                    If Exists(webSwingModelRight) Then
                        airAttack()
                        webSwingModelRight.Detach()
                        webSwingModelRight.FreezePosition = False
                        webSwingModelRight.Collision = True
                        ' The web object is attached to the right hand with a small offset and -90
                        ' degrees about Z, with collision on and freezing off.
                        webSwingModelRight.AttachToPed(Player.Character, GTA.Bone.RightHand, New GTA.Vector3(0.02, 0.03, -0.04), New GTA.Vector3(0, 0, GTA.Helper.DegreeToRadian(-90)))

                        webSwingModelRight.Visible = True
                        playWebObjectAnim(webSwingModelRight, 0.2)
                    End If
                End If
                camTick(0, True)
                If Exists(webSwingModelRight) Then setWebObjectAnimTime(webSwingModelRight, getWebMaxAnimTime(Player.Character.Position.DistanceTo(helicopterHangOn.Position)))
                ' Only Z keeps the recorded offset. X and Y are set 2 units behind the helicopter
                ' along its direction, so the height stays as it was when grabbed.
                Dim hangPos As GTA.Vector3 = helicopterHangOn.Position + helicopterHangOnAttachOffset
                hangPos.X = helicopterHangOn.Position.X
                hangPos.Y = helicopterHangOn.Position.Y
                hangPos.X = hangPos.X - (helicopterHangOn.Direction.X * 2)
                hangPos.Y = hangPos.Y - (helicopterHangOn.Direction.Y * 2)

                ' The velocity is 20 times the gap, so a 0.5 unit gap gives a speed of 10 toward
                ' the hang point. The heading closes 10% of its difference from the helicopter
                ' each tick.
                Player.Character.Velocity = (hangPos - Player.Character.Position) * 20
                Player.Character.Heading += SomeNativeCalls.headingDiff(helicopterHangOn.Heading, Player.Character.Heading) * 0.1
                ' timeNotHelicopterHangOn is refreshed only while no helicopter exists, so the
                ' drift check starts once 2000 ms, scaled by the time scale, have passed since
                ' then. After that, drifting more than 10 from the starting distance ends the
                ' ride.
                If Now.Subtract(timeNotHelicopterHangOn).TotalMilliseconds > 2000 * getTimeScale() Then
                    If Math.Abs(Player.Character.Position.DistanceTo(hangPos) - helicopterHangOnStartDist) > 10 Then
                        Throw New Exception("dist")
                    End If
                End If

                If groundDistance < 2 Then Throw New Exception("ground")
                If Player.Character.Position.Z > helicopterHangOn.Position.Z Then Throw New Exception("pos")
            Else
                ' With no helicopter, the time is refreshed. If a ride had started, "heli gone" is
                ' thrown so the catch cleans up.
                timeNotHelicopterHangOn = Now
                If Not helicopterHangOnStartup Then
                    Throw New Exception("heli gone")
                End If
            End If
        Catch ex As Exception
            endHeliRide()
            landTick()
        End Try
    End Sub

    ''' <summary>
    ''' This acts only if a ride has started. Setting the startup flag back to True makes the next
    ''' hang run its setup again, and the web object is hidden, frozen and has no collision.
    ''' </summary>
    Private Sub endHeliRide()
        If Not helicopterHangOnStartup Then
            helicopterHangOnStartup = True
            helicopterHangOn = Nothing
            bPlayLandAnim = True
            If Exists(webSwingModelRight) Then
                webSwingModelRight.Detach()
                webSwingModelRight.Visible = False
                webSwingModelRight.FreezePosition = True
                webSwingModelRight.Collision = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The white overlay loses 5 alpha per call, so starting at 100 it is gone after 20 calls. The
    ''' head corona shows only while the amount is above 50 and the spider-sense flag is set.
    ''' </summary>
    Private Sub screenFadeTick()
        If screenFadeAmount > 0 Then
            screenFadeAmount = screenFadeAmount - 5
            SomeNativeCalls.drawRect(0.5, 0.5, 1, 1, System.Drawing.Color.FromArgb(screenFadeAmount, 255, 255, 255))
            If bSpiderSenseScreenEffect AndAlso screenFadeAmount > 50 Then
                myNative.drawCorona(Player.Character.GetBonePosition(GTA.Bone.Head) + GTA.Vector3.WorldUp * 0.15F, 30, 255, 75, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Photo mode is not checked while a photo is open. The toggle comes from a controller button
    ''' just being pressed, or from a keyboard press whose rising edge is tracked through
    ''' bWasTakePhotoDown.
    ''' </summary>
    Private Sub takePhotoTick(Optional ByVal bDoCamTick As Boolean = True)
        If Not actualPhotoOnScreen Is Nothing Then Exit Sub
        If myControl.isButtonJustPressed(Me.xhkTakePhotoMode, 0) Then
            Me.bTakePhotoDown = Not Me.bTakePhotoDown
        Else
            Dim b As Boolean = Game.isKeyPressed(Me.hkTakePhotoMode)
            If b AndAlso Not bWasTakePhotoDown Then Me.bTakePhotoDown = Not Me.bTakePhotoDown
            bWasTakePhotoDown = b
        End If
        If Me.bTakePhotoDown Then
            If bDoCamTick = True Then camTick(0, False)
            ' All menus are closed while photo mode is on.
            If mMenu.bMenuON Then mMenu.Hide()
            If mControls.bMenuON Then mControls.Hide()
            If mSuits.bMenuON Then mSuits.Hide()

            screenFadeTick()
            scheduledSS()
            Native.Function.Call("HIDE_HELP_TEXT_THIS_FRAME")
            Native.Function.Call("HIDE_HUD_AND_RADAR_THIS_FRAME")
            ' The shutter is blocked until the flash from the last shot has faded out.
            If screenFadeAmount <= 0 Then
                If myControl.isButtonJustPressed(Me.xhkTakePhoto, 0) Then
                    takeAPhoto()
                Else
                    Dim b As Boolean = Game.isKeyPressed(Me.hkTakePhoto)
                    If b AndAlso Not bWasScreenShotDown Then takeAPhoto()
                    bWasScreenShotDown = b
                End If
            End If
        ElseIf bResetTakePhoto Then
            bResetTakePhoto = False
            setTimeScale(1)
            camAux.Direction = Player.Character.Direction
            camRotation = camAux.Rotation
        End If
    End Sub

    ''' <summary>
    ''' No capture happens here. This picks the path, sets the in-process flag and the start time,
    ''' and leaves the capture to scheduledSS. It does nothing while a capture is pending.
    ''' </summary>
    Private Sub takeAPhoto()
        If bTakeAPhotoInProcess Then Exit Sub
        Dim outputPath As String = ".\Scripts\Spiderman Files\Photos\"
        Try
            ' The path is relative to the working directory. After creating it, the code waits 50
            ' ms before checking again.
            If Not System.IO.Directory.Exists(outputPath) Then
                System.IO.Directory.CreateDirectory(outputPath)
                Wait(50)
            End If
            If System.IO.Directory.Exists(outputPath) Then
                ' The name has millisecond resolution and no zero padding, so two shots in the same
                ' second get different names.
                outputPath &= "photo_" & Now.Day & "." & Now.Month & "." & Now.Year & "-" & Now.Hour & "." & Now.Minute & "." & Now.Second & "." & Now.Millisecond & ".jpg"
                photoFileName = outputPath
                Me.bTakeAPhotoInProcess = True
                Me.timeWaitTakeAPhoto = Now
            Else
                Throw New Exception("Error creating directory.")
            End If
        Catch ex As Exception
            ' On failure the in-process flag stays clear, so no capture is scheduled.
            SomeNativeCalls.debugMsg("Error saving file: " & ex.Message, 5000, True, True)
        End Try
    End Sub

    ''' <summary>
    ''' While a capture is pending, each tick hides the help text, HUD and radar, blanks both
    ''' message lines and locks player control. The screenshot is taken once 100 ms have passed.
    ''' </summary>
    Private Sub scheduledSS()
        If Me.bTakeAPhotoInProcess Then
            Me.bDrawHUD = False
            Native.Function.Call("HIDE_HELP_TEXT_THIS_FRAME")
            Native.Function.Call("HIDE_HUD_AND_RADAR_THIS_FRAME")
            msg("", 10)
            msgEx("", 10)
            Player.CanControlCharacter = False
            If Now.Subtract(Me.timeWaitTakeAPhoto).TotalMilliseconds > 100 Then
                Me.bTakeAPhotoInProcess = False
                If Exists(photoSound) Then photoSound.play(True)
                SomeNativeCalls.TakeScreenShot(True, Me.photoFileName)
                Try
                    If System.IO.File.Exists(Me.photoFileName) Then
                        ' Any exception from the file check or the TPhoto constructor is
                        ' swallowed, so the HUD and control are still restored below.
                        Dim ph As New TPhoto(Me.photoFileName)
                    End If
                Catch
                End Try

                Me.bSpiderSenseScreenEffect = False
                ' Setting the amount to 100 starts the white flash in screenFadeTick. With spider
                ' sense cleared, no corona shows during it.
                Me.screenFadeAmount = 100
                Me.bDrawHUD = True
                Player.CanControlCharacter = True
            End If
        End If

    End Sub

End Class
