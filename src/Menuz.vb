Option Explicit On

''' <summary>
''' The script's menu: a title and a list of items, drawn every frame while it is on.
''' </summary>
Public Class Menuz
    Public Class TMenuItem
        Public name As String
        Public description As String
        ''' <summary>Shown after the description, such as an option's value.</summary>
        Public descriptionAdd As String
    End Class

    Public bMenuON As Boolean = False
    Dim title As String
    Dim items As New List(Of TMenuItem)
    Dim iSelected As Integer = 0
    Dim widthCoef As Double = 1.0
    Dim heightCoef As Double = 1.0
    Dim bAcceptDown As Boolean = False

    Sub New(ByVal title As String)
        Me.title = title
    End Sub

    ''' <summary>The last three arguments are taken for the callers' signature and not kept.</summary>
    Sub addItem(ByVal name As String, ByVal description As String, ByVal descriptionAdd As String, ByVal sReserved1 As String, ByVal sReserved2 As String, ByVal oReserved As Object)
        items.Add(New TMenuItem With {.name = name, .description = description, .descriptionAdd = descriptionAdd})
    End Sub

    ''' <summary>Scales the layout to the screen.</summary>
    Sub startUp(ByVal widthCoef As Double, ByVal heightCoef As Double)
        Me.widthCoef = widthCoef
        Me.heightCoef = heightCoef
    End Sub

    Sub Show()
        bMenuON = True
    End Sub

    Sub Hide()
        bMenuON = False
    End Sub

    ReadOnly Property actualItem As TMenuItem
        Get
            Return items(iSelected)
        End Get
    End Property

    ''' <summary>Up and Down move the selection, wrapping at the ends. Enter returns True.</summary>
    Function keydown(ByVal key As Keys) As Boolean
        If key = Keys.Up Then
            iSelected = (iSelected + items.Count - 1) Mod items.Count
        ElseIf key = Keys.Down Then
            iSelected = (iSelected + 1) Mod items.Count
        End If
        Return (key = Keys.Enter)
    End Function

    ''' <summary>True once for each press of the game's accept control while the menu is on.</summary>
    Function main_tick() As Boolean
        Dim bDown As Boolean = Game.isGameKeyPressed(GameKey.Accept)
        Dim bPressed As Boolean = bMenuON AndAlso bDown AndAlso Not bAcceptDown
        bAcceptDown = bDown
        Return bPressed
    End Function

    Sub Tick(ByVal g As GTA.Graphics)
        If Not bMenuON Then
            Exit Sub
        End If
        g.DrawText(title, 60 * widthCoef, 60 * heightCoef, Color.Orange)
        For i As Integer = 0 To items.Count - 1
            Dim bSelected As Boolean = (i = iSelected)
            g.DrawText(If(bSelected, "> ", "") & items(i).description & items(i).descriptionAdd, 60 * widthCoef, (90 + 24 * i) * heightCoef, If(bSelected, Color.Yellow, Color.White))
        Next
    End Sub
End Class
