' Spawns hostile armed criminals near the player from time to time, either in vehicles that drive
' toward a shared street destination or on foot on a killing spree, and follows them until they
' die, vanish or leave range. The constructor checks the session type, seeds the random generator
' and schedules the first crime 2 to 5 minutes out. Each 200 ms tick then runs the TEnemy blip
' checks, the crime scheduler and the driver cleanup and retask pass, in that order. Spawned peds
' are shared through enemyList, criminalsList (every spawned ped) and criminalDriversList (drivers
' only), and all drivers steer toward the single crimeDestinationPos.
Imports GTA
Imports GTA.Native

''' <summary>
''' Inheriting Script gives the class a Tick event fired at Interval and the Wait call, which the
''' spawn code uses to pause while a ped is warped into a seat.
''' </summary>
Public Class RandomCrimes : Inherits Script

    'Global variables, mod related
    Dim bModOK As Boolean = False
    ''' <summary>
    ''' Shared generator for crime timing, crime type, model, seat count and weapon picks.
    ''' </summary>
    Private Shared TRandom As Random
    ''' <summary>
    ''' Native helper object, used for settings, the script name and for releasing peds and vehicles
    ''' through NoLongerNeededSafely.
    ''' </summary>
    Private Shared myNative As SomeNativeCalls
    Private Shared OH As ObjectsHandler
    Private Shared myControl As XControls

    'Global variables, script specific
    Private Shared DisplayMessage As New SomeNativeCalls.TDisplayMsg
    ''' <summary>
    ''' Shared by every TEnemy: the TEnemy constructor adds to it, TEnemy.remove takes entries out,
    ''' and general_tick walks it to run each entry's tick.
    ''' </summary>
    Private Shared enemyList As New List(Of TEnemy)
    ''' <summary>
    ''' Set by modMenuAdded, which ends the one-second retry loop in waitForModMenuResponse early.
    ''' </summary>
    Private bAddedToModsList As Boolean = False
    ''' <summary>
    ''' Filled on the first call to pickACriminalModel and reused afterwards.
    ''' </summary>
    Dim criminalModels As New List(Of GTA.Model)()
    ''' <summary>
    ''' Filled on the first call to pickABikeModel and reused afterwards.
    ''' </summary>
    Dim bikesList As New List(Of GTA.Model)()

    'Constructor
    Public Sub New()

        'Set tick interval
        Me.Interval = 200

        'Create random generator
        TRandom = New Random(Now.Millisecond)
        ' TRandom.Next(10, 100) returns 10 to 99, so this pause lasts 110 to 199 ms.
        Wait(100 + TRandom.Next(10, 100))

        'Get my Hash
        SomeNativeCalls.getMyHash()
        Wait(300)

        'Check if is online
        bModOK = Not (Native.Function.Call(Of Boolean)("IS_NETWORK_SESSION") AndAlso Not Native.Function.Call(Of Boolean)("IS_PARTY_MODE") AndAlso Not Native.Function.Call(Of Boolean)("IS_IN_LAN_MODE"))
        ' Replaces the generator built before the two waits with one seeded from the current
        ' millisecond.
        TRandom = New Random(Now.Millisecond)
        myNative = New SomeNativeCalls
        myControl = New XControls
        ' When the session check fails, the settings defaults and the first crime timer are
        ' skipped, and every handler below returns at once on bModOK, so the script stays idle.
        If Not bModOK Then
            Return
        End If


        'Set to default
        myNative.mainSettings.settingsGetString("Help", "hotkeys", "http://modhelp.example/2014/04/how-to-customize-keyboard-controls.html", True)
        myNative.mainSettings.settingsGetString("Help", "xbox_buttons", "http://modhelp.example/2014/04/how-to-customize-xbox-controlls.html", True)

        'Others
        timeStartNewCrime = TRandom.Next(120000, 300000)
        timeSinceLastRandomCrime = Now

    End Sub

    'Mod menu
    Private Sub waitForModMenuResponse()
        'Wait for the mod menu to add this script
        Try
            GUID = New Guid("")
            Dim ti As Date = Now
            ' Resends the add command every 100 ms for at most 1000 ms, stopping sooner once
            ' modMenuAdded has set bAddedToModsList.
            While Not bAddedToModsList AndAlso Now.Subtract(ti).TotalMilliseconds < 1000
                SendScriptCommand("54934b85-ffff-ffff-ffff-1051db2f6b29", "add", GUID.ToString, myNative.getScriptName, "")
                Wait(100)
            End While
        Catch ex As Exception
            SomeNativeCalls.debugMsg(myNative.getScriptName & " error adding menu item: " & ex.Message, 5000, True, True)
        End Try
    End Sub
    ''' <summary>
    ''' Only flags that the add command was acknowledged; nothing else reads the parameters.
    ''' </summary>
    Private Sub modMenuAdded(ByVal sender As GTA.Script, ByVal [Parameter] As GTA.ObjectCollection)
        bAddedToModsList = True
    End Sub
    Private Sub mainMenuShow(ByVal sender As GTA.Script, ByVal [Parameter] As GTA.ObjectCollection)
    End Sub
    Private Sub mainMenuClose(ByVal sender As GTA.Script, ByVal [Parameter] As GTA.ObjectCollection)
    End Sub

    'Display basic text-overlay messages
    Public Shared Sub msg(ByVal smsg As String, ByVal time As Integer)
        ' Queues the text; it shows up on the next frames drawn through GraphicsEventHandler.
        DisplayMessage.Display(smsg, time)
    End Sub
    Private Sub msgEx(ByVal smsg As String, ByVal time As Integer)
        ' Prints straight away through a native call, skipping the DisplayMessage queue.
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
    End Sub

    'Input
    Private Sub keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyDown
        'Exit if bad environment
        If Not bModOK Then
            Return
        End If

        ' fakeKeyDown does nothing beyond its own environment check, so key presses have no
        ' effect.
        fakeKeyDown(e.Key)

    End Sub
    Private Sub fakeKeyDown(ByVal key As Windows.Forms.Keys)
        'Exit if bad environment
        If Not bModOK Then
            Return
        End If

    End Sub
    Private Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyUp
        'Exit if bad environment
        If Not bModOK Then
            Return
        End If

    End Sub

    'Main routine
    Private Sub general_tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Tick
        'Exit if bad environment
        If Not bModOK Then
            Return
        End If

        'Process enemy detection
        For indx As Short = enemyList.Count - 1 To 0 Step -1
            ' Errors are swallowed per entry so one broken enemy doesn't stop the others or the
            ' crime routines below.
            Try
                enemyList.Item(indx).tick()
            Catch ex As Exception

            End Try
        Next

        'Random car chase
        startRandomCrimeTick()
        ' Runs after the scheduler, so drivers spawned in this tick can be tasked in the same tick
        ' if the 500 ms retask window has already passed.
        crimeTick()

    End Sub
    Private Sub console_CMD(ByVal sender As Object, ByVal e As ConsoleEventArgs) Handles Me.ConsoleCommand

        'Exit if bad environment
        If Not bModOK Then
            Return
        End If

        If (e.Command = "?") Then
        End If

    End Sub
    ''' <summary>
    ''' Not gated by bModOK, so queued messages are drawn even when the session check failed.
    ''' </summary>
    Private Sub GraphicsEventHandler(ByVal sender As System.Object, ByVal e As GTA.GraphicsEventArgs) Handles MyBase.PerFrameDrawing

        'Handle display text messages
        DisplayMessage.Tick(e)

    End Sub

    'RANDOM CAR CHASE
    Dim timeSinceLastRandomCrime As Date
    ''' <summary>
    ''' Delay in milliseconds before the next crime, rolled again each time a crime starts.
    ''' </summary>
    Dim timeStartNewCrime As Double

    ''' <summary>
    ''' Picks uniformly among 15 models; Next(0, Count) excludes the upper bound, so the index is 0
    ''' to 14.
    ''' </summary>
    Private Function pickACriminalModel() As GTA.Model
        If criminalModels.Count = 0 Then
            criminalModels.Add(New GTA.Model("m_y_gjam_lo_01")) '[good aim]
            criminalModels.Add(New GTA.Model("m_y_gjam_lo_02")) '[good aim]
            criminalModels.Add(New GTA.Model("m_y_galb_lo_01")) 'good
            criminalModels.Add(New GTA.Model("m_y_galb_lo_02")) 'good
            criminalModels.Add(New GTA.Model("m_y_galb_lo_03")) 'good
            criminalModels.Add(New GTA.Model("m_y_gbik_lo_01")) 'good
            criminalModels.Add(New GTA.Model("m_y_gbik02_lo_02")) 'good
            criminalModels.Add(New GTA.Model("m_y_giri_lo_01")) 'good
            criminalModels.Add(New GTA.Model("m_y_giri_lo_02")) '[good aim]
            criminalModels.Add(New GTA.Model("m_y_gkor_lo_01")) 'latino
            criminalModels.Add(New GTA.Model("m_y_gkor_lo_02")) 'latino
            criminalModels.Add(New GTA.Model("m_y_glat_lo_01")) 'good
            criminalModels.Add(New GTA.Model("m_y_glat_lo_02")) 'good
            criminalModels.Add(New GTA.Model("m_y_gmaf_lo_01")) 'mafia
            criminalModels.Add(New GTA.Model("m_y_gmaf_lo_02")) 'mafia
        End If
        Return criminalModels.Item(TRandom.Next(0, criminalModels.Count))
    End Function

    ''' <summary>
    ''' Same lazy fill as pickACriminalModel, over 4 bike models, giving an index of 0 to 3.
    ''' </summary>
    Private Function pickABikeModel() As GTA.Model
        If bikesList.Count = 0 Then
            bikesList.Add(New GTA.Model("nrg900")) 'good
            bikesList.Add(New GTA.Model("zombieb")) 'good
            bikesList.Add(New GTA.Model("pcj")) 'good
            bikesList.Add(New GTA.Model("sanchez")) 'good
        End If
        Return bikesList.Item(TRandom.Next(0, bikesList.Count))
    End Function

    ''' <summary>
    ''' Spawns one armored driver, seats it in the first driverless vehicle within 50 units or else
    ''' in a new patriot on the nearest street, then adds 2 or 3 grouped passengers to that vehicle;
    ''' on failure the driver is released and the method returns.
    ''' </summary>
    Private Sub createRandomCrime1()
        'this = platoon style, 2 veicles, 1st car, 2nd patriot 3-4 criminals
        Dim xpoint As Vector3 = GTA.World.GetNextPositionOnPavement(Player.Character.Position.ToGround.Around(50.0F))

        'safety
        If xpoint.DistanceTo2D(Player.Character.Position) > 180.0F Then Return
        ' Requests collision at the spawn point before the ped is created there.
        World.TriggerCollisionsAt(xpoint)
        Dim ped1 As GTA.Ped = GTA.World.CreatePed(pickACriminalModel, xpoint)

        If Exists(ped1) Then
            Try
                ' The driver goes into both lists: criminalDriversList so crimeTick keeps giving
                ' it driving tasks, criminalsList so the general cleanup also covers it.
                criminalsList.Add(ped1)
                criminalDriversList.Add(ped1)
                ' The TEnemy constructor registers itself in enemyList and attaches the map blip,
                ' so the local variable is never read again.
                Dim enemy1 As New TEnemy(ped1)
                ' Marks the ped as a mission character; crimeTick later hands it back through
                ' NoLongerNeededSafely once it is dead or gone.
                ped1.BecomeMissionCharacter()
                ' Raises maximum health to 300 and fills it, with 200 armor on top, so these
                ' criminals outlast ordinary peds.
                ped1.MaxHealth = 300
                ped1.Health = 300
                ped1.Armor = 200
                ped1.Enemy = True
                ped1.Task.ClearAllImmediately()
                ped1.Weapons.Uzi.Ammo = 500
                ped1.Weapons.Uzi.Select()
                ped1.CanSwitchWeapons = False
                ped1.WantedByPolice = True
                ped1.RelationshipGroup = RelationshipGroup.Criminal

                Native.Function.Call("SET_CHAR_DROWNS_IN_SINKING_VEHICLE", ped1, True)
                Native.Function.Call("SET_CHAR_DROWNS_IN_WATER", ped1, True)
                'find a valid car AROUND XXX
                Dim bCarSeatedAround As Boolean = False
                ' Takes the first existing vehicle within 50 units with no driver, whatever its type.
                Dim vcars() As GTA.Vehicle = World.GetVehicles(ped1.Position, 50.0F)
                For indx = 0 To vcars.Length - 1
                    Dim car As GTA.Vehicle = vcars(indx)
                    If Exists(car) AndAlso Not Exists(car.GetPedOnSeat(GTA.VehicleSeat.Driver)) Then
                        ped1.Task.WarpIntoVehicle(car, GTA.VehicleSeat.Driver)
                        Dim ts As Date = Now
                        ' Polls every 10 ms for at most 500 ms; Wait yields to the game so the
                        ' warp can finish in the meantime.
                        While Not ped1.isSittingInVehicle(car) AndAlso Now.Subtract(ts).TotalMilliseconds <= 500
                            Wait(10)
                        End While
                        ' Marked as seated even when the 500 ms ran out; in that case the
                        ' CurrentVehicle check further down releases the ped and ends the crime.
                        bCarSeatedAround = True
                        Exit For
                    End If
                Next
                'create a car
                If Not bCarSeatedAround Then
                    ' Looks for a street point near a spot up to 10 units from the driver, so the
                    ' new vehicle spawns on a road.
                    Dim newxpoint As GTA.Vector3 = GTA.World.GetNextPositionOnStreet(ped1.Position.Around(10.0F))
                    World.TriggerCollisionsAt(newxpoint)
                    Dim newCar As GTA.Vehicle = GTA.World.CreateVehicle("patriot", newxpoint)
                    If Exists(newCar) Then
                        newCar.PlaceOnGroundProperly()
                        ped1.Task.WarpIntoVehicle(newCar, GTA.VehicleSeat.Driver)
                        Dim ts As Date = Now
                        While Not ped1.isSittingInVehicle(newCar) AndAlso Now.Subtract(ts).TotalMilliseconds <= 500
                            Wait(10)
                        End While
                        ' A warp that timed out leaves the new vehicle unused, so it is released.
                        If Not ped1.isSittingInVehicle(newCar) Then myNative.NoLongerNeededSafely(newCar)
                    Else
                        ' Vehicle creation failed: the driver is released and moved to within 10
                        ' units of the world origin before the method gives up.
                        ped1.NoLongerNeeded()
                        ped1.Position = GTA.Vector3.Zero.Around(10.0F)
                        Return
                    End If
                End If
                ' Each passenger takes the current seat value and then increments it, so
                ' passengers fill RightFront and then the following seat values in order.
                Dim nseat As GTA.VehicleSeat = VehicleSeat.RightFront
                ' Stays Nothing until the first passenger exists; that passenger leads a new group
                ' and later passengers join it.
                Dim g As GTA.Group = Nothing

                If Not Exists(ped1.CurrentVehicle) Then
                    ped1.NoLongerNeeded()
                    ped1.Position = GTA.Vector3.Zero.Around(10.0F)
                    Return
                End If
                ' The destination is set to the vehicle's own position, so on the first retask in
                ' crimeTick the driver is within 20 units of it and gets a new, distant
                ' destination.
                ped1.CurrentVehicle.PlaceOnNextStreetProperly()
                crimeDestinationPos = ped1.CurrentVehicle.Position

                ' Next(2, 4) yields 2 or 3 passengers; the loop stops early once the vehicle
                ' reports no free passenger seat.
                For indx1 As Short = 1 To TRandom.Next(2, 4)
                    If Exists(ped1.CurrentVehicle) AndAlso ped1.CurrentVehicle.GetFreePassengerSeat() = GTA.VehicleSeat.None Then
                        Exit For
                    End If
                    ' Each passenger spawns within 3 units of the driver.
                    xpoint = ped1.Position.Around(3.0F)
                    World.TriggerCollisionsAt(xpoint)
                    Dim ped As GTA.Ped = GTA.World.CreatePed(pickACriminalModel, xpoint)
                    If Exists(ped) Then
                        criminalsList.Add(ped)
                        Dim enemy As New TEnemy(ped)
                        ped.BecomeMissionCharacter()
                        ped.MaxHealth = 300
                        ped.Health = 300
                        ped.Armor = 200

                        ped.Task.ClearAllImmediately()
                        ped.Enemy = True
                        If TRandom.NextDouble() < 0.5 Then
                            ped.Weapons.Uzi.Ammo = 500
                            ped.Weapons.Uzi.Select()
                        Else
                            ped.Weapons.MP5.Ammo = 500
                            ped.Weapons.MP5.Select()
                        End If
                        ped.RelationshipGroup = RelationshipGroup.Criminal
                        ' Passengers dislike cops, hate the player and respect other criminals;
                        ' the driver is not given these relationships.
                        ped.ChangeRelationship(RelationshipGroup.Cop, Relationship.Dislike)
                        ped.ChangeRelationship(RelationshipGroup.Player, Relationship.Hate)
                        ped.ChangeRelationship(RelationshipGroup.Criminal, Relationship.Respect)
                        ped.CanSwitchWeapons = False
                        ped.WantedByPolice = True

                        Native.Function.Call("SET_CHAR_DROWNS_IN_SINKING_VEHICLE", ped, True)
                        Native.Function.Call("SET_CHAR_DROWNS_IN_WATER", ped, True)

                        If Exists(ped1.CurrentVehicle) Then
                            ped.Task.WarpIntoVehicle(ped1.CurrentVehicle, nseat)
                            nseat += 1
                        End If
                        ' Group creation or joining errors are swallowed, so a passenger that
                        ' can't be grouped still rides and fights.
                        Try
                            If Not Exists(g) Then
                                g = New GTA.Group(ped)
                            Else
                                g.AddMember(ped, True)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next

            Catch ex As Exception

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Runs 2 or 3 rounds, each spawning a driver on a bike (a driverless one within 50 units or a
    ''' new one from pickABikeModel) and one passenger riding behind. Any spawn failure returns from
    ''' the whole method, skipping the remaining rounds.
    ''' </summary>
    Private Sub createRandomCrime2()
        '2 veicles but with 1 PED per vehicle
        Dim xpoint As Vector3 = GTA.World.GetNextPositionOnPavement(Player.Character.Position.ToGround.Around(50.0F))

        'safety
        If xpoint.DistanceTo2D(Player.Character.Position) > 180.0F Then Return

        For indx1 As Short = 1 To TRandom.Next(2, 4)
            World.TriggerCollisionsAt(xpoint)
            Dim ped1 As GTA.Ped = GTA.World.CreatePed(pickACriminalModel, xpoint)

            If Exists(ped1) Then
                Try
                    criminalsList.Add(ped1)
                    criminalDriversList.Add(ped1)
                    Dim enemy1 As New TEnemy(ped1)
                    ped1.BecomeMissionCharacter()
                    ped1.MaxHealth = 300
                    ped1.Health = 300
                    ped1.Armor = 200
                    ped1.Enemy = True
                    ped1.Task.ClearAllImmediately()
                    ped1.Weapons.Uzi.Ammo = 500
                    ped1.Weapons.Uzi.Select()
                    ped1.CanSwitchWeapons = False
                    ped1.WantedByPolice = True
                    ped1.RelationshipGroup = RelationshipGroup.Criminal

                    Native.Function.Call("SET_CHAR_DROWNS_IN_SINKING_VEHICLE", ped1, True)
                    Native.Function.Call("SET_CHAR_DROWNS_IN_WATER", ped1, True)
                    'find a valid car AROUND XXX
                    Dim bCarSeatedAround As Boolean = False
                    Dim vcars() As GTA.Vehicle = World.GetVehicles(ped1.Position, 50.0F)
                    For indx = 0 To vcars.Length - 1
                        Dim car As GTA.Vehicle = vcars(indx)
                        ' Unlike createRandomCrime1, only bikes without a driver are taken here.
                        If Exists(car) AndAlso car.Model.isBike AndAlso Not Exists(car.GetPedOnSeat(GTA.VehicleSeat.Driver)) Then
                            ped1.Task.WarpIntoVehicle(car, GTA.VehicleSeat.Driver)
                            Dim ts As Date = Now
                            While Not ped1.isSittingInVehicle(car) AndAlso Now.Subtract(ts).TotalMilliseconds <= 500
                                Wait(10)
                            End While
                            bCarSeatedAround = True
                            Exit For
                        End If
                    Next
                    'create a car
                    If Not bCarSeatedAround Then
                        Dim newxpoint As GTA.Vector3 = GTA.World.GetNextPositionOnStreet(ped1.Position.Around(10.0F))
                        World.TriggerCollisionsAt(newxpoint)
                        Dim newCar As GTA.Vehicle = GTA.World.CreateVehicle(pickABikeModel, newxpoint)
                        If Exists(newCar) Then
                            newCar.PlaceOnGroundProperly()
                            ped1.Task.WarpIntoVehicle(newCar, GTA.VehicleSeat.Driver)
                            Dim ts As Date = Now
                            While Not ped1.isSittingInVehicle(newCar) AndAlso Now.Subtract(ts).TotalMilliseconds <= 500
                                Wait(10)
                            End While
                            ' A new bike the driver never got onto is released instead of being
                            ' left as a spawned vehicle.
                            If Not ped1.isSittingInVehicle(newCar) Then myNative.NoLongerNeededSafely(newCar)
                        Else
                            ' Returning here ends the whole method, so peds from earlier rounds
                            ' stay but no further rounds run.
                            ped1.NoLongerNeeded()
                            ped1.Position = GTA.Vector3.Zero.Around(10.0F)
                            Return
                        End If
                    End If

                    If Not Exists(ped1.CurrentVehicle) Then
                        ped1.NoLongerNeeded()
                        ped1.Position = GTA.Vector3.Zero.Around(10.0F)
                        Return
                    End If
                    ped1.CurrentVehicle.PlaceOnNextStreetProperly()
                    ' Overwritten in every round, so all drivers end up heading to the position of
                    ' the last bike placed.
                    crimeDestinationPos = ped1.CurrentVehicle.Position

                    ' Also moves the spawn point for the next round's driver to within 3 units of
                    ' this driver.
                    xpoint = ped1.Position.Around(3.0F)
                    World.TriggerCollisionsAt(xpoint)
                    Dim ped As GTA.Ped = GTA.World.CreatePed(pickACriminalModel, xpoint)
                    If Exists(ped) Then
                        criminalsList.Add(ped)
                        Dim enemy As New TEnemy(ped)
                        ped.BecomeMissionCharacter()
                        ped.MaxHealth = 300
                        ped.Health = 300
                        ped.Armor = 200

                        ped.Task.ClearAllImmediately()
                        ped.Enemy = True
                        If TRandom.NextDouble() < 0.5 Then
                            ped.Weapons.Uzi.Ammo = 500
                            ped.Weapons.Uzi.Select()
                        Else
                            ped.Weapons.MP5.Ammo = 500
                            ped.Weapons.MP5.Select()
                        End If
                        ped.RelationshipGroup = RelationshipGroup.Criminal
                        ped.ChangeRelationship(RelationshipGroup.Cop, Relationship.Dislike)
                        ped.ChangeRelationship(RelationshipGroup.Player, Relationship.Hate)
                        ped.ChangeRelationship(RelationshipGroup.Criminal, Relationship.Respect)
                        ped.CanSwitchWeapons = False
                        ped.WantedByPolice = True

                        Native.Function.Call("SET_CHAR_DROWNS_IN_SINKING_VEHICLE", ped, True)
                        Native.Function.Call("SET_CHAR_DROWNS_IN_WATER", ped, True)

                        If Exists(ped1.CurrentVehicle) Then
                            ' AnyPassengerSeat lets the game pick the seat, which on a bike is the
                            ' one behind the rider.
                            ped.Task.WarpIntoVehicle(ped1.CurrentVehicle, GTA.VehicleSeat.AnyPassengerSeat)
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If

        Next

    End Sub

    ''' <summary>
    ''' Spawns 7 to 12 grouped gunmen on foot (Next(7, 13)) and sets each on a killing spree; they
    ''' go only into criminalsList, so crimeTick cleans them up but never gives them driving tasks.
    ''' </summary>
    Private Sub createRandomCrime3()
        Dim xpoint As Vector3 = GTA.World.GetNextPositionOnPavement(Player.Character.Position.ToGround.Around(50.0F))

        'safety
        If xpoint.DistanceTo2D(Player.Character.Position) > 180.0F Then Return
        Dim indx1, weaponPick As Short
        Dim g As GTA.Group = Nothing
        For indx1 = 1 To TRandom.Next(7, 13)
            Try
                ' Each spawn point is offset up to 2 units from the previous one, so the gang
                ' spreads out step by step from the pavement point.
                xpoint = xpoint.Around(2.0F)
                World.TriggerCollisionsAt(xpoint)
                Dim ped As GTA.Ped = GTA.World.CreatePed(pickACriminalModel, xpoint)

                If Exists(ped) Then
                    criminalsList.Add(ped)
                    Dim enemy As New TEnemy(ped)
                    Try
                        If Not Exists(g) Then
                            g = New GTA.Group(ped)
                        Else
                            g.AddMember(ped, True)
                        End If
                    Catch ex As Exception
                    End Try
                    ped.BecomeMissionCharacter()
                    ped.MaxHealth = 300
                    ped.Health = 300
                    ped.Armor = 200
                    ped.Enemy = True
                    ped.Task.ClearAllImmediately()
                    ' weaponPick is 1 to 10: 1-3 gives an Uzi, 4-6 an AK47 and 7-10 an MP5,
                    ' roughly a 30/30/40 split.
                    weaponPick = TRandom.Next(1, 11)
                    If weaponPick <= 3 Then
                        ped.Weapons.Uzi.Ammo = 500
                        ped.Weapons.Uzi.Select()
                    ElseIf weaponPick <= 6 Then
                        ped.Weapons.AssaultRifle_AK47.Ammo = 500
                        ped.Weapons.AssaultRifle_AK47.Select()
                    Else
                        ped.Weapons.MP5.Ammo = 500
                        ped.Weapons.MP5.Select()
                    End If
                    ped.WantedByPolice = True
                    ped.RelationshipGroup = RelationshipGroup.Criminal
                    ped.ChangeRelationship(RelationshipGroup.Cop, Relationship.Dislike)
                    ped.ChangeRelationship(RelationshipGroup.Player, Relationship.Hate)

                    Native.Function.Call("SET_CHAR_DROWNS_IN_SINKING_VEHICLE", ped, True)
                    Native.Function.Call("SET_CHAR_DROWNS_IN_WATER", ped, True)

                    ped.StartKillingSpree(True)
                    ped.ChangeRelationship(RelationshipGroup.Criminal, Relationship.Respect)
                End If

            Catch ex As Exception

            End Try
        Next
    End Sub

    'CRIMES LOOPS
    Private Sub startRandomCrimeTick(Optional ByVal bForce As Boolean = False)
        'Do not start too many crimes, can cause lag
        If Not bForce AndAlso Now.Subtract(timeSinceLastRandomCrime).TotalMilliseconds <= timeStartNewCrime Then
            ' Until more than timeStartNewCrime milliseconds have passed since the last crime,
            ' nothing happens; bForce skips this check.
            Return
        End If

        ' The next delay is rolled before any spawning, so a crime that aborts early still waits a
        ' full 2 to 5 minutes before the next attempt.
        timeStartNewCrime = TRandom.Next(120000, 300000)
        timeSinceLastRandomCrime = Now

        ' val is 1 to 10: 1-3 picks the vehicle squad, 4-6 the bikes and 7-10 the foot gang; for
        ' example val 5 runs createRandomCrime2.
        Dim val As Short = TRandom.Next(1, 11)
        If val <= 3 Then
            createRandomCrime1()
        ElseIf val <= 6 Then
            createRandomCrime2()
        Else
            createRandomCrime3()
        End If

    End Sub


    ''' <summary>
    ''' Pairs a spawned ped with a red map-only blip and keeps itself registered in the shared
    ''' enemyList until its tick decides the ped is gone.
    ''' </summary>
    Private Class TEnemy
        Public p As GTA.Ped = Nothing
        Public b As GTA.Blip = Nothing
        ''' <summary>
        ''' If the ped already has an entry, that entry is removed and this instance neither
        ''' attaches a blip nor registers itself, so the ped ends up untracked.
        ''' </summary>
        Public Sub New(ByVal pp As GTA.Ped)
            If Not IsNothing(pp) Then
                Try
                    Dim bDetected As Boolean = False
                    p = pp
                    For indx As Short = enemyList.Count - 1 To 0 Step -1
                        If enemyList.Item(indx).p = pp Then
                            bDetected = True
                            enemyList.RemoveAt(indx)
                            Exit For
                        End If
                    Next
                    If bDetected = False Then
                        ' The blip is scaled to 0.65, shown on the map only, colored red and named
                        ' "Enemy".
                        b = pp.AttachBlip()
                        b.Scale = 0.65F
                        b.Display = GTA.BlipDisplay.MapOnly
                        b.Color = BlipColor.Red
                        b.Name = "Enemy"
                        enemyList.Add(Me)
                    End If
                Catch
                End Try
            End If
        End Sub
        ''' <summary>
        ''' Removes this entry once the ped's health is at or below 0 or it is more than 200 units
        ''' away in 2D, e.g. a ped 250 units off; any exception from reading a vanished ped takes
        ''' the same path into remove.
        ''' </summary>
        Public Sub tick()
            Try
                If Not p Is Nothing AndAlso (p.Health <= 0 OrElse p.Position.DistanceTo2D(Game.LocalPlayer.Character.Position) > 200) Then
                    Throw New Exception("gone h")
                End If
            Catch ex As Exception
                [remove]()
            End Try
        End Sub
        ''' <summary>
        ''' Deletes the blip (errors ignored, also when there is no blip), releases the ped and
        ''' drops this entry from enemyList.
        ''' </summary>
        Public Sub [remove]()
            Try
                b.Delete()
            Catch
            End Try
            myNative.NoLongerNeededSafely(p)
            enemyList.Remove(Me)
        End Sub
    End Class

    ''' <summary>
    ''' A single destination shared by every driver, set when a crime spawns and replaced in
    ''' crimeTick once a driver gets within 20 units of it.
    ''' </summary>
    Dim crimeDestinationPos As Vector3
    Dim criminalDriversList As New List(Of GTA.Ped)
    ''' <summary>
    ''' Starting at construction time means the first retask can only happen more than 500 ms after
    ''' the script loads.
    ''' </summary>
    Dim crimeTimerRetask As Date = Now
    Dim criminalsList As New List(Of GTA.Ped)

    ''' <summary>
    ''' First drops drivers and then all criminals that no longer exist or have health below 0,
    ''' releasing them and their current vehicle; then it sends the remaining drivers new driving
    ''' tasks at most every 500 ms.
    ''' </summary>
    Private Sub crimeTick()
        'check if peds are still alive
        'first check vehicle-based criminals
        Try
            ' Backward iteration keeps the indices still to visit valid while dead entries are
            ' removed with RemoveAt.
            For indx As Short = criminalDriversList.Count - 1 To 0 Step -1
                Try
                    If Not Exists(criminalDriversList.Item(indx)) Then
                        Throw New Exception("gone")
                    End If
                    ' Only negative health counts as dead here, so a ped at exactly 0 stays in the
                    ' list.
                    If criminalDriversList.Item(indx).Health < 0 Then
                        Throw New Exception("dead")
                    End If
                Catch ex As Exception
                    'remove ped
                    Try
                        'since ped is dead, remove stopped cars as well
                        If Exists(criminalDriversList.Item(indx)) Then
                            ' Releases the vehicle along with its dead driver; a missing vehicle
                            ' or a failing call is swallowed.
                            myNative.NoLongerNeededSafely(criminalDriversList.Item(indx).CurrentVehicle)
                        End If
                    Catch
                    End Try
                    myNative.NoLongerNeededSafely(criminalDriversList.Item(indx))
                    criminalDriversList.RemoveAt(indx)
                    Continue For
                End Try

            Next

            ' Drivers are in this list too, so a dead driver is also released and removed again in
            ' this pass.
            For indx As Short = criminalsList.Count - 1 To 0 Step -1
                Try
                    If Not Exists(criminalsList.Item(indx)) Then
                        Throw New Exception("gone")
                    End If
                    If criminalsList.Item(indx).Health < 0 Then
                        Throw New Exception("dead")
                    End If
                Catch ex As Exception
                    'remove ped
                    Try
                        'since ped is dead, remove stopped cars as well
                        If Exists(criminalsList.Item(indx)) Then
                            myNative.NoLongerNeededSafely(criminalsList.Item(indx).CurrentVehicle)
                        End If
                    Catch
                    End Try
                    myNative.NoLongerNeededSafely(criminalsList.Item(indx))
                    criminalsList.RemoveAt(indx)
                    Continue For
                End Try

            Next
            'recheck if still alive, then and only then give new command

            ' The timer is shared by all drivers and read once here, so every driver is retasked
            ' at most once per 500 ms.
            Dim bRetask As Boolean = Now.Subtract(crimeTimerRetask).TotalMilliseconds > 500
            For Each ped As GTA.Ped In criminalDriversList
                If Exists(ped) Then
                    If ped.Health < 0 Then
                        ped = Nothing
                        Continue For
                    End If
                    If bRetask Then
                        crimeTimerRetask = Now
                        ' Once a driver is within 20 units of the destination, a new one is picked
                        ' 1000 units from the world origin on the far side from the ped: at (500,
                        ' 0, 0) the target becomes (-1000, 0, 0), snapped to the nearest street.
                        If ped.Position.DistanceTo(crimeDestinationPos) < 20 Then
                            crimeDestinationPos = GTA.World.GetNextPositionOnStreet(Vector3.Normalize(GTA.Vector3.Zero - ped.Position) * 1000.0F)
                        End If
                        If Exists(ped.CurrentVehicle) Then
                            ' AlwaysKeepTask keeps the driver on this task until the next retask
                            ' replaces it.
                            ped.Task.AlwaysKeepTask = True
                            If Not ped.CurrentVehicle.Model.isBike Then
                                ' Cars get a native car mission toward the destination; bikes use
                                ' DriveTo at speed 80 instead.
                                Native.Function.Call("TASK_CAR_MISSION_COORS_TARGET", ped, ped.CurrentVehicle, crimeDestinationPos.X, crimeDestinationPos.Y, crimeDestinationPos.Z, 4, 80.0, 2, 5, 10)
                            Else
                                ped.Task.DriveTo(crimeDestinationPos, 80.0F, False)
                            End If
                        Else
                            ' A driver that has lost its vehicle switches to a killing spree,
                            ' which is issued again on every retask.
                            ped.StartKillingSpree(True)
                        End If
                    End If
                End If

            Next

        Catch
        End Try
    End Sub

End Class
