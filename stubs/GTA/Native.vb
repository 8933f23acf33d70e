' Stand-in for the host's GTA.Native namespace: natives called by name. Each call is recorded;
' the few natives whose answers the scripts read answer from the stand-in world or the runner.
Namespace GTA.Native

    Public Class Pointer
        Public ReadOnly Type As Type
        Public Value As Object
        Public Sub New(ByVal t As Type)
            Type = t
            Value = If(t.IsValueType, Activator.CreateInstance(t), Nothing)
        End Sub
        Public Sub SetValue(ByVal v As Object)
            Value = Convert.ChangeType(v, Type)
        End Sub
    End Class

    Public Class Parameter
        Public ReadOnly Value As Object
        Public Sub New(ByVal v As Object)
            Value = v
        End Sub
        Public Shared Widening Operator CType(ByVal v As Integer) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Single) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Double) As Parameter
            Return New Parameter(CSng(v))
        End Operator
        Public Shared Widening Operator CType(ByVal v As Boolean) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As String) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Entity) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Player) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Pointer) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Camera) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Vector3) As Parameter
            Return New Parameter(v)
        End Operator
        Public Overrides Function ToString() As String
            If Value Is Nothing Then Return "Nothing"
            If TypeOf Value Is Pointer Then Return "ptr"
            If TypeOf Value Is Entity Then Return "#" & CType(Value, Entity).Id
            If TypeOf Value Is String Then Return """" & CStr(Value) & """"
            Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class [Function]
        ''' <summary>Every native called, as "NAME(args)", for the runner to print.</summary>
        Public Shared ReadOnly Calls As New List(Of String)
        ''' <summary>Pad buttons the runner holds, and those pressed since the last frame.</summary>
        Public Shared ReadOnly HeldButtons As New HashSet(Of Integer)
        Public Shared ReadOnly JustPressedButtons As New HashSet(Of Integer)
        ''' <summary>Sticks: left X, left Y, right X, right Y (-128 to 127); mouse move and wheel.</summary>
        Public Shared Sticks() As Integer = {0, 0, 0, 0}
        Public Shared MouseX, MouseY, MouseWheel As Integer
        Private Shared lastSoundId As Integer
        ''' <summary>The text a PRINT_* native shows, and until when.</summary>
        Public Shared PrintedText As String = ""
        Public Shared PrintedUntil As Date

        Public Shared Sub [Call](ByVal name As String, ByVal ParamArray args() As Parameter)
            Answer(name, args)
        End Sub
        Public Shared Function [Call](Of T)(ByVal name As String, ByVal ParamArray args() As Parameter) As T
            Dim a As Object = Answer(name, args)
            If a Is Nothing Then Return Nothing
            Return CType(Convert.ChangeType(a, GetType(T)), T)
        End Function

        Private Shared Function Arg(ByVal args() As Parameter, ByVal i As Integer) As Object
            Return If(args IsNot Nothing AndAlso i < args.Length AndAlso args(i) IsNot Nothing, args(i).Value, Nothing)
        End Function
        Private Shared Sub Put(ByVal args() As Parameter, ByVal i As Integer, ByVal v As Object)
            Dim p As Pointer = TryCast(Arg(args, i), Pointer)
            If p IsNot Nothing Then p.SetValue(v)
        End Sub
        Private Shared Function FindAnim(ByVal args() As Parameter) As PlayingAnim
            Dim p As Ped = TryCast(Arg(args, 0), Ped)
            If p Is Nothing Then Return Nothing
            Return p.FindAnim(CStr(Arg(args, 1)), CStr(Arg(args, 2)))
        End Function
        Private Shared Function FindObjectAnim(ByVal args() As Parameter) As PlayingAnim
            Dim o As [Object] = TryCast(Arg(args, 0), [Object])
            If o Is Nothing Then Return Nothing
            Return o.Anims.Find(Function(a) String.Equals(a.Name, CStr(Arg(args, 1)), StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function Answer(ByVal name As String, ByVal args() As Parameter) As Object
            SyncLock Calls
                Calls.Add(name & "(" & String.Join(", ", If(args, New Parameter() {}).Select(Function(p) If(p Is Nothing, "Nothing", p.ToString()))) & ")")
            End SyncLock
            Select Case name.ToUpperInvariant()
                Case "PRINT_STRING_WITH_LITERAL_STRING_NOW", "PRINT_STRING_WITH_LITERAL_STRING"
                    PrintedText = CStr(Arg(args, 1))
                    PrintedUntil = Now.AddMilliseconds(CInt(Arg(args, 2)))
                Case "GET_VIEWPORT_POSITION_OF_COORD"
                    Dim c As Camera = Game.CurrentCamera
                    Dim d As Vector3 = New Vector3(CSng(Arg(args, 0)), CSng(Arg(args, 1)), CSng(Arg(args, 2))) - c.Position
                    Dim side As Single = Helper.DirectionToHeading(d) - c.Heading
                    ' The screen position is a linear guess: the heading and pitch offsets are
                    ' divided by the field of view, with no projection and no aspect ratio, unlike
                    ' the game's own viewport mapping.
                    Put(args, 4, 0.5F - side / c.FOV)
                    Put(args, 5, 0.5F - (Helper.DirectionToRotation(d).X - c.Rotation.X) / c.FOV)
                Case "CAM_IS_SPHERE_VISIBLE"
                    Dim c As Camera = Game.CurrentCamera
                    Dim d As Vector3 = New Vector3(CSng(Arg(args, 1)), CSng(Arg(args, 2)), CSng(Arg(args, 3))) - c.Position
                    ' Only checks that the point lies in front of the camera; the radius and the
                    ' field of view are ignored, unlike the game, which tests the sphere against
                    ' the camera's view.
                    Put(args, 5, d.X * c.Direction.X + d.Y * c.Direction.Y + d.Z * c.Direction.Z > 0)
                Case "TASK_CAR_MISSION_COORS_TARGET"
                    CType(Arg(args, 0), Ped).TaskName = "car mission to " & New Vector3(CSng(Arg(args, 2)), CSng(Arg(args, 3)), CSng(Arg(args, 4))).ToString()
                Case "GET_GROUND_Z_FOR_3D_COORD"
                    Put(args, 3, World.GroundHeight(New Vector3(CSng(Arg(args, 0)), CSng(Arg(args, 1)), CSng(Arg(args, 2)))))
                Case "ATTACH_OBJECT_TO_PED_PHYSICALLY"
                    Dim o As [Object] = TryCast(Arg(args, 0), [Object])
                    If o IsNot Nothing Then o.AttachToPed(CType(Arg(args, 1), Ped), Bone.Root, Vector3.Zero, Vector3.Zero)
                Case "HAS_OBJECT_COLLIDED_WITH_ANYTHING"
                    Dim o As [Object] = TryCast(Arg(args, 0), [Object])
                    ' A wall, or a ped on foot it touches (a web stun shot hitting its target).
                    Return o IsNot Nothing AndAlso (World.AgainstWall(o.Position) OrElse World.Peds.Exists(Function(p) p.Exists() AndAlso p.CurrentVehicle Is Nothing AndAlso p.isTouching(o)))
                Case "DAMAGE_CHAR"
                    Dim p As Ped = TryCast(Arg(args, 0), Ped)
                    If p IsNot Nothing Then p.Health -= CInt(Arg(args, 1))
                Case "ARE_ENEMY_PEDS_IN_AREA"
                    ' Peds hostile to the given one within the radius: flagged enemies, those who
                    ' hate the player, and those holding a weapon (the runner's armed peds).
                    Dim c As New Vector3(CSng(Arg(args, 1)), CSng(Arg(args, 2)), CSng(Arg(args, 3)))
                    Return World.Peds.Exists(Function(p) p.Exists() AndAlso p IsNot Arg(args, 0) AndAlso p.Health > 0 AndAlso p.Position.DistanceTo(c) <= CSng(Arg(args, 4)) AndAlso
                        (p.Enemy OrElse (p.Relationships.ContainsKey(RelationshipGroup.Player) AndAlso p.Relationships(RelationshipGroup.Player) = Relationship.Hate) OrElse p.Weapons.Current <> Weapon.Unarmed))
                Case "IS_BUTTON_PRESSED"
                    SyncLock HeldButtons
                        Return HeldButtons.Contains(CInt(Arg(args, 1)))
                    End SyncLock
                Case "IS_BUTTON_JUST_PRESSED"
                    SyncLock HeldButtons
                        Return JustPressedButtons.Remove(CInt(Arg(args, 1)))
                    End SyncLock
                Case "GET_POSITION_OF_ANALOGUE_STICKS"
                    For i As Integer = 0 To 3
                        Put(args, i + 1, Sticks(i))
                    Next
                Case "GET_MOUSE_INPUT"
                    Put(args, 0, MouseX)
                    Put(args, 1, MouseY)
                    MouseX = 0
                    MouseY = 0
                Case "GET_MOUSE_WHEEL"
                    Put(args, 0, MouseWheel)
                    MouseWheel = 0
                Case "IS_CHAR_PLAYING_ANIM"
                    Return FindAnim(args) IsNot Nothing
                Case "GET_CHAR_ANIM_CURRENT_TIME"
                    Dim a As PlayingAnim = FindAnim(args)
                    Put(args, 3, If(a Is Nothing, 0, a.Time))
                Case "SET_CHAR_ANIM_SPEED"
                    Dim a As PlayingAnim = FindAnim(args)
                    If a IsNot Nothing Then a.Speed = CSng(Arg(args, 3))
                Case "SET_CHAR_ANIM_CURRENT_TIME"
                    Dim a As PlayingAnim = FindAnim(args)
                    If a IsNot Nothing Then a.Time = CSng(Arg(args, 3))
                Case "PLAY_OBJECT_ANIM"
                    Dim o As [Object] = TryCast(Arg(args, 0), [Object])
                    If o IsNot Nothing Then
                        o.Anims.Clear()
                        o.Anims.Add(New PlayingAnim With {.Name = CStr(Arg(args, 1)), .SetName = CStr(Arg(args, 2))})
                    End If
                Case "IS_OBJECT_PLAYING_ANIM"
                    Return FindObjectAnim(args) IsNot Nothing
                Case "GET_OBJECT_ANIM_CURRENT_TIME"
                    Dim a As PlayingAnim = FindObjectAnim(args)
                    Put(args, 3, If(a Is Nothing, 0, a.Time))
                Case "HAS_MODEL_LOADED", "HAS_ANIMS_LOADED", "IS_MODEL_IN_CDIMAGE"
                    ' These answer True at once, unlike the game, where a model or anim set reads
                    ' false until it has streamed in; IS_MODEL_IN_CDIMAGE is also true for any
                    ' hash.
                    Return True
                Case "GET_SOUND_ID"
                    lastSoundId += 1
                    Return lastSoundId
                Case "CHANGE_PLAYER_MODEL"
                    Dim hash As Integer = CInt(Arg(args, 1))
                    Game.LocalPlayer.Character.Model = If(Models.ContainsKey(hash), Models(hash), New Model(hash))
                Case "GET_GAME_CAM"
                    ' Every request gets camera handle 1, whatever camera the game would be
                    ' showing.
                    Put(args, 0, 1)
                Case "ATTACH_CAM_TO_PED"
                    CType(Arg(args, 0), Camera).AttachedTo = TryCast(Arg(args, 1), Ped)
                Case "UNATTACH_CAM"
                    CType(Arg(args, 0), Camera).AttachedTo = Nothing
                Case "SET_CAM_ATTACH_OFFSET"
                    ' The offset is along the world's axes (SET_CAM_ATTACH_OFFSET_IS_RELATIVE 0).
                    Dim c As Camera = CType(Arg(args, 0), Camera)
                    If c.AttachedTo IsNot Nothing Then c.Position = c.AttachedTo.Position + New Vector3(CSng(Arg(args, 1)), CSng(Arg(args, 2)), CSng(Arg(args, 3)))
                Case "GET_CAM_POS"
                    Dim c As Camera = Game.CurrentCamera
                    Put(args, 1, c.Position.X)
                    Put(args, 2, c.Position.Y)
                    Put(args, 3, c.Position.Z)
                Case "GET_CAM_ROT"
                    Dim c As Camera = Game.CurrentCamera
                    Put(args, 1, c.Rotation.X)
                    Put(args, 2, c.Rotation.Y)
                    Put(args, 3, c.Rotation.Z)
                Case "GET_CAM_FOV"
                    Put(args, 1, Game.CurrentCamera.FOV)
                Case "GET_TIME_SCALE"
                    Return Game.TimeScale
                Case "SET_TIME_SCALE"
                    Game.TimeScale = CSng(Arg(args, 0))
                Case "GET_SCREEN_RESOLUTION"
                    Put(args, 0, Game.Resolution.Width)
                    Put(args, 1, Game.Resolution.Height)
            End Select
            Return Nothing
        End Function

        ''' <summary>Models by hash, so a hash handed to a native can be named again.</summary>
        Public Shared ReadOnly Models As New Dictionary(Of Integer, Model)
    End Class

End Namespace
