''' <summary>
''' Screen 11, the play screen: the top bar, the map with the right sidebar at its right, and the
''' bottom bar, with popups over them. The map reaches up under the top bar, and the top bar and
''' the sidebar lie over it (their LowerWindow), letting the map show and take the clicks where
''' they leave it clear. Each window sits in the slot of its (4, n) refresh code: 12 the top bar,
''' 67 the map, 68 the sidebar, 69 the bottom bar; the open view sits in slot 9.
''' </summary>
Public Class PlayScreenClass
    Inherits ScreenClass

    Public Const TopHeight As Integer = 75
    Public Const BottomHeight As Integer = 225
    Public Const SideWidth As Integer = 320

    Public MapWindow As MapWindowClass2

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, -1, tformref)
        Dim sw As Integer = tGame.ScreenWidth
        Dim sh As Integer = tGame.ScreenHeight
        ' Units get their move orders back (see EditClass.udsUnitOrderMode), except in the editor,
        ' in history mode and while the delegation panel takes the map's clicks.
        If tGame.Data.Round > 0 And tGame.EditObj.OrderType <> 26 Then tGame.EditObj.udsUnitOrderMode = If(tGame.EditObj.rightSideBarMode = 4, 0, 1)
        MapWindow = New MapWindowClass2(tGame, BottomHeight, 0)
        AddWindow(MapWindow, 0, 0, 67)
        AddWindow(New PlayExtraWindowClass2(tGame), 0, sh - BottomHeight, 69)
        Dim sideRect As New Rectangle(sw - SideWidth, TopHeight, SideWidth, sh - TopHeight - BottomHeight)
        AddWindow(New RightSideBar(tGame, sideRect.Height, MapWindow, sideRect), sideRect.X, sideRect.Y, 68)
        Dim topRect As New Rectangle(0, 0, sw, TopHeight)
        AddWindow(New ResourceWindowClass2(tGame, MapWindow, topRect), 0, 0, 12)
        ' In round 0 the map is the editor: its pencil bar stands left of the sidebar.
        If tGame.Data.Round = 0 Then
            AddWindow(New EditorPencilWindowClass(tGame), sw - SideWidth - EditorPencilWindowClass.BarWidth, TopHeight, 98)
        End If
    End Sub

    ''' <summary>Opens view nr in slot 9 over the map, between the bars and left of the sidebar.
    ''' The top bar's views are 70 to 77; of them this program has the card view (74).</summary>
    Public Overrides Function MakeView(ByVal nr As Integer) As Boolean
        Dim r As New Rectangle(0, TopHeight, Game.ScreenWidth - SideWidth, Game.ScreenHeight - TopHeight - BottomHeight)
        Select Case nr
            Case 74
                RemoveWindow(9)
                AddWindow(New TabCardsWindowClass2(Game, MapWindow, r, r), r.X, r.Y, 9)
                Return True
        End Select
        ' The other views stay closed, and the top bar (slot 12) shows their tab closed again.
        Game.EditObj.SetViewMode2 = 0
        For i As Integer = 0 To WindowCounter
            If WindowSlot(i) = 12 Then WindowList(i).DoRefresh()
        Next
        Return False
    End Function
End Class
