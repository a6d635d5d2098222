''' <summary>
''' The on-screen menu: a title, the items with the chosen one highlighted, and the chosen item's description lines.
''' While it is shown the player can't move the character, so the arrow keys drive only the menu.
''' </summary>
Public Class Menuz
    Public Enum descrPosition
        none
        bottom
    End Enum

    Public Class tItem
        Public id As String
        Public text As String
        Public description_full As New List(Of String)
    End Class

    Public items As New List(Of tItem)
    Public index As Integer = 0
    Public bMenuON As Boolean = False
    Public full_descriptionPos As descrPosition = descrPosition.none
    Public textSelBackColor As Color = Color.White
    Public textSelColor As Color = Color.White
    Public textShadowColor As Color = Color.Black
    Public textBorderColor As Color = Color.Black

    Private ReadOnly title As String
    Private ReadOnly player As Player
    Private bBorder As Boolean = False
    Private posX, posY, width, lineHeight As Single
    Private titleFont, itemFont, descriptionFont As GTA.Font

    Public Sub New(ByVal title As String, ByVal player As Player)
        Me.title = title
        Me.player = player
    End Sub

    ''' <summary>The three strings are the item's extra columns, which this menu does not draw; nor does it use the tag.</summary>
    Public Sub addItem(ByVal id As String, ByVal text As String, ByVal description As String, ByVal value As String, ByVal extra As String, ByVal tag As Object)
        items.Add(New tItem With {.id = id, .text = text})
    End Sub

    Public Function findItem(ByVal id As String) As tItem
        Return items.Find(Function(item) item.id = id)
    End Function

    Public Sub Show()
        bMenuON = True
    End Sub

    Public Sub Hide()
        bMenuON = False
        player.CanControlCharacter = True
    End Sub

    Public Sub useBorderInsteadOfShadow(ByVal bOn As Boolean)
        bBorder = bOn
    End Sub

    ''' <summary>Up and Down move the selection, wrapping at both ends; Enter returns True for the item at index.</summary>
    Public Function keydown(ByVal key As Keys) As Boolean
        If Not bMenuON Then Return False

        If key = Keys.Up Then
            index = If(index = 0, items.Count - 1, index - 1)
        ElseIf key = Keys.Down Then
            index = (index + 1) Mod items.Count
        ElseIf key = Keys.Enter Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>The layout is made for the resolution of SomeNativeCalls and scaled by these coefficients.</summary>
    Public Sub startUp(ByVal widthCoef As Double, ByVal heightCoef As Double)
        posX = 420 * widthCoef
        posY = 40 * heightCoef
        width = 560 * widthCoef
        lineHeight = 30 * heightCoef
        titleFont = New GTA.Font(26 * heightCoef, FontScaling.Pixel)
        itemFont = New GTA.Font(22 * heightCoef, FontScaling.Pixel)
        descriptionFont = New GTA.Font(17 * heightCoef, FontScaling.Pixel)
    End Sub

    Public Sub main_tick()
        If bMenuON Then player.CanControlCharacter = False
    End Sub

    Public Sub Tick(ByVal g As GTA.Graphics)
        If Not bMenuON Then Exit Sub

        Dim descriptionLines As Integer = 0
        If full_descriptionPos = descrPosition.bottom Then descriptionLines = items(index).description_full.Count
        Dim height As Single = lineHeight * (items.Count + 2) + lineHeight * 0.8F * descriptionLines
        g.DrawRectangle(posX + width / 2, posY + height / 2, width, height, Color.FromArgb(160, 0, 0, 0))

        drawText(g, title, posX + 10, posY + 4, titleFont, Color.White)

        For i As Integer = 0 To items.Count - 1
            Dim y As Single = posY + lineHeight * (i + 1.5F)
            If i = index Then
                g.DrawRectangle(posX + 5, y + lineHeight / 2, 6, lineHeight * 0.8F, textSelBackColor)
                drawText(g, items(i).text, posX + 20, y, itemFont, textSelColor)
            Else
                drawText(g, items(i).text, posX + 20, y, itemFont, Color.White)
            End If
        Next

        For i As Integer = 0 To descriptionLines - 1
            drawText(g, items(index).description_full(i), posX + 10, posY + lineHeight * (items.Count + 1.75F) + lineHeight * 0.8F * i, descriptionFont, Color.LightGray)
        Next
    End Sub

    ''' <summary>Text with a one pixel border all round, or with a shadow below and right.</summary>
    Private Sub drawText(ByVal g As GTA.Graphics, ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal font As GTA.Font, ByVal color As Color)
        If bBorder Then
            font.Color = textBorderColor
            g.DrawText(text, x - 1, y, font)
            g.DrawText(text, x + 1, y, font)
            g.DrawText(text, x, y - 1, font)
            g.DrawText(text, x, y + 1, font)
        Else
            font.Color = textShadowColor
            g.DrawText(text, x + 2, y + 2, font)
        End If

        font.Color = color
        g.DrawText(text, x, y, font)
    End Sub
End Class
