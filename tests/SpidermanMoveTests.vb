Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>Web swing, wall crawl and vault, jumps and landings, air attack, and the moves on foot.</summary>
Public Class SpidermanMoveTests

    ''' <summary>A fresh world, the player standing at pos facing north, the script started with powers on.</summary>
    Private Function Start(ByVal pos As Vector3) As Spiderman
        Host.Reset()
        Dim s As Spiderman = StartSpiderman()
        Run(s, "togglePowers", False)
        Game.LocalPlayer.Character.Position = pos
        Return s
    End Function

    ''' <summary>Ticks as the host does, 10 ms apart, until the condition holds (at most n ticks).</summary>
    Private Function TickUntil(ByVal s As Spiderman, ByVal n As Integer, ByVal cond As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To n
            s.DoTick()
            If cond() Then Return True
            Threading.Thread.Sleep(10)
            World.Advance(10)
        Next
        Return False
    End Function

    Private Function Playing(ByVal name As String) As Boolean
        Return Game.LocalPlayer.Character.FindAnim("spiderman", name) IsNot Nothing
    End Function

    <Fact>
    Public Sub WebSwingKeyInFrontOfABuildingJumpsShootsAWebAndSwingsTowardIt()
        ' The stand-in's block stands north: walls from Y 160, roof at 35.
        Dim s As Spiderman = Start(New Vector3(0, 130, World.GroundZ))
        Dim p As Ped = Game.LocalPlayer.Character
        Game.HeldKeys.Add(Keys.X)
        Assert.True(TickUntil(s, 40, Function() Field(s, "bWebSwingInProcess")))
        Assert.True(Playing("swing"))
        Assert.True(World.Objects.Exists(Function(o) o.Model.Name = "gb_comb01" AndAlso o.AttachedTo Is p AndAlso o.Visible))
        Assert.True(p.Position.Z > World.GroundZ + 2)
        TickUntil(s, 15, Function() False)
        Assert.True(p.Velocity.Y > 5, "swings north, toward the building")
    End Sub

    <Fact>
    Public Sub WebSwingLooksPastALowLedgeOnTheLeftForTheRoofBeyond()
        Dim ledge As New Building(-30, 5, -1, 15, World.GroundZ + 2)
        Dim block As New Building(-30, 40, 30, 60, 35)
        World.Buildings.Add(ledge)
        World.Buildings.Add(block)
        Try
            Dim s As Spiderman = Start(New Vector3(0, 0, World.GroundZ))
            Game.HeldKeys.Add(Keys.X)
            Assert.True(TickUntil(s, 40, Function() Field(s, "bWebSwingInProcess")))
        Finally
            World.Buildings.Remove(ledge)
            World.Buildings.Remove(block)
        End Try
    End Sub

    <Fact>
    Public Sub TouchingAWallInTheAirHoldsOnCrawlsUpWithForwardAndVaultsOverTheTop()
        Dim s As Spiderman = Start(New Vector3(0, 159.8F, 31))
        Dim p As Ped = Game.LocalPlayer.Character
        Assert.True(TickUntil(s, 40, Function() Field(s, "playerInWall")))
        Game.HeldKeys.Add(Keys.W)
        Assert.True(TickUntil(s, 10, Function() Playing("crawl_up")))
        Assert.True(p.Velocity.Z > 2)
        ' Over the roof (35) the wall is gone: the vault lifts the player over the top.
        Assert.True(TickUntil(s, 200, Function() Not Field(s, "playerInWall")))
        Assert.True(p.Position.Z > 38)
        Assert.True(p.Position.Y > 160)
    End Sub

    <Fact>
    Public Sub JumpKeyLaunchesHighAndAFallEndsInALandingWithoutRagdoll()
        Dim s As Spiderman = Start(New Vector3(0, 0, World.GroundZ))
        Dim p As Ped = Game.LocalPlayer.Character
        Game.HeldKeys.Add(Keys.Space)
        s.DoTick()
        Assert.True(p.Velocity.Z >= 14, "a super jump: 15 up")
        Assert.True(Playing("jump1_launch0"))
        ' Holding the key does not jump again in the air.
        TickUntil(s, 5, Function() False)
        Assert.True(p.Velocity.Z < 15)
        Game.HeldKeys.Clear()
        ' A fall from height: the mid-air pose, no ragdoll, then the landing.
        p.Position = New Vector3(0, 0, 14)
        p.Velocity = New Vector3(0, 0, -8)
        Threading.Thread.Sleep(110)
        Assert.True(TickUntil(s, 20, Function() Playing("jump1_launch")))
        Assert.True(p.PreventRagdoll)
        Assert.True(TickUntil(s, 150, Function() Playing("land0") OrElse Playing("land")))
    End Sub

    <Fact>
    Public Sub PunchInTheAirWithATargetPullsThePlayerOntoItAndHitsIt()
        ' The target stands on the roof's edge (35); the player is in the air off the wall.
        Dim s As Spiderman = Start(New Vector3(0, 152, 36.5F))
        Dim p As Ped = Game.LocalPlayer.Character
        Dim victim As Ped = World.CreatePed("m_y_thief", New Vector3(0, 161, 35))
        victim.Health = 300 ' over 200: never ragdolled and pulled (a 50% roll otherwise)
        p.Velocity = New Vector3(0, 0, -1)
        s.DoTick()
        SetField(s, "targetPed", victim)
        Game.HeldKeys.Add(Keys.R)
        s.DoTick()
        ' The air attack's hit (400, -10 to +19) comes first; a punch may follow while R is held.
        Dim hit() As String = NativesCalled("damage_char").First().Split("(,)".ToCharArray())
        Assert.Equal("#" & victim.Id, hit(1))
        Assert.InRange(CInt(hit(2)), 390, 419)
        Assert.True(p.Position.DistanceTo(victim.Position) < 2.5)
    End Sub

    <Fact>
    Public Sub MoveKeysPickIdleWalkSprintAndCrawl()
        Dim s As Spiderman = Start(New Vector3(0, 0, World.GroundZ))
        s.DoTick()
        Assert.True(Playing("idle_normal"))
        Game.HeldKeys.Add(Keys.W)
        s.DoTick()
        Assert.True(Playing("walk"))
        Game.HeldKeys.Add(Keys.ShiftKey)
        s.DoTick()
        Assert.True(Playing("sprint"))
        Game.HeldKeys.Remove(Keys.ShiftKey)
        Game.HeldKeys.Add(Keys.C)
        Assert.True(TickUntil(s, 10, Function() Playing("crawl")))
        Assert.False(Playing("walk"))
    End Sub

End Class
