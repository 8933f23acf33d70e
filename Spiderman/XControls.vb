''' <summary>
''' The game controller, read through the game's pad natives. Button codes are indexes into
''' buttonNames (0 = A ... 15 = DPadRight). Sticks go from -128 to 127, Y up is negative.
''' </summary>
Public Class XControls

    Public leftStick As System.Drawing.Point
    Public rightStick As System.Drawing.Point

    Private Shared ReadOnly buttonNames() As String = {"A", "B", "X", "Y", "LB", "RB", "LT", "RT", "Back", "Start", "LS", "RS", "DPadUp", "DPadDown", "DPadLeft", "DPadRight"}

    'True while a stick is pushed or a button is held
    Public Function usingController() As Boolean
        For b As Short = 0 To buttonNames.Length - 1
            If isButtonDown(b, 0) Then Return True
        Next
        Return Not leftStick.IsEmpty OrElse Not rightStick.IsEmpty
    End Function

    Public Function isButtonDown(ByVal button As Short, ByVal pad As Integer) As Boolean
        Return GTA.Native.Function.Call(Of Boolean)("IS_BUTTON_PRESSED", pad, CInt(button))
    End Function

    Public Function isButtonJustPressed(ByVal button As Short, ByVal pad As Integer) As Boolean
        Return GTA.Native.Function.Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", pad, CInt(button))
    End Function

    Public Sub UpdateAnalogueSticksData(ByVal pad As Integer)
        Dim lx As New GTA.Native.Pointer(GetType(Integer)), ly As New GTA.Native.Pointer(GetType(Integer))
        Dim rx As New GTA.Native.Pointer(GetType(Integer)), ry As New GTA.Native.Pointer(GetType(Integer))
        GTA.Native.Function.Call("GET_POSITION_OF_ANALOGUE_STICKS", pad, lx, ly, rx, ry)
        leftStick = New System.Drawing.Point(lx.Value, ly.Value)
        rightStick = New System.Drawing.Point(rx.Value, ry.Value)
    End Sub

    Public Function getButtonName(ByVal button As Short) As String
        If button < 0 OrElse button >= buttonNames.Length Then Return "(none)"
        Return buttonNames(button)
    End Function

End Class
