' Stand-in for the game's script host: the runner. It loads a script assembly, creates each
' Script class in it, raises Tick at its Interval and PerFrameDrawing each frame, takes input
' lines on standard input, prints what the scripts show, and plays the mod menu script's part.
Imports System.Windows.Forms
Imports GTA

Module Runner

    Const ModMenuGuid As String = "54934b85-ffff-ffff-ffff-1051db2f6b29"
    Const FrameMs As Integer = 20
    ''' <summary>Scripts the mod menu added: their GUID and the name they gave.</summary>
    ReadOnly menuScripts As New Dictionary(Of String, String)
    ReadOnly lastTick As New Dictionary(Of Script, Date)
    ReadOnly input As New Concurrent.BlockingCollection(Of String)
    Dim lastScreen As String = ""

    Sub Main(ByVal args() As String)
        If args.Length = 0 Then
            Console.WriteLine("usage: Runner.exe <script dll> [<script dll> ...]")
            Environment.Exit(2)
        End If
        Script.OtherScript = AddressOf ModMenu
        Dim reader As New Threading.Thread(Sub()
                                               Dim line As String = Console.ReadLine()
                                               While line IsNot Nothing
                                                   input.Add(line)
                                                   line = Console.ReadLine()
                                               End While
                                               input.CompleteAdding()
                                           End Sub)
        reader.IsBackground = True
        reader.Start()
        For Each dll As String In args
            For Each t As Type In Reflection.Assembly.LoadFrom(dll).GetTypes()
                If t.IsSubclassOf(GetType(Script)) AndAlso Not t.IsAbstract Then
                    Console.WriteLine("start: " & t.Name)
                    Try
                        Activator.CreateInstance(t)
                    Catch ex As Exception
                        Console.WriteLine("error: " & t.Name & ": " & If(ex.InnerException, ex).ToString())
                    End Try
                End If
            Next
        Next
        Do
            Dim line As String = Nothing
            If input.TryTake(line, FrameMs) Then
                If Not Command(line.Trim()) Then Exit Do
            ElseIf input.IsCompleted Then
                Exit Do
            End If
            Frame()
        Loop
    End Sub

    ''' <summary>One frame: ticks that are due, then drawing; what the screen shows is printed when it changes.</summary>
    Sub Frame()
        World.Advance(FrameMs)
        For Each s As Script In Script.Scripts.ToList()
            If Not lastTick.ContainsKey(s) OrElse Now.Subtract(lastTick(s)).TotalMilliseconds >= s.Interval Then
                lastTick(s) = Now
                Guard(AddressOf s.DoTick)
            End If
        Next
        Dim g As New Graphics
        For Each s As Script In Script.Scripts.ToList()
            Guard(Sub() s.DoDraw(g))
        Next
        If Now < Native.Function.PrintedUntil Then g.Lines.Add(Native.Function.PrintedText)
        SyncLock Game.Console.Lines
            For Each l As String In Game.Console.Lines
                Console.WriteLine("console: " & l)
            Next
            Game.Console.Lines.Clear()
        End SyncLock
        Dim screen As String = String.Join(Environment.NewLine, g.Lines.Select(Function(l) "screen: " & l))
        If screen <> lastScreen Then
            lastScreen = screen
            Console.WriteLine(If(screen = "", "screen: (nothing)", screen))
        End If
    End Sub

    Sub Guard(ByVal a As Action)
        Try
            a()
        Catch ex As Exception
            Console.WriteLine("error: " & ex.ToString())
        End Try
    End Sub

    Function ParseKey(ByVal name As String) As Keys
        Return CType([Enum].Parse(GetType(Keys), name, True), Keys)
    End Function

    ''' <summary>One input line. False ends the run.</summary>
    Function Command(ByVal line As String) As Boolean
        Dim w() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If w.Length = 0 OrElse w(0).StartsWith("#") Then Return True
        Dim player As Ped = Game.LocalPlayer.Character
        Try
            Select Case w(0).ToLowerInvariant()
                Case "press"
                    Dim k As Keys = ParseKey(w(1))
                    Game.HeldKeys.Add(k)
                    ForEachScript(Sub(s) s.DoKeyDown(k))
                    ' Held until every script has ticked once with the key down.
                    Dim until As Date = Now.AddMilliseconds(Script.Scripts.Max(Function(s) s.Interval) + FrameMs)
                    Do
                        Threading.Thread.Sleep(FrameMs)
                        Frame()
                    Loop While Now < until
                    Game.HeldKeys.Remove(k)
                    ForEachScript(Sub(s) s.DoKeyUp(k))
                Case "hold"
                    Dim k As Keys = ParseKey(w(1))
                    Game.HeldKeys.Add(k)
                    ForEachScript(Sub(s) s.DoKeyDown(k))
                Case "release"
                    Dim k As Keys = ParseKey(w(1))
                    Game.HeldKeys.Remove(k)
                    ForEachScript(Sub(s) s.DoKeyUp(k))
                Case "button"
                    Native.Function.HeldButtons.Add(CInt(w(1)))
                    Native.Function.JustPressedButtons.Add(CInt(w(1)))
                Case "unbutton"
                    Native.Function.HeldButtons.Remove(CInt(w(1)))
                    ' A press no script read while the button was down is over too.
                    Native.Function.JustPressedButtons.Remove(CInt(w(1)))
                Case "stick"
                    Native.Function.Sticks = w.Skip(1).Select(Function(x) CInt(x)).ToArray()
                Case "mouse"
                    Native.Function.MouseX = CInt(w(1))
                    Native.Function.MouseY = CInt(w(2))
                Case "wheel"
                    Native.Function.MouseWheel = CInt(w(1))
                Case "console"
                    Dim text As String = line.Substring(w(0).Length).Trim()
                    ForEachScript(Sub(s) s.DoConsoleCommand(text))
                Case "wait"
                    Dim until As Date = Now.AddMilliseconds(CInt(w(1)))
                    While Now < until
                        Threading.Thread.Sleep(FrameMs)
                        Frame()
                    End While
                Case "ped"
                    Dim p As Ped = World.CreatePed("m_y_thief", player.Position.Around(If(IsNumeric(w(w.Length - 1)), CSng(w(w.Length - 1)), 6)))
                    If w.Length > 1 AndAlso w(1) = "armed" Then p.Weapons.Uzi.Ammo = 100 : p.Weapons.Uzi.Select()
                    Console.WriteLine("placed: ped #" & p.Id)
                Case "vehicle"
                    Dim v As Vehicle = World.CreateVehicle(If(w.Length > 1, w(1), "patriot"), player.Position.Around(8))
                    If v.Model.isHelicopter Then v.Position = v.Position + Vector3.WorldUp * 20
                    If w.Length > 2 AndAlso w(2) = "driver" Then World.CreatePed("m_y_thief", v.Position).Task.WarpIntoVehicle(v, VehicleSeat.Driver)
                    Console.WriteLine("placed: vehicle #" & v.Id)
                Case "kill"
                    Dim p As Ped = World.Peds.Find(Function(x) x.Id = CInt(w(1)))
                    p.Health = -1
                Case "teleport"
                    player.Position = New Vector3(CSng(w(1)), CSng(w(2)), World.GroundZ)
                Case "menu"
                    For Each guid As String In menuScripts.Keys
                        Dim s As Script = Script.Scripts.Find(Function(x) x.GUID.ToString() = guid)
                        Dim cmd As String = If(w(1) = "open", "mainMenuShow", "mainMenuClose")
                        If s.Commands.ContainsKey(cmd) Then Guard(Sub() s.Commands(cmd)(Nothing, New ObjectCollection(Nothing)))
                    Next
                Case "world"
                    PrintWorld()
                Case "natives"
                    SyncLock Native.Function.Calls
                        For Each c As String In Native.Function.Calls
                            Console.WriteLine("native: " & c)
                        Next
                        Native.Function.Calls.Clear()
                    End SyncLock
                Case "quit"
                    Return False
                Case Else
                    Console.WriteLine("unknown: " & line)
            End Select
        Catch ex As Exception
            Console.WriteLine("bad input: " & line & " (" & ex.Message & ")")
        End Try
        Return True
    End Function

    Sub ForEachScript(ByVal a As Action(Of Script))
        For Each s As Script In Script.Scripts.ToList()
            Guard(Sub() a(s))
        Next
    End Sub

    ''' <summary>The mod menu script: answers "add" through the script's modMenuAdded command.</summary>
    Sub ModMenu(ByVal sender As Script, ByVal guid As String, ByVal command As String, ByVal args() As Object)
        ' Only the mod menu's "add" command gets an answer here; a command sent to any other GUID,
        ' or any other command, is dropped silently, unlike the host, which hands a command to
        ' whichever running script has that GUID.
        If guid <> ModMenuGuid OrElse command <> "add" Then Return
        Dim scriptGuid As String = CStr(args(0))
        If Not menuScripts.ContainsKey(scriptGuid) Then Console.WriteLine("modmenu: added " & CStr(args(1)))
        menuScripts(scriptGuid) = CStr(args(1))
        If sender.Commands.ContainsKey("modMenuAdded") Then sender.Commands("modMenuAdded")(Nothing, New ObjectCollection(Nothing))
    End Sub

    Sub PrintWorld()
        Dim player As Ped = Game.LocalPlayer.Character
        Console.WriteLine("world: player " & Describe(player))
        For Each p As Ped In World.Peds.Where(Function(x) x.Exists())
            Console.WriteLine("world: ped " & Describe(p))
        Next
        For Each v As Vehicle In World.Vehicles.Where(Function(x) x.Exists())
            Console.WriteLine("world: vehicle " & v.ToString() & If(v.bMission, " held", " released") &
                              String.Concat(v.Seats.Select(Function(kv) " " & kv.Key.ToString() & " #" & kv.Value.Id)))
        Next
        For Each o As [Object] In World.Objects.Where(Function(x) x.Exists())
            Console.WriteLine("world: object " & o.ToString() & If(o.AttachedTo Is Nothing, "", " attached to #" & o.AttachedTo.Id))
        Next
        For Each b As Blip In World.Blips.Where(Function(x) x.Exists())
            Console.WriteLine("world: blip " & b.Color.ToString() & " """ & b.Name & """ on #" & b.Owner.Id)
        Next
        If Game.ScriptCamera IsNot Nothing Then Console.WriteLine("world: camera at " & Game.ScriptCamera.Position.ToString() & " fov " & Game.ScriptCamera.FOV)
        Console.WriteLine("world: time scale " & Game.TimeScale)
    End Sub

    Function Describe(ByVal p As Ped) As String
        Return p.ToString() & " health " & p.Health & " armour " & p.Armor & If(p.bMission, " held", " released") &
            If(p.Weapons.Current <> Weapon.Unarmed, " armed " & p.Weapons.Current.ToString(), "") &
            If(p.CurrentVehicle IsNot Nothing, " in vehicle #" & p.CurrentVehicle.Id, "") &
            If(p.TaskName <> "", " task " & p.TaskName, "") & If(p.isRagdoll, " ragdoll", "") &
            If(p.Velocity.Length() > 0, " velocity " & p.Velocity.ToString(), "") &
            String.Concat(p.Anims.Select(Function(a) " anim " & a.SetName & "/" & a.Name & " " & a.Time.ToString("0.00")))
    End Function

End Module
