' Chooses what the player aims at, in two phases throttled by tick counters. On one period it
' rebuilds candidate lists of peds and vehicles inside a sphere ahead of the camera, flagging
' collected peds with SET_CHAR_NEVER_TARGETTED and unflagging the previous batch. On a second
' period it picks from those lists the ped or vehicle closest to the camera's line of sight, or a
' touching vehicle to throw, or else a ground point along the view ray. targetPed, targetVeh,
' targetGround and vehToThrow are reset on every selection pass, and nothing is chosen while a web
' swing runs.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native

Partial Public Class Spiderman
    Inherits Script

    Private Sub findTargetTick()
        ' Counters advance before the swing check, so once a swing ends both phases can run on the
        ' very next tick.
        counterReloadPossibleTargets += 1
        counterFindTarget += 1
        If bWebSwingInProcess Then Exit Sub
        ''POSSIBLE TARGETS
        If counterReloadPossibleTargets >= timeReloadTargets Then
            counterReloadPossibleTargets = 0
            ' The old batch is unflagged before the list is cleared; otherwise those peds would
            ' keep the flag after leaving the list.
            For Each p As GTA.Ped In possiblePedTargets
                Try
                    If Exists(p) Then Native.Function.Call("SET_CHAR_NEVER_TARGETTED", New GTA.Native.Parameter() {p, False})
                Catch
                End Try
            Next
            possiblePedTargets.Clear()
            ' The sphere is centred maxDistTargetPed ahead along the camera direction with that
            ' same radius, so it reaches from the player out to twice that distance, mostly in
            ' front.
            Dim peds As GTA.Ped() = GTA.World.GetPeds(Player.Character.Position + GTA.Game.CurrentCamera.Direction * CSng(maxDistTargetPed), CSng(maxDistTargetPed))
            For Each p As GTA.Ped In peds
                Try
                    If Exists(p) AndAlso p <> Player.Character AndAlso p.Health >= 0 AndAlso Not Exists(p.CurrentVehicle) Then
                        Native.Function.Call("SET_CHAR_NEVER_TARGETTED", New GTA.Native.Parameter() {p, True})
                        possiblePedTargets.Add(p)
                    End If
                Catch
                End Try
            Next
            possibleVehTargets.Clear()
            Dim vehs As GTA.Vehicle() = GTA.World.GetVehicles(Player.Character.Position + GTA.Game.CurrentCamera.Direction * CSng(maxDistTargetVehicles), CSng(maxDistTargetVehicles))
            For Each v As GTA.Vehicle In vehs
                Try
                    If Exists(v) AndAlso v <> Player.Character.CurrentVehicle Then possibleVehTargets.Add(v)
                Catch
                End Try
            Next
        End If

        ''END POSSIBLE TARGET
        If counterFindTarget >= timeSetTargets Then
            counterFindTarget = 0
            targetPed = Nothing
            targetVeh = Nothing
            targetGround = GTA.Vector3.Zero
            vehToThrow = Nothing
            Dim bestP As GTA.Ped = Nothing
            ' 1000 only acts as a starting value; the 2 m limit below always decides first.
            Dim bestDist As Double = 1000
            For Each p As GTA.Ped In possiblePedTargets
                Try
                    If Exists(p) AndAlso p.Health >= 0 AndAlso Not Exists(p.CurrentVehicle) Then
                        ' With a unit camera direction, a ped nearer the player than the point one
                        ' unit ahead lies behind or beside the player and is skipped.
                        If p.Position.DistanceTo(Player.Character.Position) < p.Position.DistanceTo(Player.Character.Position + GTA.Game.CurrentCamera.Direction) Then Continue For
                        Dim camDist As Double = p.Position.DistanceTo(GTA.Game.CurrentCamera.Position)
                        ' The point at the ped's own distance along the camera ray; its gap to the
                        ' ped measures how far off the crosshair the ped is. A ped 20 m away and
                        ' 1.5 m off-axis gives checkDist 1.5 and qualifies.
                        Dim visibleWhere As GTA.Vector3 = GTA.Game.CurrentCamera.Position + (GTA.Game.CurrentCamera.Direction * CSng(camDist))
                        Dim checkDist As Double = visibleWhere.DistanceTo(p.Position)
                        If checkDist < 2 AndAlso checkDist < bestDist Then
                            bestP = p
                            bestDist = checkDist
                        End If
                    End If
                Catch
                End Try
            Next
            targetPed = bestP
            bestDist = 1000
            For Each v As GTA.Vehicle In possibleVehTargets
                Try
                    If Exists(v) AndAlso v <> Player.Character.CurrentVehicle Then

                        ' A vehicle touching the player or wallCheckObject, and not more than 0.8
                        ' below the player, becomes vehToThrow and ends the loop. When a ped
                        ' target exists, other vehicles are skipped, so peds win.
                        If Not Exists(vehToThrow) AndAlso (Player.Character.isTouching(v) OrElse Native.Function.Call(Of Boolean)("IS_VEHICLE_TOUCHING_OBJECT", New GTA.Native.Parameter() {v, wallCheckObject})) Then
                            Try
                                ''check for top of the car that can be drop
                                If v.Position.Z - Player.Character.Position.Z > -0.8 Then
                                    vehToThrow = v
                                    Exit For
                                End If
                            Catch
                            End Try
                        ElseIf Exists(targetPed) Then
                            Continue For
                        End If

                        If v.Position.DistanceTo(Player.Character.Position) < v.Position.DistanceTo(Player.Character.Position + GTA.Game.CurrentCamera.Direction) Then Continue For
                        Dim camDist As Double = v.Position.DistanceTo(GTA.Game.CurrentCamera.Position)
                        Dim visibleWhere As GTA.Vector3 = GTA.Game.CurrentCamera.Position + (GTA.Game.CurrentCamera.Direction * CSng(camDist))
                        camDist = visibleWhere.DistanceTo(v.Position)
                        ' Vehicles get a wider 3 m tolerance than peds.
                        If camDist < 3 AndAlso camDist < bestDist Then
                            targetVeh = v
                            bestDist = camDist
                        End If
                    End If
                Catch
                End Try
            Next
            If Not Exists(targetVeh) Then
                ' Marching starts about as far along the ray as the player is from the camera,
                ' plus 3 m.
                Dim endPos As GTA.Vector3 = GTA.Game.CurrentCamera.Position + (GTA.Game.CurrentCamera.Direction * GTA.Game.CurrentCamera.Position.DistanceTo(Player.Character.Position))
                endPos += (GTA.Game.CurrentCamera.Direction * 3)
                Dim dist As Double = endPos.DistanceTo(Player.Character.Position)
                Dim maxDist As Double = maxDistTargetGround
                ' Camera rotation X below -20 doubles the ground search range.
                If GTA.Game.CurrentCamera.Rotation.X < -20 Then maxDist *= 2

                ' The ray is stepped one unit at a time; points within 15 m of the player are
                ' ignored, and a point within 2 m of the ground becomes targetGround. A zero
                ' ground result counts as none.
                While dist < maxDist
                    If dist > 15 Then
                        Dim gPos As GTA.Vector3 = GTA.World.GetGroundPosition(endPos)
                        If gPos <> GTA.Vector3.Zero AndAlso endPos.DistanceTo(gPos) <= 2 Then
                            targetGround = endPos
                            Exit While
                        End If
                    End If
                    endPos += GTA.Game.CurrentCamera.Direction
                    dist = endPos.DistanceTo(Player.Character.Position)
                End While

            End If
        End If

    End Sub


    ''' <summary>
    ''' Linear search of enemyList comparing each entry's p to the given ped.
    ''' </summary>
    Public Shared Function isAEnemy(ByVal p As GTA.Ped) As Boolean
        For Each enemy As TEnemy In enemyList
            If enemy.p = p Then Return True
        Next
        Return False
    End Function

End Class
