Imports GTA
Imports Xunit

''' <summary>
''' Tests of the RandomCrimes script. Each test starts from Host.Reset, so the world lists, the
''' recorded native calls and the working folder are fresh. The assembly turns off parallel test
''' runs, which matters because World and Native.Function hold state that every test shares.
''' </summary>
Public Class RandomCrimesTests

    ''' <summary>
    ''' Unlike the Spiderman tests, the script is built directly after the reset, with no mod-menu
    ''' reply set up first.
    ''' </summary>
    Private Function Start() As RandomCrimes
        Host.Reset()
        Return New RandomCrimes()
    End Function

    <Fact>
    Public Sub StartChecksTheGameWritesSettingsAndSchedulesTheFirstCrime()
        Dim rc As RandomCrimes = Start()
        ' Host.Field reads a private field through reflection and returns it as an Object, and
        ' Assert.True gets its Boolean by late-bound conversion.
        Assert.True(Field(rc, "bModOK"))
        ' Assert.Single fails if no call, or more than one call, starting "IS_NETWORK_SESSION("
        ' was recorded during construction.
        Assert.Single(NativesCalled("IS_NETWORK_SESSION"))
        ' The relative path resolves inside the temp copy of the game folder that Reset made
        ' current, so this file comes from this construction.
        Dim ini As String = IO.File.ReadAllText(IO.Path.Combine("Scripts", "RandomCrimes.ini"))
        Assert.Contains("[hotkeys]", ini)
        Assert.Contains("[xbox_buttons]", ini)
        Dim due As Double = Field(rc, "timeStartNewCrime")
        ' Both bounds are inclusive, so the due time must lie from 120000 through 299999.
        Assert.InRange(due, 120000, 299999)
        ' Nothing starts before the first crime is due.
        rc.DoTick()
        ' With World.Peds emptied by Reset, any ped here would mean a crime started too early.
        Assert.Empty(World.Peds)
    End Sub

    <Fact>
    Public Sub CrimeOneSeatsADriverInANearbyCarWithTwoOrThreeArmedPassengersInAGroup()
        Dim rc As RandomCrimes = Start()
        ' Cars all round, so one is within 50 of wherever the driver spawns.
        For a As Integer = 0 To 15
            ' There are sixteen headings 22.5 degrees apart (16 × 22.5 = 360) on a circle of
            ' radius 50 at ground height.
            World.CreateVehicle("admiral", Helper.HeadingToDirection(a * 22.5F) * 50 + Vector3.WorldUp * World.GroundZ)
        Next
        Run(rc, "createRandomCrime1")
        ' The count staying at 16 shows that crime one used an existing car and spawned none.
        Assert.Equal(16, World.Vehicles.Count)
        ' The crime's driver is taken to be the first ped created, since Reset left World.Peds
        ' empty.
        Dim driver As Ped = World.Peds(0)
        Dim nearCar As Vehicle = driver.CurrentVehicle
        Assert.NotNull(nearCar)
        Assert.Same(driver, nearCar.GetPedOnSeat(VehicleSeat.Driver))
        ' Every ped after the driver is checked as a passenger.
        Dim passengers As List(Of Ped) = World.Peds.Skip(1).ToList()
        Assert.InRange(passengers.Count, 2, 3)
        Assert.All(passengers, Sub(p)
                                   Assert.Same(nearCar, p.CurrentVehicle)
                                   Assert.True(p.Weapons.Current = Weapon.SMG_Uzi OrElse p.Weapons.Current = Weapon.SMG_MP5)
                                   Assert.True(p.Enemy)
                               End Sub)
        ' The last group is the one crime one made. Assert.Equal on two sequences compares them in
        ' order, so the members must follow the leader in creation order.
        Dim g As Group = World.Groups.Last()
        Assert.Same(passengers(0), g.Leader)
        Assert.Equal(passengers.Skip(1), g.Members)
    End Sub

    <Fact>
    Public Sub CrimeOneLeavesCarsWithADriverToThem()
        Dim rc As RandomCrimes = Start()
        Dim drivers As New List(Of Ped)
        For a As Integer = 0 To 15
            Dim car As Vehicle = World.CreateVehicle("admiral", Helper.HeadingToDirection(a * 22.5F) * 50 + Vector3.WorldUp * World.GroundZ)
            drivers.Add(World.CreatePed("m_y_thief", car.Position))
            ' Every car now has a driver, so none of them is free for the crime.
            drivers.Last().Task.WarpIntoVehicle(car, VehicleSeat.Driver)
        Next
        Run(rc, "createRandomCrime1")
        Assert.All(drivers, Sub(d) Assert.Same(d, d.CurrentVehicle.GetPedOnSeat(VehicleSeat.Driver)))
        ' The 16 drivers fill indexes 0 to 15, so index 16 is the crime's driver, who must be in a
        ' newly made patriot.
        Assert.Equal("patriot", World.Peds(16).CurrentVehicle.Model.Name)
    End Sub

    <Fact>
    Public Sub CrimeOneMakesAPatriotWhenNoCarIsNear()
        Dim rc As RandomCrimes = Start()
        Run(rc, "createRandomCrime1")
        ' Single fails unless exactly one vehicle exists: the patriot the crime made.
        Assert.Equal("patriot", World.Vehicles.Single().Model.Name)
        Assert.Same(World.Vehicles(0), World.Peds(0).CurrentVehicle)
    End Sub

    <Fact>
    Public Sub CrimeTwoPutsARiderAndAPassengerOnEachOfTwoOrThreeBikes()
        Dim rc As RandomCrimes = Start()
        ' A bike with a rider is not taken; a car is never taken.
        Dim busy As Vehicle = World.CreateVehicle("pcj", New Vector3(10, 0, World.GroundZ))
        World.CreatePed("m_y_thief", busy.Position).Task.WarpIntoVehicle(busy, VehicleSeat.Driver)
        World.CreateVehicle("admiral", New Vector3(12, 0, World.GroundZ))
        Run(rc, "createRandomCrime2")
        ' Skip(2) drops the occupied bike and the admiral, which were created first, leaving only
        ' the bikes the crime made.
        Dim bikes As List(Of Vehicle) = World.Vehicles.Skip(2).ToList()
        Assert.InRange(bikes.Count, 2, 3)
        Assert.All(bikes, Sub(v)
                              Assert.True(v.Model.isBike)
                              Assert.NotNull(v.GetPedOnSeat(VehicleSeat.Driver))
                              Assert.NotNull(v.GetPedOnSeat(VehicleSeat.RightFront))
                          End Sub)
        ' criminalDriversList must hold one entry per new bike.
        Assert.Equal(bikes.Count, CType(Field(rc, "criminalDriversList"), List(Of Ped)).Count)
    End Sub

    <Fact>
    Public Sub CrimeThreeSendsSevenToTwelveArmedGangMembersOnAKillingSpree()
        Dim rc As RandomCrimes = Start()
        Run(rc, "createRandomCrime3")
        Assert.InRange(World.Peds.Count, 7, 12)
        Assert.All(World.Peds, Sub(p)
                                   Assert.Equal("killing spree", p.TaskName)
                                   Assert.NotEqual(Weapon.Unarmed, p.Weapons.Current)
                                   Assert.Null(p.CurrentVehicle)
                                   Assert.Equal(Relationship.Hate, p.Relationships(RelationshipGroup.Player))
                               End Sub)
        ' Crime three spawns no vehicles; its gang stays on foot.
        Assert.Empty(World.Vehicles)
    End Sub

    <Fact>
    Public Sub EnemyBlipsGoWhenTheCriminalDiesOrIsOver200Away()
        Dim rc As RandomCrimes = Start()
        Run(rc, "createRandomCrime3")
        ' Each spawned ped gets exactly one blip.
        Assert.Equal(World.Peds.Count, World.Blips.Count)
        Assert.All(World.Blips, Sub(b)
                                    Assert.Equal(BlipColor.Red, b.Color)
                                    Assert.Equal("Enemy", b.Name)
                                End Sub)
        Dim dead As Ped = World.Peds(0), far As Ped = World.Peds(1), near As Ped = World.Peds(2)
        dead.Health = 0
        ' This puts the ped 250 from the player at the origin, past the 200 limit in the test's
        ' name.
        far.Position = New Vector3(250, 0, World.GroundZ)
        rc.DoTick()
        ' Find must still return the blip, or Exists() would be called on Nothing. A removed blip
        ' therefore stays in World.Blips and is told apart only by Exists().
        Assert.False(World.Blips.Find(Function(b) b.Owner Is dead).Exists())
        Assert.False(World.Blips.Find(Function(b) b.Owner Is far).Exists())
        Assert.True(World.Blips.Find(Function(b) b.Owner Is near).Exists())
        Assert.False(dead.bMission)
        Assert.True(near.bMission)
    End Sub

    <Fact>
    Public Sub GetawayDriversAreSentFarAwayAndDeadOnesReleasedWithTheirCars()
        Dim rc As RandomCrimes = Start()
        Run(rc, "createRandomCrime1")
        Dim driver As Ped = World.Peds(0)
        Dim car As Vehicle = driver.CurrentVehicle
        ' The 600 ms sleep is longer than the 500 ms retask interval, so this tick may task the
        ' driver.
        Threading.Thread.Sleep(600)
        rc.DoTick()
        Dim dest As Vector3 = Field(rc, "crimeDestinationPos")
        ' DistanceTo2D ignores height; the driver starts near the origin.
        Assert.True(dest.DistanceTo2D(driver.Position) > 900)
        Assert.Single(NativesCalled("TASK_CAR_MISSION_COORS_TARGET"))
        Assert.True(driver.Task.AlwaysKeepTask)
        ' At most one retask each 500 ms.
        rc.DoTick()
        ' The second tick comes at once, inside the 500 ms, so the count stays at one.
        Assert.Single(NativesCalled("TASK_CAR_MISSION_COORS_TARGET"))
        ' The car is marked here so the test can see it released with its driver.
        car.bMission = True
        ' A negative health stands for a dead driver.
        driver.Health = -1
        rc.DoTick()
        Assert.False(driver.bMission)
        Assert.False(car.bMission)
        Assert.Empty(CType(Field(rc, "criminalDriversList"), List(Of Ped)))
    End Sub

    <Fact>
    Public Sub BikeRidersDriveToTheDestination()
        Dim rc As RandomCrimes = Start()
        Run(rc, "createRandomCrime2")
        Threading.Thread.Sleep(600)
        rc.DoTick()
        ' Bikes are not sent through the car-mission native.
        Assert.Empty(NativesCalled("TASK_CAR_MISSION_COORS_TARGET"))
        ' Every rider, not only the first, in the same tick.
        Dim riders As List(Of Ped) = Field(rc, "criminalDriversList")
        Assert.InRange(riders.Count, 2, 3)
        Assert.All(riders, Sub(p) Assert.StartsWith("drive to", p.TaskName))
    End Sub

    <Fact>
    Public Sub MessagesShowOnScreenForTheirTime()
        Dim rc As RandomCrimes = Start()
        RandomCrimes.msg("Crime reported", 300)
        ' Screen draws one frame and joins its lines with "|", so a single message is its text
        ' alone.
        Assert.Equal("Crime reported", Screen(rc))
        Threading.Thread.Sleep(400)
        ' After 400 ms, past the 300 given to msg, the frame draws nothing.
        Assert.Equal("", Screen(rc))
    End Sub

End Class
