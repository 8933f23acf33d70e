Imports System.Reflection
Imports GTA
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the host's part for the tests, as the runner does: a fresh world and game folder,
''' the script created by its constructor, its events raised.
''' </summary>
Public Module Host

    ''' <summary>Empties the stand-in world and runs in a fresh copy of the game folder.</summary>
    Public Sub Reset()
        World.Peds.Clear()
        World.Vehicles.Clear()
        World.Objects.Clear()
        World.Blips.Clear()
        Script.Scripts.Clear()
        Native.Function.Calls.Clear()
        Game.HeldKeys.Clear()
        Game.ScriptCamera = Nothing
        Game.GameCamera.Rotation = Vector3.Zero
        Game.TimeScale = 1
        Game.LocalPlayer.CanControlCharacter = True
        Native.Function.HeldButtons.Clear()
        Native.Function.JustPressedButtons.Clear()
        Native.Function.Sticks = {0, 0, 0, 0}
        Native.Function.MouseWheel = 0
        Dim p As Ped = Game.LocalPlayer.Character
        p.Position = New Vector3(0, 0, World.GroundZ)
        p.Velocity = Vector3.Zero
        p.Rotation = Vector3.Zero
        p.FreezePosition = False
        p.isRagdoll = False
        p.Anims.Clear()
        p.Weapons.Current = Weapon.Unarmed
        p.Model = New Model("player")
        p.MaxHealth = 200
        p.Health = 200
        p.Armor = 0
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "game" & Guid.NewGuid().ToString("N"))
        Dim src As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "game")
        For Each f As String In IO.Directory.GetFiles(src, "*", IO.SearchOption.AllDirectories)
            Dim target As String = IO.Path.Combine(dir, f.Substring(src.Length + 1))
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
            IO.File.Copy(f, target)
        Next
        IO.Directory.CreateDirectory(dir)
        Environment.CurrentDirectory = dir
    End Sub

    ''' <summary>Starts Spiderman as the runner does, its mod menu answering "add" (onAdd sees each request).</summary>
    Public Function StartSpiderman(Optional ByVal onAdd As Action(Of Object()) = Nothing) As Spiderman
        Script.OtherScript = Sub(sender, guid, command, args)
                                 If onAdd IsNot Nothing Then onAdd(args)
                                 sender.Commands("modMenuAdded")(Nothing, New ObjectCollection(Nothing))
                             End Sub
        Try
            Dim s As New Spiderman()
            ' Shared, so a test that slowed time would slow the next one.
            SetField(s, "currentTimeScale", 1.0)
            Return s
        Finally
            Script.OtherScript = Nothing
        End Try
    End Function

    ''' <summary>Keys pressed and let go, as the host raises them.</summary>
    Public Sub Press(ByVal s As Script, ByVal ParamArray ks() As Windows.Forms.Keys)
        For Each k As Windows.Forms.Keys In ks
            s.DoKeyDown(k)
            s.DoKeyUp(k)
        Next
    End Sub

    Public Function Field(ByVal o As Object, ByVal name As String) As Object
        Dim t As Type = If(TypeOf o Is Type, CType(o, Type), o.GetType())
        Return t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).GetValue(If(TypeOf o Is Type, Nothing, o))
    End Function

    Public Sub SetField(ByVal o As Object, ByVal name As String, ByVal value As Object)
        o.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).SetValue(o, value)
    End Sub

    ''' <summary>Calls one of the script's own methods, as its handlers do.</summary>
    Public Function Run(ByVal o As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Try
            Return o.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).Invoke(o, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>What one frame draws.</summary>
    Public Function Screen(ByVal s As Script) As String
        Dim g As New Graphics
        s.DoDraw(g)
        Return String.Join("|", g.Lines)
    End Function

    Public Function NativesCalled(ByVal name As String) As List(Of String)
        Return Native.Function.Calls.Where(Function(c) c.StartsWith(name & "(")).ToList()
    End Function

End Module
