''' <summary>
''' An on-screen menu: a list of items drawn while the menu shows. Up and Down move the
''' highlight; Enter (or the pad's A button, through main_tick) picks it.
''' </summary>
Public Class Menuz
    Public Class TMenuItem
        Public name As String
        Public text As String
        Public description As String
        ' Shown after the text; the toggles keep their state here.
        Public descriptionAdd As String
        Public image As String
        Public oVariable As Object
    End Class

    Public bMenuON As Boolean
    Private sTitle As String
    Private items As New List(Of TMenuItem)
    Private actualIndex As Integer
    Private myControl As New XControls

    'Pad select button, in XControls' numbering (0 = A)
    Private Const xbSelect As Short = 0

    Public Sub New(Optional ByVal title As String = "")
        sTitle = title
    End Sub

    Public Sub Show()
        bMenuON = True
    End Sub

    Public Sub Hide()
        bMenuON = False
    End Sub

    Public Sub addItem(ByVal name As String, ByVal text As String, ByVal description As String, ByVal descriptionAdd As String, ByVal image As String, ByVal oVariable As Object)
        Dim item As New TMenuItem
        item.name = name
        item.text = text
        item.description = description
        item.descriptionAdd = descriptionAdd
        item.image = image
        item.oVariable = oVariable
        items.Add(item)
    End Sub

    Public Function count() As Integer
        Return items.Count
    End Function

    Public Function findItem(ByVal name As String) As TMenuItem
        For Each item As TMenuItem In items
            If item.name = name Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The highlighted item (Nothing while the menu is empty).
    ''' </summary>
    Public ReadOnly Property actualItem() As TMenuItem
        Get
            If items.Count = 0 Then Return Nothing
            Return items(actualIndex)
        End Get
    End Property

    ''' <summary>
    ''' Up and Down move the highlight, wrapping at both ends. Returns True when Enter picks the
    ''' highlighted item.
    ''' </summary>
    Public Function keydown(ByVal key As System.Windows.Forms.Keys) As Boolean
        If items.Count = 0 Then Return False
        If key = System.Windows.Forms.Keys.Up Then
            actualIndex -= 1
            If actualIndex < 0 Then actualIndex = items.Count - 1
        ElseIf key = System.Windows.Forms.Keys.Down Then
            actualIndex += 1
            If actualIndex > items.Count - 1 Then actualIndex = 0
        ElseIf key = System.Windows.Forms.Keys.Enter Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when the pad's select button is just pressed while the menu shows; the caller then
    ''' feeds Enter to its key handler.
    ''' </summary>
    Public Function main_tick() As Boolean
        If Not bMenuON Then Return False
        Return myControl.isButtonJustPressed(xbSelect, 0)
    End Function

    ''' <summary>
    ''' Draws the menu while it shows: the title, each item's text followed by its descriptionAdd,
    ''' the highlighted item marked with "> " on a lighter bar, and its description under the list.
    ''' </summary>
    Public Sub Tick(ByVal g As GTA.Graphics)
        If Not bMenuON Then Exit Sub

        Dim left As Single = 60
        Dim top As Single = 100
        Dim lineHeight As Single = 25
        Dim width As Single = 520
        Dim rows As Integer = items.Count + 2

        ' DrawRectangle takes the rectangle's centre.
        g.DrawRectangle(left + width / 2, top + rows * lineHeight / 2, width, rows * lineHeight, System.Drawing.Color.FromArgb(170, 0, 0, 0))
        If sTitle <> "" Then g.DrawText(sTitle, left + 10, top, System.Drawing.Color.Red)

        For i As Integer = 0 To items.Count - 1
            Dim y As Single = top + (i + 1) * lineHeight
            Dim sLine As String = items(i).text
            If items(i).descriptionAdd <> "" Then sLine &= ": " & items(i).descriptionAdd
            If i = actualIndex Then
                g.DrawRectangle(left + width / 2, y + lineHeight / 2, width, lineHeight, System.Drawing.Color.FromArgb(120, 255, 255, 255))
                g.DrawText("> " & sLine, left + 10, y, System.Drawing.Color.Yellow)
            Else
                g.DrawText(sLine, left + 10, y, System.Drawing.Color.White)
            End If
        Next

        If items.Count > 0 AndAlso actualItem.description <> "" Then g.DrawText(actualItem.description, left + 10, top + (items.Count + 1) * lineHeight, System.Drawing.Color.LightGray)
    End Sub
End Class
