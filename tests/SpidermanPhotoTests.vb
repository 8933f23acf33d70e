Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>
''' These tests drive the script only through DoTick, DoConsoleCommand and simulated keys, pad
''' buttons and sticks. They read and set its private fields by name through Field and SetField, and
''' check the screen text, the log of native calls and the files the script leaves on disk.
''' </summary>
Public Class SpidermanPhotoTests

    ''' <summary>
    ''' This path is relative, so it resolves against the test's current directory; the script's
    ''' saved photos are looked for here and the viewer test puts its own files here.
    ''' </summary>
    Private Const Photos As String = "Scripts/Spiderman Files/Photos"

    ''' <summary>A fresh world, player and pad; the mod menu answers "add"; the powers are put on from the menu.</summary>
    Private Function Start() As Spiderman
        Host.Reset()
        Dim s As Spiderman = StartSpiderman()
        ' The console command opens the mod menu, and Return picks its first entry, which puts the
        ' powers on.
        s.DoConsoleCommand("spiderman")
        Press(s, Keys.Return)
        Spiderman.msg("", 0)
        Return s
    End Function

    ''' <summary>A polled key held for one tick, then let go for one tick.</summary>
    Private Sub Hold(ByVal s As Spiderman, ByVal k As Keys)
        Game.HeldKeys.Add(k)
        s.DoTick()
        ' The second tick sees the key released, so the next Hold starts from a key-up state.
        Game.HeldKeys.Remove(k)
        s.DoTick()
    End Sub

    ''' <summary>Ticks with the 100 ms timer due each time.</summary>
    Private Sub Ticks100(ByVal s As Spiderman, ByVal n As Integer)
        For i As Integer = 1 To n
            ' Setting the timer to Date.MinValue makes it look long overdue, so the 100 ms work
            ' runs on this tick without waiting real time.
            SetField(s, "timer100Ms", Date.MinValue)
            s.DoTick()
        Next
    End Sub

    <Fact>
    Public Sub PhotoModeKeyTogglesAndTheShutterKeySavesAJpegUnderPhotosThenFlashes()
        Dim s As Spiderman = Start()
        Hold(s, Keys.P)
        Assert.True(Field(s, "bTakePhotoDown"))
        Hold(s, Keys.K)
        ' Control is locked while the capture waits for the hidden HUD.
        Assert.False(Game.LocalPlayer.CanControlCharacter)
        ' The real-time sleep lets the capture's wait for the hidden HUD pass before the next tick
        ' takes the picture.
        Threading.Thread.Sleep(150)
        ' The log is cleared so NativesCalled sees only this tick's calls, and the first DRAW_RECT
        ' is the flash.
        Native.Function.Calls.Clear()
        s.DoTick()
        Dim file As String = IO.Directory.GetFiles(Photos, "photo_*.jpg").Single()
        Dim bytes() As Byte = IO.File.ReadAllBytes(file)
        ' FF D8 is the JPEG start-of-image marker.
        Assert.Equal({&HFF, &HD8}, bytes.Take(2).ToArray())
        ' photos is read from the type, not the instance, and the newest photo is its last entry.
        Dim listed As Object = CType(Field(GetType(Spiderman), "photos"), IList).Cast(Of Object).Last()
        Assert.EndsWith(IO.Path.GetFileName(file), CStr(Field(listed, "filename")))
        Assert.True(Game.LocalPlayer.CanControlCharacter)
        ' The white flash starts fading at once.
        Assert.EndsWith("255, 255, 255, 95)", NativesCalled("DRAW_RECT").First())
    End Sub

    <Fact>
    Public Sub PhotoViewerOpensFromTheMenuWrapsGoesFullScreenDeletesAndClosesOnBack()
        Dim s As Spiderman = Start()
        IO.Directory.CreateDirectory(Photos)
        For i As Integer = 1 To 3
            ' Each file holds only the JPEG marker and one byte, because the test checks counts
            ' and positions, not images.
            IO.File.WriteAllBytes(Photos & "/photo_" & i & ".jpg", {&HFF, &HD8, CByte(i)})
        Next
        s.DoConsoleCommand("spiderman")
        ' Three Down presses and Return choose the fourth menu entry, which opens the photo
        ' viewer.
        Press(s, Keys.Down, Keys.Down, Keys.Down, Keys.Return)
        Assert.Contains("[sprite 640x360]|1 from 3", Screen(s))
        ' From photo 1, Left wraps to the last photo, and Right wraps back to the first.
        Press(s, Keys.Left)
        Assert.Contains("3 from 3", Screen(s))
        Press(s, Keys.Right)
        Assert.Contains("1 from 3", Screen(s))
        ' F swaps the 640x360 sprite for a 1280x720 one, and the second F toggles full screen
        ' again before the delete.
        Press(s, Keys.F)
        Assert.Contains("[sprite 1280x720]|1 from 3", Screen(s))
        Press(s, Keys.F)
        Dim shown As String = Field(Field(s, "actualPhotoOnScreen"), "filename")
        ' Delete held for 3 s deletes the photo shown; the next one takes its place.
        s.DoTick()
        ' Moving the hold's start back 3 s makes the required hold already elapsed, so a single
        ' forced 100 ms tick with Delete down removes the file.
        SetField(s, "timeDeletingPhoto", Now.AddSeconds(-3))
        Game.HeldKeys.Add(Keys.Delete)
        Ticks100(s, 1)
        Game.HeldKeys.Remove(Keys.Delete)
        Assert.False(IO.File.Exists(shown))
        Assert.Equal(2, IO.Directory.GetFiles(Photos).Length)
        Assert.Contains("1 from 2", Screen(s))
        ' Back closes the viewer only; the menu stays.
        Press(s, Keys.Back)
        Dim screenText As String = Screen(s)
        Assert.DoesNotContain("from", screenText)
        Assert.Contains("Spiderman IV", screenText)
    End Sub

    <Fact>
    Public Sub PhotoModeStopsTimeAndPutsTheScriptCameraBehindThePlayerUntilToggledOff()
        Dim s As Spiderman = Start()
        Dim player As Ped = Game.LocalPlayer.Character
        Hold(s, Keys.P)
        s.DoTick()
        Dim cam As Camera = Game.ScriptCamera
        Assert.True(cam.isActive)
        Assert.Equal(0, Game.TimeScale)
        Assert.Equal(1.9, Spiderman.getTimeScale(), 3)
        Dim dist As Single = cam.Position.DistanceTo(player.Position)
        ' The camera must sit 2.5 to 3.5 units from the player, at a lower Y than the player.
        Assert.InRange(dist, 2.5, 3.5)
        Assert.True(cam.Position.Y < player.Position.Y)
        ' The wheel moves the photo camera back.
        Native.Function.MouseWheel = 1
        s.DoTick()
        s.DoTick()
        Assert.True(cam.Position.DistanceTo(player.Position) > dist)
        Hold(s, Keys.P)
        Assert.Equal(1, Game.TimeScale)
        Assert.Null(Game.ScriptCamera)
        ' Turning photo mode off sets the game's time scale back to 1, removes the script camera
        ' and sets the game camera's heading through a native.
        Assert.NotEmpty(NativesCalled("SET_GAME_CAM_HEADING"))
    End Sub

    <Fact>
    Public Sub AimingAtAPedOrVehicleDrawsTheTargetMarkerOverTheCrosshair()
        Dim s As Spiderman = Start()
        Ticks100(s, 1)
        Assert.Equal("[sprite 30x13]", Screen(s))
        Dim p As Ped = World.CreatePed("m_y_thief", New Vector3(0, 6, World.GroundZ))
        ' After ten forced timer ticks, the ped 6 units ahead becomes the target, sky blue, and
        ' its marker of about 61 px is drawn before the crosshair.
        Ticks100(s, 10)
        Assert.Same(p, Field(s, "targetPed"))
        Assert.Equal(Drawing.Color.SkyBlue, Field(s, "targetColor"))
        Assert.Matches("^\[sprite 61\.\d+x61\.\d+\]\|.*\|\[sprite 30x13\]$", Screen(s))
        p.Delete()
        World.CreateVehicle("admiral", New Vector3(0, 10, World.GroundZ))
        ' A vehicle turns the marker orange and makes it smaller, about 39 px.
        Ticks100(s, 10)
        Assert.Equal(Drawing.Color.Orange, Field(s, "targetColor"))
        Assert.Matches("^\[sprite 39\.\d+x39\.\d+\]\|.*\|\[sprite 30x13\]$", Screen(s))
    End Sub

    <Fact>
    Public Sub PadButtonsAndSticksReachTheScriptsActions()
        Dim s As Spiderman = Start()
        Native.Function.HeldButtons.Add(11)
        Native.Function.Sticks = {0, -120, 0, 0}
        ' One tick with button 11 held and the sticks' second axis at -120 must set both the
        ' jump-to-spot flag and the sprint flag.
        s.DoTick()
        Assert.True(Field(s, "bJumpToSpotDown"))
        Assert.True(Field(s, "bSprint"))
        Native.Function.HeldButtons.Clear()
        Native.Function.Sticks = {0, 0, 0, 0}
        ' DPad left toggles photo mode; the right stick turns its camera.
        Native.Function.JustPressedButtons.Add(14)
        s.DoTick()
        Assert.True(Field(s, "bTakePhotoDown"))
        Dim heading As Single = CType(Field(s, "camRotation"), Vector3).Z
        Native.Function.Sticks = {0, 0, 100, 0}
        ' A value of 100 on the third stick axis must lower the photo camera's Z rotation.
        s.DoTick()
        Assert.True(CType(Field(s, "camRotation"), Vector3).Z < heading)
        ' A (just pressed) is the shutter.
        Native.Function.Sticks = {0, 0, 0, 0}
        Native.Function.JustPressedButtons.Add(0)
        s.DoTick()
        Assert.True(Field(s, "bTakeAPhotoInProcess"))
    End Sub

End Class
