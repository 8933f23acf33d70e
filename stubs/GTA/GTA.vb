' Stand-in for the game's .NET script host (namespaces GTA and GTA.Native): a plain in-memory
' world with only the members the two scripts call, written from those calls. No game runs here.
Imports System.Drawing
Imports System.Windows.Forms

Namespace GTA

    ''' <summary>
    ''' Each Script adds itself to the shared Scripts list when it is built, and a runner drives it
    ''' through the Do methods, which raise its Tick, key, console and drawing events.
    ''' SendScriptCommand finds the running script whose GUID matches and calls the delegate bound
    ''' under that command name, or passes the call to OtherScript when no script has that GUID.
    ''' Script.Wait sleeps and then calls World.Advance, which adds gravity to peds on foot, moves
    ''' entities by their velocity, keeps peds on foot out of building walls and on the ground or a
    ''' roof, and stops a ped and the player from walking through each other. World.Advance also
    ''' carries seated peds and attached objects along and runs animation times towards 1, removing
    ''' finished animations. Game holds the shared state the scripts read: the local player, the
    ''' script and game cameras, the console, and the keys the runner holds, with GameKeys mapping
    ''' each game control to a keyboard key.
    ''' </summary>
    Public Delegate Sub ScriptCommandDelegate(ByVal sender As Script, ByVal Parameter As ObjectCollection)

    Public Class Script
        Public Interval As Integer = 100
        Public GUID As Guid
        Public Event Tick(ByVal sender As Object, ByVal e As EventArgs)
        Public Event KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Public Event KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        Public Event ConsoleCommand(ByVal sender As Object, ByVal e As ConsoleEventArgs)
        Public Event PerFrameDrawing(ByVal sender As Object, ByVal e As GraphicsEventArgs)
        ''' <summary>Every script the host runs, so a command reaches the script it names.</summary>
        Public Shared Scripts As New List(Of Script)
        Public Commands As New Dictionary(Of String, ScriptCommandDelegate)
        ''' <summary>Where a command goes whose GUID no running script has (the runner's mod menu).</summary>
        Public Shared OtherScript As Action(Of Script, String, String, Object())

        Public Sub New()
            Scripts.Add(Me)
        End Sub
        Public ReadOnly Property Player As Player
            Get
                Return Game.LocalPlayer
            End Get
        End Property
        Public Shared Function Exists(ByVal entity As Object) As Boolean
            If entity Is Nothing Then Return False
            If TypeOf entity Is Entity Then Return CType(entity, Entity).Exists()
            If TypeOf entity Is Blip Then Return CType(entity, Blip).Exists()
            If TypeOf entity Is Group Then Return True
            Return True
        End Function
        Public Shared Sub Wait(ByVal ms As Integer)
            ' Wait here blocks the calling thread with a sleep and then moves the in-memory world
            ' on by the same time, at least 1 ms, whereas the game's host hands control back to
            ' the game, which runs its own frames in the meantime.
            Threading.Thread.Sleep(Math.Max(ms, 0))
            World.Advance(Math.Max(ms, 1))
        End Sub
        Public Sub SendScriptCommand(ByVal scriptGuid As Object, ByVal command As String, ByVal ParamArray args() As Object)
            For Each s As Script In Scripts
                If s.GUID.ToString() = scriptGuid.ToString() Then
                    If s.Commands.ContainsKey(command) Then s.Commands(command)(Me, New ObjectCollection(args))
                    Return
                End If
            Next
            If OtherScript IsNot Nothing Then OtherScript(Me, scriptGuid.ToString(), command, args)
        End Sub
        Public Sub BindScriptCommand(ByVal command As String, ByVal method As ScriptCommandDelegate)
            Commands(command) = method
        End Sub

        ' The host's side: the runner raises the events through these.
        Public Sub DoTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
        Public Sub DoKeyDown(ByVal key As Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
        End Sub
        Public Sub DoKeyUp(ByVal key As Keys)
            RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub
        Public Sub DoConsoleCommand(ByVal line As String)
            RaiseEvent ConsoleCommand(Me, New ConsoleEventArgs(line))
        End Sub
        Public Sub DoDraw(ByVal g As Graphics)
            RaiseEvent PerFrameDrawing(Me, New GraphicsEventArgs(g))
        End Sub
    End Class

    Public Class ObjectCollection
        Inherits List(Of Object)
        Public Sub New(ByVal items() As Object)
            If items IsNot Nothing Then AddRange(items)
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys
        Public Sub New(ByVal k As Keys)
            Key = k
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
        Public ReadOnly Command As String
        Public ReadOnly Parameter() As String
        Public Sub New(ByVal line As String)
            Dim parts() As String = line.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 0 Then parts = New String() {""}
            Command = parts(0)
            Parameter = parts.Skip(1).ToArray()
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As Graphics
        Public Sub New(ByVal g As Graphics)
            Graphics = g
        End Sub
    End Class

    ''' <summary>Collects what a frame draws: the text is what the runner shows.</summary>
    Public Class Graphics
        Public Lines As New List(Of String)
        ''' <summary>
        ''' Every DrawText overload in this stub only records the text; position, colour and font
        ''' are dropped, while the game draws the text on screen at the given place.
        ''' </summary>
        Public Sub DrawText(ByVal text As String, ByVal x As Single, ByVal y As Single)
            Lines.Add(text)
        End Sub
        Public Sub DrawText(ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal color As Color)
            Lines.Add(text)
        End Sub
        Public Sub DrawText(ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal font As Font)
            Lines.Add(text)
        End Sub
        Public Sub DrawText(ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal color As Color, ByVal font As Font)
            Lines.Add(text)
        End Sub
        ''' <summary>
        ''' Empty body: a rectangle leaves no trace in Lines, whereas the game draws it on screen.
        ''' </summary>
        Public Sub DrawRectangle(ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single, ByVal color As Color)
        End Sub
        ''' <summary>
        ''' This stub records only the width and height as text and ignores the texture, place and
        ''' rotation, unlike the game, which draws the sprite; the overload below drops the colour
        ''' as well.
        ''' </summary>
        Public Sub DrawSprite(ByVal tex As Texture, ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single, ByVal rotation As Single)
            Lines.Add("[sprite " & w & "x" & h & "]")
        End Sub
        Public Sub DrawSprite(ByVal tex As Texture, ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single, ByVal rotation As Single, ByVal color As Color)
            DrawSprite(tex, x, y, w, h, rotation)
        End Sub
    End Class

    Public Class Font
        Public Height As Single
        Public Color As Color = Color.White
        Public Sub New(ByVal height As Single)
            Me.Height = height
        End Sub
        Public Sub New(ByVal fontName As String, ByVal height As Single)
            Me.Height = height
        End Sub
    End Class

    Public Class Texture
        Public ReadOnly Data() As Byte
        Public Sub New(ByVal bytes() As Byte)
            Data = bytes
        End Sub
    End Class

    Public Structure Vector2
        Public X, Y As Single
        Public Sub New(ByVal x As Single, ByVal y As Single)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3
        Public X, Y, Z As Single
        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public Shared ReadOnly Property Zero As Vector3
            Get
                Return New Vector3(0, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property WorldUp As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property
        Public Shared ReadOnly Property WorldDown As Vector3
            Get
                Return New Vector3(0, 0, -1)
            End Get
        End Property
        Public Shared ReadOnly Property WorldNorth As Vector3
            Get
                Return New Vector3(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property WorldEast As Vector3
            Get
                Return New Vector3(1, 0, 0)
            End Get
        End Property
        ' Relative directions are in an entity's own frame: X right, Y front, Z top.
        Public Shared ReadOnly Property RelativeFront As Vector3
            Get
                Return New Vector3(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeBack As Vector3
            Get
                Return New Vector3(0, -1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeRight As Vector3
            Get
                Return New Vector3(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeLeft As Vector3
            Get
                Return New Vector3(-1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeTop As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeBottom As Vector3
            Get
                Return New Vector3(0, 0, -1)
            End Get
        End Property
        Public Function Length() As Single
            Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function
        Public Shared Function Normalize(ByVal v As Vector3) As Vector3
            Dim l As Single = v.Length()
            If l = 0 Then Return Zero
            Return v / l
        End Function
        Public Function DistanceTo(ByVal v As Vector3) As Single
            Return (Me - v).Length()
        End Function
        Public Function DistanceTo2D(ByVal v As Vector3) As Single
            Return New Vector3(X - v.X, Y - v.Y, 0).Length()
        End Function
        ''' <summary>A point on a circle of that radius around this one.</summary>
        Public Function Around(ByVal radius As Single) As Vector3
            Dim a As Double = World.Rnd.NextDouble() * Math.PI * 2
            Return New Vector3(X + CSng(Math.Cos(a) * radius), Y + CSng(Math.Sin(a) * radius), Z)
        End Function
        Public Function ToGround() As Vector3
            Return New Vector3(X, Y, World.GroundZ)
        End Function
        Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(ByVal a As Vector3) As Vector3
            Return New Vector3(-a.X, -a.Y, -a.Z)
        End Operator
        Public Shared Operator *(ByVal a As Vector3, ByVal f As Single) As Vector3
            Return New Vector3(a.X * f, a.Y * f, a.Z * f)
        End Operator
        Public Shared Operator *(ByVal f As Single, ByVal a As Vector3) As Vector3
            Return a * f
        End Operator
        Public Shared Operator /(ByVal a As Vector3, ByVal f As Single) As Vector3
            Return New Vector3(a.X / f, a.Y / f, a.Z / f)
        End Operator
        Public Shared Operator =(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.0}, {1:0.0}, {2:0.0})", X, Y, Z)
        End Function
    End Structure

    Public Class Helper
        Public Shared Function DegreeToRadian(ByVal deg As Single) As Single
            Return CSng(deg * Math.PI / 180)
        End Function
        ''' <summary>Heading in degrees, 0 facing north (+Y), turning left (anticlockwise).</summary>
        Public Shared Function DirectionToHeading(ByVal dir As Vector3) As Single
            Dim h As Double = Math.Atan2(-dir.X, dir.Y) * 180 / Math.PI
            If h < 0 Then h += 360
            Return CSng(h)
        End Function
        Public Shared Function HeadingToDirection(ByVal heading As Single) As Vector3
            Dim r As Double = heading * Math.PI / 180
            Return New Vector3(CSng(-Math.Sin(r)), CSng(Math.Cos(r)), 0)
        End Function
        ''' <summary>Rotation in degrees: X pitch, Y roll, Z heading.</summary>
        Public Shared Function DirectionToRotation(ByVal dir As Vector3, Optional ByVal roll As Single = 0) As Vector3
            dir = Vector3.Normalize(dir)
            Return New Vector3(CSng(Math.Asin(Math.Max(-1, Math.Min(1, dir.Z))) * 180 / Math.PI), roll, DirectionToHeading(dir))
        End Function
        Public Shared Function RotationToDirection(ByVal rot As Vector3) As Vector3
            Dim p As Double = rot.X * Math.PI / 180
            Dim h As Vector3 = HeadingToDirection(rot.Z)
            Return New Vector3(CSng(h.X * Math.Cos(p)), CSng(h.Y * Math.Cos(p)), CSng(Math.Sin(p)))
        End Function
    End Class

    Public Class Model
        Public ReadOnly Name As String
        Public ReadOnly Hash As Integer
        Public Sub New(ByVal name As String)
            Me.Name = name
            ' The hash here is .NET's string hash of the lowercased name, not the game's model
            ' hash (Jenkins one-at-a-time over the lowercased name), so a hash number taken from
            ' the game will not match a model made by name in this stub.
            Hash = If(name, "").ToLowerInvariant().GetHashCode()
            Native.Function.Models(Hash) = Me
        End Sub
        Public Sub New(ByVal hash As Integer)
            Me.Name = hash.ToString()
            Me.Hash = hash
        End Sub
        Public Shared Widening Operator CType(ByVal name As String) As Model
            Return New Model(name)
        End Operator
        Public Shared Operator =(ByVal a As Model, ByVal b As Model) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Hash = b.Hash
        End Operator
        Public Shared Operator <>(ByVal a As Model, ByVal b As Model) As Boolean
            Return Not a = b
        End Operator
        Public ReadOnly Property isBike As Boolean
            Get
                ' Bike, helicopter and boat are decided by fixed lists of names in this stub, so
                ' any other model of those kinds reads false, whereas the game decides from the
                ' model's own data.
                Return {"nrg900", "zombieb", "pcj", "sanchez", "faggio", "hellfury", "bobber"}.Contains(Name.ToLowerInvariant())
            End Get
        End Property
        Public ReadOnly Property isHelicopter As Boolean
            Get
                Return {"annihilator", "maverick", "polmav", "tourmav", "buzzard"}.Contains(Name.ToLowerInvariant())
            End Get
        End Property
        Public ReadOnly Property isBoat As Boolean
            Get
                Return {"jetmax", "squalo", "tropic", "predator"}.Contains(Name.ToLowerInvariant())
            End Get
        End Property
        Public ReadOnly Property isTrain As Boolean
            Get
                ' Always False in this stub, while the game reports true for train models.
                Return False
            End Get
        End Property
        Public Function GetDimensions() As Vector3
            Return If(isBike, New Vector3(0.8, 2.2, 1.2), New Vector3(2.0, 4.8, 1.6))
        End Function
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>What peds, vehicles and objects share: a place in the world.</summary>
    Public MustInherit Class Entity
        Public Position As Vector3
        Public Velocity As Vector3
        Public Rotation As Vector3
        Public Model As Model
        Public Visible As Boolean = True
        Public Collision As Boolean = True
        Public FreezePosition As Boolean
        Public bDeleted As Boolean
        Public bMission As Boolean
        Public ReadOnly Id As Integer = World.NextId()
        Public Property Heading As Single
            Get
                Return Rotation.Z
            End Get
            Set(ByVal value As Single)
                Rotation.Z = value
            End Set
        End Property
        Public ReadOnly Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
        End Property
        Public Overridable Function Exists() As Boolean
            Return Not bDeleted
        End Function
        Public Sub Delete()
            bDeleted = True
        End Sub
        Public Sub NoLongerNeeded()
            bMission = False
        End Sub
        ''' <summary>A point given in the entity's own frame (X right, Y front, Z top), in the world.</summary>
        Public Function GetOffsetPosition(ByVal offset As Vector3) As Vector3
            Dim f As Vector3 = Helper.HeadingToDirection(Heading)
            Dim r As New Vector3(f.Y, -f.X, 0)
            Return Position + r * offset.X + f * offset.Y + Vector3.WorldUp * offset.Z
        End Function
        Public Sub ApplyForce(ByVal dir As Vector3)
            Velocity = Velocity + dir
        End Sub
        Public Sub ApplyForce(ByVal dir As Vector3, ByVal rot As Vector3)
            Velocity = Velocity + dir
        End Sub
        Public Sub ApplyForceRelative(ByVal dir As Vector3, ByVal rot As Vector3)
            ApplyForce(GetOffsetPosition(dir) - Position)
        End Sub
        Public Function isTouching(ByVal other As Entity) As Boolean
            If other Is Nothing Then Return False
            ' A vehicle is touched anywhere along its body (its model's size), not only near its centre.
            Dim v As Vehicle = If(TryCast(other, Vehicle), TryCast(Me, Vehicle))
            If v IsNot Nothing Then
                Dim d As Vector3 = If(v Is other, Position, other.Position) - v.Position
                Dim f As Vector3 = Helper.HeadingToDirection(v.Heading)
                Dim size As Vector3 = v.Model.GetDimensions()
                Return Math.Abs(d.X * f.Y - d.Y * f.X) < size.X / 2 + 0.5F AndAlso Math.Abs(d.X * f.X + d.Y * f.Y) < size.Y / 2 + 0.5F AndAlso Math.Abs(d.Z) < size.Z + 1
            End If
            Return Position.DistanceTo(other.Position) < 1.5F
        End Function
        Public Overrides Function ToString() As String
            Return Id & " " & Model.ToString() & " at " & Position.ToString()
        End Function
    End Class

    Public Enum Bone
        Root = 0
        Head = 1205
        LeftHand = 1219
        RightHand = 1225
    End Enum
    Public Enum GroundType
        Closest
        Highest
        NextBelowCurrent
    End Enum
    Public Enum Weapon
        Unarmed = 0
        Melee_BaseballBat = 1
        Handgun_Glock = 7
        Shotgun_Basic = 10
        SMG_Uzi = 12
        SMG_MP5 = 13
        Rifle_AK47 = 14
        Heavy_RocketLauncher = 18
    End Enum
    Public Enum VehicleSeat
        None = -3
        AnyPassengerSeat = -2
        Driver = -1
        RightFront = 0
        LeftRear = 1
        RightRear = 2
    End Enum
    Public Enum VehicleDoor
        LeftFront
        RightFront
        LeftRear
        RightRear
    End Enum
    Public Enum RelationshipGroup
        Player
        Civillian_Male
        Cop
        Criminal
    End Enum
    Public Enum Relationship
        Companion
        Respect
        [Like]
        Neutral
        Dislike
        Hate
    End Enum
    Public Enum PedType
        Player1
        CivMale
        Cop
        Criminal
    End Enum
    Public Enum BlipDisplay
        Hidden
        MapOnly
        ArrowAndMap
    End Enum
    Public Enum BlipColor
        White
        Red
        Green
    End Enum
    <Flags()>
    Public Enum AnimationFlags
        None = 0
        Unknown01 = 1
        Unknown0x01 = 1
        Unknown02 = 2
        Unknown03 = 4
        Unknown05 = 16
        Unknown06 = 32
        Unknown07 = 64
        Unknown08 = 128
        Unknown = 256
    End Enum
    ''' <summary>The game's control actions, each on a key of the keyboard in the stand-in.</summary>
    Public Enum GameKey
        Sprint = 1
        Jump = 2
        EnterCar = 3
        Attack = 4
        MoveForward = 5
        MoveBackward = 6
        MoveLeft = 7
        MoveRight = 8
        Crouch = 9
        Action = 21
    End Enum

    Public Class AnimationSet
        Public ReadOnly Name As String
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>One animation a ped or object plays: its time runs from 0 to 1 at its speed.</summary>
    Public Class PlayingAnim
        Public SetName, Name As String
        Public Speed As Single = 1
        Public Time As Single
        ''' <summary>Played over the others (see PedAnimator.Play).</summary>
        Public Overlay As Boolean
        ''' <summary>How long one play lasts at speed 1, in ms.</summary>
        Public Shared Duration As Single = 1000
    End Class

    Public Class PedAnimator
        Private ReadOnly ped As Ped
        Public Sub New(ByVal p As Ped)
            ped = p
        End Sub
        Public Sub Play(ByVal animSet As AnimationSet, ByVal name As String, ByVal speed As Single, ByVal flags As AnimationFlags)
            ' An idle (flag Unknown08) plays over what the ped plays without stopping it, so a
            ' jump or swing goes on under it; any other animation replaces them all.
            Dim over As Boolean = (flags And AnimationFlags.Unknown08) <> 0
            ' The speed argument is ignored: each animation this stub starts runs at the default
            ' speed of 1, whereas the game plays it at the speed asked for.
            ped.Anims.RemoveAll(Function(a) Not over OrElse a.Overlay)
            ped.Anims.Add(New PlayingAnim With {.SetName = animSet.Name, .Name = name, .Overlay = over})
        End Sub
        Public Function isPlaying(ByVal animSet As AnimationSet, ByVal name As String) As Boolean
            Return ped.FindAnim(animSet.Name, name) IsNot Nothing
        End Function
        Public Function GetCurrentAnimationTime(ByVal animSet As AnimationSet, ByVal name As String) As Single
            Dim a As PlayingAnim = ped.FindAnim(animSet.Name, name)
            Return If(a Is Nothing, 0, a.Time)
        End Function
    End Class

    Public Class PedTasks
        Private ReadOnly ped As Ped
        Public AlwaysKeepTask As Boolean
        Public Sub New(ByVal p As Ped)
            ped = p
        End Sub
        Public Sub ClearAllImmediately()
            ped.TaskName = ""
            ped.Anims.Clear()
        End Sub
        ''' <summary>
        ''' Empty body in this stub, whereas the game clears the ped's secondary task here.
        ''' </summary>
        Public Sub ClearSecondary()
        End Sub
        Public Sub WarpIntoVehicle(ByVal v As Vehicle, ByVal seat As VehicleSeat)
            If v Is Nothing Then Return
            If seat = VehicleSeat.AnyPassengerSeat Then seat = v.GetFreePassengerSeat()
            If seat = VehicleSeat.None Then Return
            ped.LeaveVehicleNow()
            v.Seats(seat) = ped
            ped.CurrentVehicle = v
            ped.Position = v.Position
        End Sub
        Public Sub LeaveVehicle(ByVal v As Vehicle, ByVal closeDoor As Boolean)
            ped.LeaveVehicleNow()
        End Sub
        Public Sub LeaveVehicleImmediately(ByVal v As Vehicle)
            ped.LeaveVehicleNow()
        End Sub
        Public Sub DriveTo(ByVal target As Vector3, ByVal speed As Single, ByVal obeyTraffic As Boolean)
            ' DriveTo, CruiseWithVehicle and FleeFromChar only record a TaskName in this stub; the
            ' ped never moves because of them, unlike in the game, where the ped carries out the
            ' task.
            ped.TaskName = "drive to " & target.ToString()
        End Sub
        Public Sub CruiseWithVehicle(ByVal v As Vehicle, ByVal speed As Single, ByVal obeyTraffic As Boolean)
            ped.TaskName = "cruise"
        End Sub
        Public Sub FleeFromChar(ByVal p As Ped, ByVal b As Boolean, ByVal ms As Integer)
            ped.TaskName = "flee"
        End Sub
    End Class

    Public Class WeaponSlot
        Public ReadOnly Type As Weapon
        Private ReadOnly owner As WeaponCollection
        Public Ammo As Integer
        Public Sub New(ByVal w As WeaponCollection, ByVal t As Weapon)
            owner = w
            Type = t
        End Sub
        Public Sub [Select]()
            owner.Current = Type
        End Sub
    End Class

    Public Class WeaponCollection
        Public Current As Weapon = Weapon.Unarmed
        Public ReadOnly Unarmed, Uzi, MP5, AssaultRifle_AK47, AnyHandgun, AnyShotgun, AnySMG, AnyAssaultRifle, AnySniperRifle, AnyHeavyWeapon As WeaponSlot
        Public Sub New()
            Unarmed = New WeaponSlot(Me, Weapon.Unarmed)
            Uzi = New WeaponSlot(Me, Weapon.SMG_Uzi)
            MP5 = New WeaponSlot(Me, Weapon.SMG_MP5)
            AssaultRifle_AK47 = New WeaponSlot(Me, Weapon.Rifle_AK47)
            AnyHandgun = New WeaponSlot(Me, Weapon.Handgun_Glock)
            AnyShotgun = New WeaponSlot(Me, Weapon.Shotgun_Basic)
            AnySMG = Uzi
            AnyAssaultRifle = AssaultRifle_AK47
            ' This stub fills AnySniperRifle with the AK-47 weapon type, unlike the game, where
            ' this slot holds a sniper rifle.
            AnySniperRifle = New WeaponSlot(Me, Weapon.Rifle_AK47)
            AnyHeavyWeapon = New WeaponSlot(Me, Weapon.Heavy_RocketLauncher)
        End Sub
    End Class

    Public Class EuphoriaHelper
        Public ReadOnly BeingShot As EuphoriaMove
        Public Sub New(ByVal p As Ped)
            BeingShot = New EuphoriaMove(p)
        End Sub
    End Class
    Public Class EuphoriaMove
        Private ReadOnly ped As Ped
        Public Sub New(ByVal p As Ped)
            ped = p
        End Sub
        Public Sub Start(ByVal ms As Integer)
            ' Start only ragdolls the ped for ms in this stub; the game's physics-driven reaction
            ' to being shot is not simulated.
            ped.ForceRagdoll(ms, True)
        End Sub
    End Class

    Public Class Ped
        Inherits Entity
        Public Health As Integer = 200
        Public MaxHealth As Integer = 200
        Public Armor As Integer
        Public Enemy, WantedByPolice, CanSwitchWeapons, PreventRagdoll, Invincible As Boolean
        Public RelationshipGroup As RelationshipGroup = RelationshipGroup.Civillian_Male
        Public PedType As PedType = PedType.CivMale
        Public CurrentVehicle As Vehicle
        Public ReadOnly Weapons As New WeaponCollection
        Public ReadOnly Anims As New List(Of PlayingAnim)
        Public ReadOnly Task As PedTasks
        Public ReadOnly Animation As PedAnimator
        Public ReadOnly Euphoria As EuphoriaHelper
        Public ReadOnly Relationships As New Dictionary(Of RelationshipGroup, Relationship)
        Public TaskName As String = ""
        Public RagdollUntil As Date
        Public Sub New(ByVal m As Model, ByVal pos As Vector3)
            Model = m
            Position = pos
            Task = New PedTasks(Me)
            Animation = New PedAnimator(Me)
            Euphoria = New EuphoriaHelper(Me)
        End Sub
        Public Overrides Function Exists() As Boolean
            Return Not bDeleted
        End Function
        Public Function FindAnim(ByVal setName As String, ByVal name As String) As PlayingAnim
            Return Anims.Find(Function(a) String.Equals(a.SetName, setName, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function isSittingInVehicle(ByVal v As Vehicle) As Boolean
            Return v IsNot Nothing AndAlso CurrentVehicle Is v
        End Function
        Public Function isSittingInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function
        Public isOnFire, isInWater, isGettingUp, isGettingIntoAVehicle As Boolean
        Public Property isRagdoll As Boolean
            Get
                Return Now < RagdollUntil
            End Get
            Set(ByVal value As Boolean)
                RagdollUntil = If(value, Date.MaxValue, Date.MinValue)
            End Set
        End Property
        Public Sub MakeProofTo(ByVal bullets As Boolean, ByVal fire As Boolean, ByVal explosions As Boolean, ByVal falls As Boolean, ByVal melee As Boolean)
            ' Invincible turns true only when all five flags are true, so any false flag leaves
            ' the ped open to all damage, whereas the game keeps each of the five proofs
            ' separately.
            Invincible = bullets AndAlso fire AndAlso explosions AndAlso falls AndAlso melee
        End Sub
        ''' <summary>
        ''' Empty body in this stub: the call does nothing.
        ''' </summary>
        Public Sub Detach()
        End Sub
        Public Sub ForceRagdoll(ByVal ms As Integer, ByVal b As Boolean)
            RagdollUntil = Now.AddMilliseconds(ms)
        End Sub
        Public Sub LeaveVehicleNow()
            If CurrentVehicle Is Nothing Then Return
            For Each k As VehicleSeat In CurrentVehicle.Seats.Keys.ToList()
                If CurrentVehicle.Seats(k) Is Me Then CurrentVehicle.Seats.Remove(k)
            Next
            CurrentVehicle = Nothing
        End Sub
        Public Sub BecomeMissionCharacter()
            bMission = True
        End Sub
        Public Sub ChangeRelationship(ByVal group As RelationshipGroup, ByVal level As Relationship)
            Relationships(group) = level
        End Sub
        Public Sub StartKillingSpree(ByVal b As Boolean)
            TaskName = "killing spree"
        End Sub
        Public Function AttachBlip() As Blip
            Return World.AddBlip(New Blip(Me))
        End Function
        Public Function GetBonePosition(ByVal b As Bone) As Vector3
            Return Position + Vector3.WorldUp * If(b = Bone.Head, 0.7F, 0.2F)
        End Function
        Public Sub DropCurrentWeapon()
            Weapons.Current = Weapon.Unarmed
        End Sub
        Public Sub CancelAmbientSpeech()
        End Sub
        Public Shared Operator =(ByVal a As Ped, ByVal b As Ped) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(ByVal a As Ped, ByVal b As Ped) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Class Vehicle
        Inherits Entity
        Public Seats As New Dictionary(Of VehicleSeat, Ped)
        Public PassengerSeats As Integer = 3
        Public Sub New(ByVal m As Model, ByVal pos As Vector3)
            Model = m
            Position = pos
            If m.isBike Then PassengerSeats = 1
        End Sub
        Public Function GetPedOnSeat(ByVal seat As VehicleSeat) As Ped
            If Seats.ContainsKey(seat) AndAlso Seats(seat).Exists() Then Return Seats(seat)
            Return Nothing
        End Function
        Public Function GetFreePassengerSeat() As VehicleSeat
            For s As Integer = 0 To PassengerSeats - 1
                If GetPedOnSeat(CType(s, VehicleSeat)) Is Nothing Then Return CType(s, VehicleSeat)
            Next
            Return VehicleSeat.None
        End Function
        Public Property Speed As Single
            Get
                Return Velocity.Length()
            End Get
            Set(ByVal value As Single)
                Velocity = Direction * value
            End Set
        End Property
        Public Sub PlaceOnGroundProperly()
            Position = Position.ToGround()
        End Sub
        Public Sub PlaceOnNextStreetProperly()
            Position = World.GetNextPositionOnStreet(Position)
        End Sub
        Public Shared Operator =(ByVal a As Vehicle, ByVal b As Vehicle) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(ByVal a As Vehicle, ByVal b As Vehicle) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Class [Object]
        Inherits Entity
        Public AttachedTo As Ped
        Public ReadOnly Anims As New List(Of PlayingAnim)
        Public Sub New(ByVal m As Model, ByVal pos As Vector3)
            Model = m
            Position = pos
        End Sub
        Public Sub AttachToPed(ByVal p As Ped, ByVal b As Bone, ByVal offset As Vector3, ByVal rot As Vector3)
            AttachedTo = p
            Position = p.GetBonePosition(b) + offset
        End Sub
        Public Sub Detach()
            AttachedTo = Nothing
        End Sub
        Public ReadOnly Property isAttachedSomewhere As Boolean
            Get
                Return AttachedTo IsNot Nothing
            End Get
        End Property
        Public Shared Operator =(ByVal a As [Object], ByVal b As [Object]) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(ByVal a As [Object], ByVal b As [Object]) As Boolean
            Return a IsNot b
        End Operator
    End Class

    ''' <summary>A block of the world: walls from the ground up to a flat roof at Top.</summary>
    Public Class Building
        Public X1, Y1, X2, Y2, Top As Single
        Public Sub New(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal top As Single)
            Me.X1 = x1 : Me.Y1 = y1 : Me.X2 = x2 : Me.Y2 = y2 : Me.Top = top
        End Sub
        Public Function Covers(ByVal pos As Vector3, ByVal margin As Single) As Boolean
            Return pos.X >= X1 - margin AndAlso pos.X <= X2 + margin AndAlso pos.Y >= Y1 - margin AndAlso pos.Y <= Y2 + margin
        End Function
    End Class

    Public Class Blip
        Public ReadOnly Owner As Ped
        Public Scale As Single = 1
        Public Display As BlipDisplay = BlipDisplay.ArrowAndMap
        Public Color As BlipColor = BlipColor.White
        Public Name As String = ""
        Public bDeleted As Boolean
        Public Sub New(ByVal p As Ped)
            Owner = p
        End Sub
        Public Function Exists() As Boolean
            Return Not bDeleted
        End Function
        Public Sub Delete()
            bDeleted = True
        End Sub
    End Class

    Public Class Group
        Public ReadOnly Leader As Ped
        Public ReadOnly Members As New List(Of Ped)
        Public Sub New(ByVal leader As Ped)
            Me.Leader = leader
            World.Groups.Add(Me)
        End Sub
        Public Sub AddMember(ByVal p As Ped, ByVal b As Boolean)
            Members.Add(p)
        End Sub
    End Class

    Public Class Camera
        Public Position As Vector3
        Public Rotation As Vector3
        Public FOV As Single = 45
        Public isActive As Boolean
        ''' <summary>The ped ATTACH_CAM_TO_PED fixed it to; SET_CAM_ATTACH_OFFSET places it from there.</summary>
        Public AttachedTo As Ped
        Public Sub New()
        End Sub
        Public Property Heading As Single
            Get
                Return Rotation.Z
            End Get
            Set(ByVal value As Single)
                Rotation.Z = value
            End Set
        End Property
        Public Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
            Set(ByVal value As Vector3)
                Rotation = Helper.DirectionToRotation(value, 0)
            End Set
        End Property
        Public Sub Activate()
            isActive = True
            Game.ScriptCamera = Me
        End Sub
        Public Sub Deactivate()
            isActive = False
            If Game.ScriptCamera Is Me Then Game.ScriptCamera = Nothing
        End Sub
    End Class

    Public Class Player
        Public Character As Ped
        Public CanControlCharacter As Boolean = True
        Public WantedLevel As Integer
        Public ReadOnly Index As Integer = 0
        Public Property Model As Model
            Get
                Return Character.Model
            End Get
            Set(ByVal value As Model)
                Character.Model = value
            End Set
        End Property
        Public Property MaxHealth As Integer
            Get
                Return Character.MaxHealth
            End Get
            Set(ByVal value As Integer)
                Character.MaxHealth = value
            End Set
        End Property
    End Class

    Public Class GameConsole
        Public ReadOnly Lines As New List(Of String)
        Public Sub Print(ByVal text As String)
            Lines.Add(text)
        End Sub
    End Class

    Public Class Game
        Public Shared LocalPlayer As New Player With {.Character = New Ped(New Model("player"), New Vector3(0, 0, World.GroundZ)) With {.RelationshipGroup = RelationshipGroup.Player, .PedType = PedType.Player1}}
        Public Shared ScriptCamera As Camera
        Public Shared ReadOnly GameCamera As New Camera
        Public Shared ReadOnly Console As New GameConsole
        ''' <summary>
        ''' Fixed at 1280x720 in this stub, whereas the game reports the size of its actual screen.
        ''' </summary>
        Public Shared Resolution As New Size(1280, 720)
        Public Shared TimeScale As Single = 1
        ''' <summary>Keys the runner holds down.</summary>
        Public Shared ReadOnly HeldKeys As New HashSet(Of Keys)
        ''' <summary>The key of the keyboard each game control sits on.</summary>
        Public Shared ReadOnly GameKeys As New Dictionary(Of GameKey, Keys) From {
            {GameKey.Sprint, Keys.ShiftKey}, {GameKey.Jump, Keys.Space}, {GameKey.EnterCar, Keys.F},
            {GameKey.Attack, Keys.LButton}, {GameKey.MoveForward, Keys.W}, {GameKey.MoveBackward, Keys.S},
            {GameKey.MoveLeft, Keys.A}, {GameKey.MoveRight, Keys.D}, {GameKey.Crouch, Keys.C}, {GameKey.Action, Keys.E}}

        Public Shared ReadOnly Property DefaultCamera As Camera
            Get
                Dim c As Camera = ScriptCamera
                ScriptCamera = Nothing
                DefaultCamera = CurrentCamera
                ScriptCamera = c
            End Get
        End Property
        Public Shared Sub WaitInCurrentScript(ByVal ms As Integer)
            Script.Wait(ms)
        End Sub
        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                If ScriptCamera IsNot Nothing Then Return ScriptCamera
                ' The game camera follows the player from behind.
                Dim p As Ped = LocalPlayer.Character
                GameCamera.Heading = p.Heading
                GameCamera.Position = p.Position - Helper.HeadingToDirection(p.Heading) * 4 + Vector3.WorldUp * 1.5F
                Return GameCamera
            End Get
        End Property
        Public Shared Function isKeyPressed(ByVal key As Keys) As Boolean
            SyncLock HeldKeys
                Return HeldKeys.Contains(key)
            End SyncLock
        End Function
        Public Shared Function isGameKeyPressed(ByVal key As GameKey) As Boolean
            Return GameKeys.ContainsKey(key) AndAlso isKeyPressed(GameKeys(key))
        End Function
    End Class

    ''' <summary>The world: every entity the scripts or the runner made, moved on by Script.Wait.</summary>
    Public Class World
        Public Shared ReadOnly Rnd As New Random()
        ''' <summary>The flat ground's height (not 0: the scripts read 0 as no ground found).</summary>
        Public Shared GroundZ As Single = 5
        Public Shared ReadOnly Peds As New List(Of Ped)
        Public Shared ReadOnly Vehicles As New List(Of Vehicle)
        Public Shared ReadOnly Objects As New List(Of [Object])
        Public Shared ReadOnly Blips As New List(Of Blip)
        Public Shared ReadOnly Groups As New List(Of Group)
        ''' <summary>Blocks with walls to climb and roofs to stand on: one stands north of the start
        ''' (X -20 to 20, Y 160 to 200, roof at 35; "teleport 0 150" faces its wall).</summary>
        Public Shared ReadOnly Buildings As New List(Of Building) From {New Building(-20, 160, 20, 200, 35)}
        ''' <summary>How fast peds on foot fall, units per second each second.</summary>
        Public Shared Gravity As Single = 9.8F
        Private Shared lastId As Integer

        Public Shared Function NextId() As Integer
            lastId += 1
            Return lastId
        End Function
        Public Shared Function AddBlip(ByVal b As Blip) As Blip
            Blips.Add(b)
            Return b
        End Function

        ''' <summary>Moves the world on by ms: velocity moves position, animations run towards their end.</summary>
        Public Shared Sub Advance(ByVal ms As Integer)
            Dim dt As Single = ms / 1000.0F
            Dim all As New List(Of Entity)(Peds)
            all.Add(Game.LocalPlayer.Character)
            all.AddRange(Vehicles)
            all.AddRange(Objects)
            For Each en As Entity In all
                If en.FreezePosition Then Continue For
                ' Peds on foot fall (gravity), stand on the ground or a roof, and soon stop there.
                Dim onFoot As Boolean = TypeOf en Is Ped AndAlso CType(en, Ped).CurrentVehicle Is Nothing
                If onFoot Then en.Velocity = en.Velocity + Vector3.WorldDown * (Gravity * dt)
                Dim was As Vector3 = en.Position
                en.Position = en.Position + en.Velocity * dt
                ' Walls stop peds: they do not go into a building below its roof.
                Dim p As Vector3 = en.Position
                If onFoot AndAlso Buildings.Exists(Function(b) b.Covers(p, 0) AndAlso p.Z < b.Top - 1) Then en.Position = New Vector3(was.X, was.Y, p.Z)
                Dim floor As Single = If(onFoot, GroundHeight(en.Position), GroundZ)
                If en.Position.Z < floor Then en.Position = New Vector3(en.Position.X, en.Position.Y, floor)
                If onFoot AndAlso en.Position.Z <= floor Then
                    Dim f As Single = Math.Max(0, 1 - 4 * dt)
                    en.Velocity = New Vector3(en.Velocity.X * f, en.Velocity.Y * f, Math.Max(0, en.Velocity.Z))
                End If
            Next
            ' A ped on foot and the player on foot do not pass through each other: the one moving
            ' towards the other stops where he bumps into him.
            Dim pl As Ped = Game.LocalPlayer.Character
            For Each p As Ped In Peds
                Dim d As Vector3 = pl.Position - p.Position
                If p.CurrentVehicle Is Nothing AndAlso New Vector3(d.X, d.Y, 0).Length() < 1 AndAlso p.Velocity.X * d.X + p.Velocity.Y * d.Y > 0 Then p.Velocity = New Vector3(0, 0, p.Velocity.Z)
                If p.CurrentVehicle Is Nothing AndAlso pl.CurrentVehicle Is Nothing AndAlso New Vector3(d.X, d.Y, 0).Length() < 1 AndAlso pl.Velocity.X * d.X + pl.Velocity.Y * d.Y < 0 Then pl.Velocity = New Vector3(0, 0, pl.Velocity.Z)
            Next
            For Each p As Ped In all.OfType(Of Ped)()
                If p.CurrentVehicle IsNot Nothing Then p.Position = p.CurrentVehicle.Position
                RunAnims(p.Anims, ms)
            Next
            For Each o As [Object] In Objects
                If o.AttachedTo IsNot Nothing Then o.Position = o.AttachedTo.Position
                RunAnims(o.Anims, ms)
            Next
        End Sub
        Private Shared Sub RunAnims(ByVal anims As List(Of PlayingAnim), ByVal ms As Integer)
            For Each a As PlayingAnim In anims.ToList()
                a.Time += ms * a.Speed / PlayingAnim.Duration
                If a.Time >= 1 Then anims.Remove(a)
            Next
        End Sub

        Public Shared Function CreatePed(ByVal m As Model, ByVal pos As Vector3) As Ped
            Dim p As New Ped(m, pos)
            Peds.Add(p)
            Return p
        End Function
        Public Shared Function CreateVehicle(ByVal m As Model, ByVal pos As Vector3) As Vehicle
            Dim v As New Vehicle(m, pos)
            Vehicles.Add(v)
            Return v
        End Function
        Public Shared Function CreateObject(ByVal m As Model, ByVal pos As Vector3) As [Object]
            Dim o As New [Object](m, pos)
            Objects.Add(o)
            Return o
        End Function
        Public Shared Function GetPeds(ByVal pos As Vector3, ByVal radius As Single) As Ped()
            Return Peds.Where(Function(p) p.Exists() AndAlso p.Position.DistanceTo(pos) <= radius).OrderBy(Function(p) p.Position.DistanceTo(pos)).ToArray()
        End Function
        Public Shared Function GetVehicles(ByVal pos As Vector3, ByVal radius As Single) As Vehicle()
            Return Vehicles.Where(Function(v) v.Exists() AndAlso v.Position.DistanceTo(pos) <= radius).OrderBy(Function(v) v.Position.DistanceTo(pos)).ToArray()
        End Function
        Public Shared Function GetAllObjects(ByVal m As Model) As [Object]()
            Return Objects.Where(Function(o) o.Exists() AndAlso o.Model = m).ToArray()
        End Function
        Public Shared Function GetGroundPosition(ByVal pos As Vector3) As Vector3
            Return New Vector3(pos.X, pos.Y, GroundHeight(pos))
        End Function
        Public Shared Function GetGroundPosition(ByVal pos As Vector3, ByVal type As GroundType) As Vector3
            If type = GroundType.Highest Then pos.Z = Single.MaxValue
            Return New Vector3(pos.X, pos.Y, GroundHeight(pos))
        End Function
        ''' <summary>The ground, or the highest roof under the point that it is on or above (within 1).</summary>
        Public Shared Function GroundHeight(ByVal pos As Vector3) As Single
            Dim z As Single = GroundZ
            For Each b As Building In Buildings
                If b.Covers(pos, 0) AndAlso pos.Z >= b.Top - 1 AndAlso b.Top > z Then z = b.Top
            Next
            Return z
        End Function
        ''' <summary>True for a point against (within 0.5 of) or in a building's walls, below its roof.</summary>
        Public Shared Function AgainstWall(ByVal pos As Vector3) As Boolean
            Return Buildings.Exists(Function(b) b.Covers(pos, 0.5F) AndAlso pos.Z < b.Top)
        End Function
        ''' <summary>Streets run every 20 units along X and Y; pavements lie 6 units off them.</summary>
        Public Shared Function GetNextPositionOnStreet(ByVal pos As Vector3) As Vector3
            ' Only X snaps to the 20-unit street grid (for example, X 27 becomes 20), and Y is
            ' kept as given, whereas the game looks up the nearest point on its own road network.
            Return New Vector3(CSng(Math.Round(pos.X / 20) * 20), pos.Y, GroundZ)
        End Function
        Public Shared Function GetNextPositionOnPavement(ByVal pos As Vector3) As Vector3
            Return New Vector3(CSng(Math.Round(pos.X / 20) * 20 + 6), pos.Y, GroundZ)
        End Function
        ''' <summary>
        ''' Empty body in this stub: no collisions are loaded or triggered.
        ''' </summary>
        Public Shared Sub TriggerCollisionsAt(ByVal pos As Vector3)
        End Sub
    End Class

End Namespace
