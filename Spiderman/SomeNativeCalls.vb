Imports GTA
Imports GTA.Native
Imports System.Drawing

''' <summary>
''' Helpers shared by the scripts: animations, sounds, particles, camera and screen natives.
''' RandomCrimes lives in another assembly, so every member here is Public.
''' </summary>
Public Class SomeNativeCalls

    'Settings file of the script that created this instance (.\Scripts\<script name>.ini)
    Public mainSettings As CustomIniFile
    Public mouseWheelState As TMouseWheelState = TMouseWheelState.none
    Private scriptName As String

    'Hash of the script assembly, set by getMyHash
    Public Shared myHash As String = ""

    'Entities made collision proof by protectEntities(pos, radius)
    Private Shared protectedPeds As New List(Of GTA.Ped)
    Private Shared protectedVehicles As New List(Of GTA.Vehicle)

    Public Enum TMouseWheelState
        none
        scrollUp
        scrollDown
    End Enum

    ''' <summary>Weapon type id of a ped's current weapon and the model of its world object.</summary>
    Public Class TWeaponsCfg
        Public weaponID As Integer
        Public mModel As GTA.Model
        Public Sub New(ByVal id As Integer, ByVal m As GTA.Model)
            weaponID = id
            mModel = m
        End Sub
    End Class

    ''' <summary>
    ''' Text shown on screen for a given time. Display sets it, Tick draws it on every
    ''' PerFrameDrawing while it lasts.
    ''' </summary>
    Public Class TDisplayMsg
        Private text As String = ""
        Private timeEnd As DateTime = Now

        Public Sub Display(ByVal smsg As String, ByVal time As Integer)
            text = smsg
            timeEnd = Now.AddMilliseconds(time)
        End Sub

        Public Sub Tick(ByVal e As GTA.GraphicsEventArgs)
            If text = "" OrElse Now > timeEnd Then Return
            Try
                e.Graphics.DrawText(text, Game.Resolution.Width * 0.3F, Game.Resolution.Height * 0.8F, Color.White)
            Catch ex As Exception
            End Try
        End Sub
    End Class

    'The calling assembly is the script that creates this instance
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Sub New()
        scriptName = System.Reflection.Assembly.GetCallingAssembly().GetName().Name
        mainSettings = New CustomIniFile(".\Scripts\" & scriptName & ".ini")
    End Sub

    Public Function getScriptName() As String
        Return scriptName
    End Function

    'MD5 of the calling script's file
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Shared Function getMyHash() As String
        Try
            Dim sFile As String = System.Reflection.Assembly.GetCallingAssembly().Location
            Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                Using fs As New System.IO.FileStream(sFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                    myHash = BitConverter.ToString(md5.ComputeHash(fs)).Replace("-", "")
                End Using
            End Using
        Catch ex As Exception
            myHash = ""
        End Try
        Return myHash
    End Function

    'Nothing means the player
    Private Shared Function getPed(ByVal ped As GTA.Ped) As GTA.Ped
        If ped Is Nothing Then Return Game.LocalPlayer.Character
        Return ped
    End Function

    'ANIMATIONS
    Public Sub securePlayAnim(ByVal ped As GTA.Ped, ByVal animSet As GTA.AnimationSet, ByVal animName As String, ByVal blend As Double, ByVal flags As GTA.AnimationFlags)
        Try
            getPed(ped).Animation.Play(animSet, animName, CSng(blend), flags)
        Catch ex As Exception
        End Try
    End Sub

    'True while the anim plays and its current time (0 to 1) is below maxTime
    Public Function isPlayingAnim(ByVal ped As GTA.Ped, ByVal animSet As String, ByVal animName As String, ByVal maxTime As Double) As Boolean
        Try
            ped = getPed(ped)
            If Not Native.Function.Call(Of Boolean)("IS_CHAR_PLAYING_ANIM", ped, animSet, animName) Then Return False
            Dim animTime As New Pointer(GetType(Single))
            Native.Function.Call("GET_CHAR_ANIM_CURRENT_TIME", ped, animSet, animName, animTime)
            Return CSng(animTime.Value) < maxTime
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub setAnimSpeed(ByVal ped As GTA.Ped, ByVal animSet As String, ByVal animName As String, ByVal speed As Double)
        Try
            Native.Function.Call("SET_CHAR_ANIM_SPEED", getPed(ped), animSet, animName, CSng(speed))
        Catch ex As Exception
        End Try
    End Sub

    Public Sub setAnimPercent(ByVal ped As GTA.Ped, ByVal animSet As String, ByVal animName As String, ByVal percent As Double)
        Try
            Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", getPed(ped), animSet, animName, CSng(percent))
        Catch ex As Exception
        End Try
    End Sub

    'ENTITIES
    'Releases a ped, never the player
    Public Sub NoLongerNeededSafely(ByVal p As GTA.Ped)
        Try
            If p Is Nothing OrElse Not p.Exists() OrElse p = Game.LocalPlayer.Character Then Return
            p.NoLongerNeeded()
        Catch ex As Exception
        End Try
    End Sub

    'Releases a vehicle, never the one the player is in
    Public Sub NoLongerNeededSafely(ByVal v As GTA.Vehicle)
        Try
            If v Is Nothing OrElse Not v.Exists() Then Return
            If Native.Function.Call(Of Boolean)("IS_CHAR_IN_CAR", Game.LocalPlayer.Character, v) Then Return
            v.NoLongerNeeded()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub NoLongerNeededSafely(ByVal o As GTA.Object)
        Try
            If o Is Nothing OrElse Not o.Exists() Then Return
            o.NoLongerNeeded()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' With a position, peds and vehicles within radius become collision proof (for a warp or a
    ''' push); without arguments the ones protected before get their proofs back.
    ''' </summary>
    Public Shared Sub protectEntities(Optional ByVal pos As GTA.Vector3 = Nothing, Optional ByVal radius As Double = 0)
        Try
            If radius <= 0 Then
                For Each p As GTA.Ped In protectedPeds
                    If p.Exists() Then Native.Function.Call("SET_CHAR_PROOFS", p, False, False, False, False, False)
                Next
                For Each v As GTA.Vehicle In protectedVehicles
                    If v.Exists() Then Native.Function.Call("SET_CAR_PROOFS", v, False, False, False, False, False)
                Next
                protectedPeds.Clear()
                protectedVehicles.Clear()
                Return
            End If
            For Each p As GTA.Ped In World.GetPeds(pos, CSng(radius))
                Native.Function.Call("SET_CHAR_PROOFS", p, False, False, False, True, False)
                protectedPeds.Add(p)
            Next
            For Each v As GTA.Vehicle In World.GetVehicles(pos, CSng(radius))
                Native.Function.Call("SET_CAR_PROOFS", v, False, False, False, True, False)
                protectedVehicles.Add(v)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Peds within radius of pos, except the player and the ones in exclude, react to danger:
    ''' mode 1 cowers, any other mode flees from the player.
    ''' </summary>
    Public Sub scarePeds(ByVal pos As GTA.Vector3, ByVal radius As Double, ByVal mode As Integer, Optional ByVal exclude As List(Of GTA.Ped) = Nothing)
        Try
            Dim player As GTA.Ped = Game.LocalPlayer.Character
            For Each p As GTA.Ped In World.GetPeds(pos, CSng(radius))
                Try
                    If Not p.Exists() OrElse p = player Then Continue For
                    If exclude IsNot Nothing AndAlso exclude.Contains(p) Then Continue For
                    If mode = 1 Then
                        Native.Function.Call("TASK_COWER", p)
                    Else
                        Native.Function.Call("TASK_SMART_FLEE_CHAR", p, player, 100.0F, 10000)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    'Current weapon of a ped and its object model, Nothing when unarmed
    Public Function getPedWeaponConfig(ByVal ped As GTA.Ped) As TWeaponsCfg
        Try
            Dim weapon As New Pointer(GetType(Integer))
            Native.Function.Call("GET_CURRENT_CHAR_WEAPON", getPed(ped), weapon)
            If CInt(weapon.Value) <= 0 Then Return Nothing
            Dim modelHash As New Pointer(GetType(Integer))
            Native.Function.Call("GET_WEAPONTYPE_MODEL", CInt(weapon.Value), modelHash)
            Return New TWeaponsCfg(CInt(weapon.Value), New GTA.Model(CInt(modelHash.Value)))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    'The object of the list nearest to the ped's right hand (within 2 units), or Nothing
    Public Function getPedWeaponObject(ByVal ped As GTA.Ped, ByVal objs() As GTA.Object) As GTA.Object
        Dim found As GTA.Object = Nothing
        Try
            Dim handPos As GTA.Vector3 = getPed(ped).GetBonePosition(GTA.Bone.RightHand)
            Dim minDist As Double = 2
            For Each o As GTA.Object In objs
                If o Is Nothing OrElse Not o.Exists() Then Continue For
                Dim dist As Double = o.Position.DistanceTo(handPos)
                If dist < minDist Then
                    minDist = dist
                    found = o
                End If
            Next
        Catch ex As Exception
        End Try
        Return found
    End Function

    Public Sub changeWantedLevel(ByVal level As Integer, ByVal bApplyNow As Boolean)
        Try
            Native.Function.Call("ALTER_WANTED_LEVEL", Game.LocalPlayer, level)
            If bApplyNow Then Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Game.LocalPlayer)
        Catch ex As Exception
        End Try
    End Sub

    'WORLD
    'Ground under pos; bFromSky looks from high above, so roofs count as ground
    Public Shared Function getGroundPos(ByVal pos As GTA.Vector3, ByVal bFromSky As Boolean) As GTA.Vector3
        Try
            Dim groundZ As New Pointer(GetType(Single))
            Dim z As Single = pos.Z
            If bFromSky Then z = 1000.0F
            Native.Function.Call("GET_GROUND_Z_FOR_3D_COORD", pos.X, pos.Y, z, groundZ)
            Return New GTA.Vector3(pos.X, pos.Y, CSng(groundZ.Value))
        Catch ex As Exception
            Return pos
        End Try
    End Function

    'Difference from heading h2 to h1 in degrees, between -180 and 180
    Public Shared Function headingDiff(ByVal h1 As Double, ByVal h2 As Double) As Double
        Dim diff As Double = (h1 - h2) Mod 360
        If diff > 180 Then diff -= 360
        If diff < -180 Then diff += 360
        Return diff
    End Function

    Public Shared Function closeTo(ByVal value As Double, ByVal target As Double, ByVal tolerance As Double) As Boolean
        Return Math.Abs(value - target) <= tolerance
    End Function

    Public Shared Sub waitEx(ByVal ms As Integer)
        Game.WaitInCurrentScript(ms)
    End Sub

    'bShow prints on screen, bLog to the game console
    Public Shared Sub debugMsg(ByVal smsg As String, ByVal time As Integer, ByVal bShow As Boolean, ByVal bLog As Boolean)
        Try
            If bShow Then Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
            If bLog Then Game.Console.Print(smsg)
        Catch ex As Exception
        End Try
    End Sub

    'CONTROLS
    Public Function isGameKeyDown(ByVal key As GTA.GameKey) As Boolean
        Try
            Return Game.isGameKeyPressed(key)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub updateMouseWheel()
        Try
            Dim wheel As New Pointer(GetType(Integer))
            Native.Function.Call("GET_MOUSE_WHEEL", wheel)
            If CInt(wheel.Value) > 0 Then
                mouseWheelState = TMouseWheelState.scrollUp
            ElseIf CInt(wheel.Value) < 0 Then
                mouseWheelState = TMouseWheelState.scrollDown
            Else
                mouseWheelState = TMouseWheelState.none
            End If
        Catch ex As Exception
            mouseWheelState = TMouseWheelState.none
        End Try
    End Sub

    'Mouse movement since the last frame, in pixels or, with bNormalized, in screen fractions
    Public Shared Function getMouseMovementPixel(ByVal bNormalized As Boolean) As GTA.Vector2
        Try
            Dim x As New Pointer(GetType(Integer))
            Dim y As New Pointer(GetType(Integer))
            Native.Function.Call("GET_MOUSE_INPUT", x, y)
            If bNormalized Then Return New GTA.Vector2(CSng(CInt(x.Value) / Game.Resolution.Width), CSng(CInt(y.Value) / Game.Resolution.Height))
            Return New GTA.Vector2(CInt(x.Value), CInt(y.Value))
        Catch ex As Exception
            Return New GTA.Vector2(0, 0)
        End Try
    End Function

    'CAMERA AND SCREEN
    Public ReadOnly Property game_camera() As GTA.Camera
        Get
            Return Game.DefaultCamera
        End Get
    End Property

    'True when a sphere at pos is in the camera view; bInFrontOnly also rejects points behind it
    Public Function isCoordVisible(ByVal pos As GTA.Vector3, ByVal radius As Double, ByVal bInFrontOnly As Boolean) As Boolean
        Try
            Dim cam As GTA.Camera = Game.CurrentCamera
            If bInFrontOnly Then
                Dim d As GTA.Vector3 = pos - cam.Position
                If d.X * cam.Direction.X + d.Y * cam.Direction.Y + d.Z * cam.Direction.Z <= 0 Then Return False
            End If
            Dim visible As New Pointer(GetType(Boolean))
            Native.Function.Call("CAM_IS_SPHERE_VISIBLE", cam, pos.X, pos.Y, pos.Z, CSng(radius), visible)
            Return CBool(visible.Value)
        Catch ex As Exception
            Return False
        End Try
    End Function

    'Screen position in pixels of a point in the world
    Public Function CoordToScreen(ByVal pos As GTA.Vector3) As GTA.Vector2
        Try
            Dim viewport As New Pointer(GetType(Integer))
            Dim x As New Pointer(GetType(Single))
            Dim y As New Pointer(GetType(Single))
            Native.Function.Call("GET_GAME_VIEWPORT_ID", viewport)
            Native.Function.Call("GET_VIEWPORT_POSITION_OF_COORD", pos.X, pos.Y, pos.Z, CInt(viewport.Value), x, y)
            Return New GTA.Vector2(CSng(x.Value) * Game.Resolution.Width, CSng(y.Value) * Game.Resolution.Height)
        Catch ex As Exception
            Return New GTA.Vector2(0, 0)
        End Try
    End Function

    Public Sub drawCorona(ByVal pos As GTA.Vector3, ByVal size As Double, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
        Native.Function.Call("DRAW_CORONA", pos.X, pos.Y, pos.Z, CSng(size), 0, 0, r, g, b)
    End Sub

    'Rectangle centred at x, y; all in screen fractions (0 to 1)
    Public Shared Sub drawRect(ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double, ByVal c As Color)
        Native.Function.Call("DRAW_RECT", CSng(x), CSng(y), CSng(width), CSng(height), CInt(c.R), CInt(c.G), CInt(c.B), CInt(c.A))
    End Sub

    Public Shared Sub fadeScreenToBlack(ByVal ms As Integer)
        Native.Function.Call("DO_SCREEN_FADE_OUT", ms)
    End Sub

    Public Shared Sub fadeScreenBackToNormal(ByVal ms As Integer)
        Native.Function.Call("DO_SCREEN_FADE_IN", ms)
    End Sub

    ''' <summary>
    ''' Saves the screen, at the game resolution, as a JPEG to sFile. bHighQuality saves at
    ''' quality 95 instead of 75.
    ''' </summary>
    Public Shared Sub TakeScreenShot(ByVal bHighQuality As Boolean, ByVal sFile As String)
        Try
            Dim res As Size = Game.Resolution
            Using bmp As New Bitmap(res.Width, res.Height)
                Using gr As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
                    gr.CopyFromScreen(0, 0, 0, 0, res)
                End Using
                Dim jpg As Imaging.ImageCodecInfo = Nothing
                For Each codec As Imaging.ImageCodecInfo In Imaging.ImageCodecInfo.GetImageEncoders()
                    If codec.FormatID = Imaging.ImageFormat.Jpeg.Guid Then jpg = codec
                Next
                Dim params As New Imaging.EncoderParameters(1)
                params.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Quality, If(bHighQuality, 95L, 75L))
                ' Written through a FileStream: the path goes through the framework's own file
                ' layer rather than straight to the image library, which reads it as given.
                Using fs As New System.IO.FileStream(sFile, System.IO.FileMode.Create)
                    If jpg Is Nothing Then
                        bmp.Save(fs, Imaging.ImageFormat.Jpeg)
                    Else
                        bmp.Save(fs, jpg, params)
                    End If
                End Using
            End Using
        Catch ex As Exception
            debugMsg("Error taking screenshot: " & ex.Message, 5000, True, True)
        End Try
    End Sub

    'SOUNDS AND PARTICLES
    'soundID -1 plays once and lets the game release it
    Public Shared Function getSoundID() As Integer
        Return Native.Function.Call(Of Integer)("GET_SOUND_ID")
    End Function

    Public Shared Sub stopSound(ByVal soundID As Integer)
        Native.Function.Call("STOP_SOUND", soundID)
        Native.Function.Call("RELEASE_SOUND_ID", soundID)
    End Sub

    Public Shared Sub playSoundFromPed(ByVal sound As String, ByVal ped As GTA.Ped, ByVal soundID As Integer)
        Native.Function.Call("PLAY_SOUND_FROM_PED", soundID, sound, getPed(ped))
    End Sub

    Public Shared Sub playSoundFromPos(ByVal sound As String, ByVal pos As GTA.Vector3, ByVal soundID As Integer)
        Native.Function.Call("PLAY_SOUND_FROM_POSITION", soundID, sound, pos.X, pos.Y, pos.Z)
    End Sub

    Public Shared Sub playSoundFromVehicle(ByVal sound As String, ByVal veh As GTA.Vehicle, ByVal soundID As Integer)
        Native.Function.Call("PLAY_SOUND_FROM_VEHICLE", soundID, sound, veh)
    End Sub

    Public Shared Sub triggerPTFX(ByVal fx As String, ByVal pos As GTA.Vector3, ByVal rot As GTA.Vector3, ByVal scale As Double)
        Native.Function.Call("TRIGGER_PTFX", fx, pos.X, pos.Y, pos.Z, rot.X, rot.Y, rot.Z, CSng(scale))
    End Sub

    Public Shared Sub triggerPTFXOnPedBone(ByVal fx As String, ByVal ped As GTA.Ped, ByVal bone As GTA.Bone, ByVal offset As GTA.Vector3, ByVal rot As GTA.Vector3, ByVal scale As Double)
        Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", fx, getPed(ped), offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CInt(bone), CSng(scale))
    End Sub

End Class
