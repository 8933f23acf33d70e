Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>Combat, web shots, vehicle tricks, jump to a spot, helicopter ride, spider sense, heal, invincibility, no weapons.</summary>
Public Class SpidermanFightTests

    ''' <summary>A fresh world, the player at the origin facing north, the script started with powers on.</summary>
    Private Function Start() As Spiderman
        ' Reset must come before StartSpiderman so the script reads the fresh game folder.
        Host.Reset()
        Dim s As Spiderman = StartSpiderman()
        ' With default settings the script starts with powers off, so invoking togglePowers here
        ' is what turns them on.
        Run(s, "togglePowers", False)
        Return s
    End Function

    ''' <summary>Frames as the runner plays them, 20 ms apart, until the condition holds (at most n).</summary>
    Private Function Frames(ByVal s As Spiderman, ByVal n As Integer, Optional ByVal cond As Func(Of Boolean) = Nothing) As Boolean
        For i As Integer = 1 To n
            ' The real 20 ms sleep keeps timers that read the clock in step with
            ' World.Advance(20).
            Threading.Thread.Sleep(20)
            World.Advance(20)
            s.DoTick()
            ' The loop returns as soon as cond holds, so n is only a cap. With no cond, all n
            ' frames run and the result is False.
            If cond IsNot Nothing AndAlso cond() Then Return True
        Next
        Return False
    End Function

    ''' <summary>Frames until the script has picked what the camera looks at (its list of candidates
    ''' made due now rather than within a second).</summary>
    Private Function Targets(ByVal s As Spiderman, ByVal cond As Func(Of Boolean)) As Boolean
        ' FieldInfo.SetValue needs a boxed Short for a Short field; a boxed Integer would throw
        ' ArgumentException.
        SetField(s, "counterReloadPossibleTargets", CShort(9))
        ' 30 frames of 20 ms give the target pick about 600 ms.
        Return Frames(s, 30, cond)
    End Function

    Private Function Thief(ByVal x As Single, ByVal y As Single) As Ped
        Return World.CreatePed("m_y_thief", New Vector3(x, y, World.GroundZ))
    End Function

    <Fact>
    Public Sub PunchHitsThePedInFrontAndASecondPunchSoonAfterChainsTheCombo()
        Dim s As Spiderman = Start()
        ' In front, but off the aim line: no target, so the keys punch and kick without a web.
        Dim victim As Ped = Thief(1.5F, 0.9F)
        ' The tick reads Game.HeldKeys, while the key-up is a separate event, so both are raised
        ' as the host would.
        Game.HeldKeys.Add(Keys.R)
        s.DoTick()
        Game.HeldKeys.Remove(Keys.R)
        s.DoKeyUp(Keys.R)
        Assert.NotEmpty(NativesCalled("SET_CHAR_ANIM_SPEED").Where(Function(c) c.Contains("""punch1""")))
        ' punch1 does 25, spread -10..+9 in the attack and -10..+19 in the hit.
        Assert.InRange(victim.Health, 200 - 53, 200 - 5)
        Assert.Equal(Relationship.Hate, victim.Relationships(RelationshipGroup.Player))
        ' The ped is put back in case the punch moved it, so the kick meets it at the same spot.
        victim.Position = New Vector3(1.5F, 0.9F, World.GroundZ)
        Game.HeldKeys.Add(Keys.T)
        s.DoTick()
        Game.HeldKeys.Remove(Keys.T)
        Assert.NotEmpty(NativesCalled("SET_CHAR_ANIM_SPEED").Where(Function(c) c.Contains("""kick2""")))
        ' A comboCounter of 1 after the kick shows the second hit chained onto the first.
        Assert.Equal(1, CInt(Field(s, "comboCounter")))
    End Sub

    <Fact>
    Public Sub PunchAtATargetFiveAwayLeapsToItAndHits()
        Dim s As Spiderman = Start()
        Dim victim As Ped = Thief(0, 5)
        Assert.True(Targets(s, Function() Field(s, "targetPed") Is victim))
        ' The 100 ms timer has just run, so the key is left to the punch rather than a web pull.
        SetField(s, "timer100Ms", Now)
        Game.HeldKeys.Add(Keys.R)
        s.DoTick()
        Game.HeldKeys.Remove(Keys.R)
        Assert.InRange(victim.Health, 200 - 53, 200 - 5)
        ' From the origin to a ped 5 away, ending 0.5 to 2 from it means the player leapt across.
        Assert.InRange(Game.LocalPlayer.Character.Position.DistanceTo(victim.Position), 0.5, 2)
    End Sub

    <Fact>
    Public Sub DisarmKeyAtAnArmedTargetWebsItsGunAway()
        Dim s As Spiderman = Start()
        Dim gunman As Ped = Thief(0, 8)
        ' Ammo plus a selected Uzi is what makes the target count as armed.
        gunman.Weapons.Uzi.Ammo = 100
        gunman.Weapons.Uzi.Select()
        Assert.True(Targets(s, Function() Field(s, "targetPed") Is gunman))
        Game.HeldKeys.Add(Keys.G)
        ' G stays held across up to 10 frames until the gunman is unarmed.
        Assert.True(Frames(s, 10, Function() gunman.Weapons.Current = Weapon.Unarmed))
        Game.HeldKeys.Clear()
        Assert.Single(NativesCalled("STOP_PED_WEAPON_FIRING_WHEN_DROPPED"))
        Assert.NotNull(Game.LocalPlayer.Character.FindAnim("spiderman", "webshoot_push"))
    End Sub

    <Fact>
    Public Sub WebShotThenPunchPullsThePedInAndHitsIt()
        Dim s As Spiderman = Start()
        Dim victim As Ped = Thief(0, 10)
        Assert.True(Targets(s, Function() Field(s, "targetPed") Is victim))
        Game.HeldKeys.Add(Keys.E)
        Game.HeldKeys.Add(Keys.R)
        s.DoTick()
        Game.HeldKeys.Clear()
        Assert.Single(NativesCalled("ON_FIRE_SCREAM"))
        ' The ped started at Y = 10, so a Y below 4 means it was pulled toward the player.
        Assert.True(victim.Position.Y < 4, "pulled in from 10 away")
        ' Health below 50 means more than 150 damage in that one tick.
        Assert.True(victim.Health < 200 - 150, "hit by the heavy punch")
        Assert.False(Game.LocalPlayer.Character.FreezePosition)
    End Sub

    <Fact>
    Public Sub WebStunShotsFlyAtTheTargetAndHurtIt()
        Dim s As Spiderman = Start()
        Dim victim As Ped = Thief(0, 8)
        Assert.True(Targets(s, Function() Field(s, "targetPed") Is victim))
        Game.HeldKeys.Add(Keys.V)
        ' The shot gets up to 60 frames, about 1.2 s, to reach the target.
        Assert.True(Frames(s, 60, Function() victim.Health < 200))
        Game.HeldKeys.Clear()
        Assert.Contains("webshoot_stun", Field(s, "webStunAnim").ToString())
        Assert.Equal(Relationship.Hate, victim.Relationships(RelationshipGroup.Player))
        ' The projectile exists as a world object of that model.
        Assert.True(World.Objects.Exists(Function(o) o.Model.Name = "cj_ld_poolball_16"))
    End Sub

    <Fact>
    Public Sub DisarmKeyBesideACarRipsTheDriverOut()
        Dim s As Spiderman = Start()
        ' The car and its driver sit just beside the player, so the script can find the player
        ' touching the car.
        Dim car As Vehicle = World.CreateVehicle("patriot", New Vector3(1.5F, 1, World.GroundZ))
        Dim driver As Ped = Thief(1.5F, 1)
        driver.Task.WarpIntoVehicle(car, VehicleSeat.Driver)
        ' The counter is set as a Short for the same SetValue type rule as in Targets.
        SetField(s, "counterReloadcarsAroundPlayer", CShort(9))
        ' The Object from Field is returned as the Boolean condition by late-bound conversion.
        Assert.True(Frames(s, 10, Function() Field(s, "isTouchingVehicle")))
        Game.HeldKeys.Add(Keys.G)
        s.DoTick()
        Game.HeldKeys.Clear()
        Assert.Null(driver.CurrentVehicle)
        Assert.Null(car.GetPedOnSeat(VehicleSeat.Driver))
        Assert.Equal(50, driver.Health)
        Assert.True(driver.isRagdoll)
        Assert.Single(NativesCalled("SMASH_CAR_WINDOW"))
        Assert.Single(NativesCalled("DETACH_PED_FROM_WITHIN_CAR"))
    End Sub

    <Fact>
    Public Sub HoldingTheThrowKeyAgainstACarThrowsItForward()
        Dim s As Spiderman = Start()
        Dim car As Vehicle = World.CreateVehicle("patriot", New Vector3(0, 2.8F, World.GroundZ))
        ' The throw prompt is drawn only once the car 2.8 ahead is the picked target.
        Assert.True(Targets(s, Function() Screen(s).Contains("Hold H to throw this vehicle.")))
        Game.HeldKeys.Add(Keys.H)
        s.DoTick()
        Game.HeldKeys.Clear()
        ' The player faces +Y, so the car must fly forward faster than 15 and rise; the message
        ' prints the velocity if this fails.
        Assert.True(car.Velocity.Y > 15 AndAlso car.Velocity.Z > 0, car.Velocity.ToString())
        Assert.Null(Field(s, "vehToThrow"))
    End Sub

    <Fact>
    Public Sub JumpToSpotLeapsToTheGroundAhead()
        Dim s As Spiderman = Start()
        ' A targetGround of Vector3.Zero means no spot has been picked, so the test waits for any
        ' other value.
        Assert.True(Targets(s, Function() CType(Field(s, "targetGround"), Vector3) <> Vector3.Zero))
        Game.HeldKeys.Add(Keys.B)
        Game.HeldKeys.Add(Keys.X)
        Frames(s, 1)
        Game.HeldKeys.Clear()
        ' Ending more than 10 north shows the jump carried the player well ahead of the origin.
        Assert.True(Game.LocalPlayer.Character.Position.Y > 10, Game.LocalPlayer.Character.Position.ToString())
    End Sub

    <Fact>
    Public Sub JumpToSpotAtAHelicopterAboveHangsOnItUntilTheWebKey()
        Dim s As Spiderman = Start()
        Dim heli As Vehicle = World.CreateVehicle("annihilator", New Vector3(0, 25, 25))
        Thief(0, 25).Task.WarpIntoVehicle(heli, VehicleSeat.Driver)
        ' The user looks up at it.
        Game.GameCamera.Rotation = New Vector3(32, 0, 0)
        Try
            Assert.True(Targets(s, Function() Field(s, "targetVeh") Is heli))
            Game.HeldKeys.Add(Keys.B)
            Game.HeldKeys.Add(Keys.X)
            s.DoTick()
            Game.HeldKeys.Clear()
        Finally
            Game.GameCamera.Rotation = Vector3.Zero
        End Try
        Assert.Same(heli, Field(s, "helicopterHangOn"))
        Frames(s, 3)
        Dim p As Ped = Game.LocalPlayer.Character
        Assert.NotNull(p.FindAnim("spiderman", "swing"))
        ' The player must hang within 4 of the helicopter and below it.
        Assert.True(p.Position.DistanceTo(heli.Position) < 4 AndAlso p.Position.Z < heli.Position.Z)
        Game.HeldKeys.Add(Keys.E)
        Frames(s, 1)
        Game.HeldKeys.Clear()
        Assert.Null(Field(s, "helicopterHangOn"))
    End Sub

    <Fact>
    Public Sub SpiderSenseMarksArmedPedsAndWarnsOnlyAwayFromTheLastWarningPlace()
        Dim s As Spiderman = Start()
        ' An armed ped 5 away, within sense range of the player.
        Dim near As Ped = Thief(5, 0)
        near.Weapons.Uzi.Ammo = 100
        near.Weapons.Uzi.Select()
        ' Up to 50 frames for the script to mark the armed ped with a blip.
        Assert.True(Frames(s, 50, Function() World.Blips.Exists(Function(b) b.Owner Is near AndAlso b.Exists())))
        Assert.Equal("Enemy", World.Blips.Find(Function(b) b.Owner Is near).Name)
        ' Still at the first warning place (the origin): no sound or flash.
        Assert.Empty(NativesCalled("DRAW_RECT"))
        ' Moving 60 away from the first warning place makes a new warning allowed.
        Game.LocalPlayer.Character.Position = New Vector3(60, 0, World.GroundZ)
        ' The new gunman stands 5 from the player's new position.
        Dim far As Ped = Thief(65, 0)
        far.Weapons.AnyHandgun.Ammo = 20
        far.Weapons.AnyHandgun.Select()
        Assert.True(Frames(s, 50, Function() NativesCalled("DRAW_RECT").Any()))
        Assert.True(World.Blips.Exists(Function(b) b.Owner Is far))
        Assert.True(Field(s, "bSpiderSenseScreenEffect"))
    End Sub

    <Fact>
    Public Sub PowersHealThePlayerSlowlyUpTo400()
        Dim s As Spiderman = Start()
        Dim p As Ped = Game.LocalPlayer.Character
        p.Health = 300
        Frames(s, 60)
        ' Starting at 300, 60 frames (about 1.2 s) may add at most 20 health.
        Assert.InRange(p.Health, 301, 320)
        p.Health = 400
        Frames(s, 20)
        ' At 400 the health stays put, so healing never goes above it.
        Assert.Equal(400, p.Health)
    End Sub

    <Fact>
    Public Sub InvincibleMenuItemMakesThePlayerInvincibleAndBack()
        Dim s As Spiderman = Start()
        Dim p As Ped = Game.LocalPlayer.Character
        s.DoConsoleCommand("spiderman")
        ' Down moves the highlight from Powers to Invincible, and Enter selects it.
        s.DoKeyDown(Keys.Down)
        s.DoKeyDown(Keys.Enter)
        Assert.Contains("Invincible mode On...", Screen(s))
        ' The invincibility is applied on the frames that follow, not on the key press.
        Frames(s, 6)
        Assert.True(p.Invincible)
        s.DoConsoleCommand("spiderman")
        ' The reopened menu keeps its highlight on Invincible, so Enter turns it off again.
        s.DoKeyDown(Keys.Enter)
        Assert.False(p.Invincible)
        Frames(s, 6)
        Assert.False(p.Invincible)
    End Sub

    <Fact>
    Public Sub PowersTakeThePlayersWeaponAway()
        Dim s As Spiderman = Start()
        Dim p As Ped = Game.LocalPlayer.Character
        p.Weapons.AnyHandgun.Ammo = 20
        p.Weapons.AnyHandgun.Select()
        ' Over six frames with powers on, the selected handgun is taken away.
        Frames(s, 6)
        Assert.Equal(Weapon.Unarmed, p.Weapons.Current)
        Assert.NotEmpty(NativesCalled("GIVE_DELAYED_WEAPON_TO_CHAR"))
    End Sub

End Class
