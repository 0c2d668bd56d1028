Imports GTA
Imports System.Drawing

''' <summary>
''' A list menu drawn on screen: the title, then one line per item with the highlighted one
''' marked by "> ". The keyboard moves and chooses with keydown, the game's controls choose with
''' main_tick.
''' </summary>
Public Class Menuz

    Public Class TMenuItem
        Public name As String
        Public text As String
        Public descriptionAdd As String
    End Class

    Public items As New List(Of TMenuItem)
    Public index As Integer = 0
    Public bMenuON As Boolean = False
    ''' <summary>
    ''' Screen position in pixels that the whole menu is moved by.
    ''' </summary>
    Public drawPosOffset As PointF

    Private title As String
    Private widthCoef As Double = 1
    Private heightCoef As Double = 1
    Private bNavEnterPressed As Boolean = False

    Public Sub New(ByVal pTitle As String)
        title = pTitle
    End Sub

    ''' <summary>
    ''' The last three arguments are not used.
    ''' </summary>
    Public Sub addItem(ByVal name As String, ByVal text As String, ByVal descriptionAdd As String, ByVal s1 As String, ByVal s2 As String, ByVal x As Object)
        items.Add(New TMenuItem With {.name = name, .text = text, .descriptionAdd = descriptionAdd})
    End Sub

    ''' <summary>
    ''' The coefficients scale the layout from the screen it was made for to this one.
    ''' </summary>
    Public Sub startUp(ByVal pWidthCoef As Double, ByVal pHeightCoef As Double)
        widthCoef = pWidthCoef
        heightCoef = pHeightCoef
    End Sub

    Public Sub Show()
        bMenuON = True
    End Sub

    Public Sub Hide()
        bMenuON = False
    End Sub

    Public Function actualItem() As TMenuItem
        actualItem = items(index)
    End Function

    Public Function findItem(ByVal name As String) As TMenuItem
        findItem = items.Find(Function(i) i.name = name)
    End Function

    ''' <summary>
    ''' Up and Down move the highlight within the items. Return chooses the highlighted item and
    ''' returns True.
    ''' </summary>
    Public Function keydown(ByVal key As System.Windows.Forms.Keys) As Boolean
        keydown = False
        If key = System.Windows.Forms.Keys.Up Then
            If index > 0 Then index -= 1
        ElseIf key = System.Windows.Forms.Keys.Down Then
            If index < items.Count - 1 Then index += 1
        ElseIf key = System.Windows.Forms.Keys.Return Then
            keydown = True
        End If
    End Function

    ''' <summary>
    ''' True once when the game's own accept control is pressed while the menu is on.
    ''' </summary>
    Public Function main_tick() As Boolean
        Dim bPressed As Boolean = bMenuON AndAlso Game.isGameKeyPressed(GameKey.NavEnter)
        main_tick = bPressed AndAlso Not bNavEnterPressed
        bNavEnterPressed = bPressed
    End Function

    Public Sub Tick(ByVal g As GTA.Graphics)
        If Not bMenuON Then Exit Sub
        Dim x As Single = drawPosOffset.X + 40 * widthCoef
        Dim y As Single = drawPosOffset.Y + 40 * heightCoef
        g.DrawText(title, x, y, Color.Orange)
        For i As Integer = 0 To items.Count - 1
            y += 25 * heightCoef
            If i = index Then
                g.DrawText("> " & items(i).text & items(i).descriptionAdd, x, y, Color.Yellow)
            Else
                g.DrawText(items(i).text & items(i).descriptionAdd, x, y, Color.White)
            End If
        Next
    End Sub

End Class
