''' <summary>
''' The editor's pencil bar (round 0): picks EditObj.PencilType, PencilMode (one hex or flood fill)
''' and the pencil's values PencilData1 and PencilData2, which the map window's clicks then paint.
''' </summary>
Public Class EditorPencilWindowClass
    Inherits WindowClass

    Public Const BarWidth As Integer = 220
    ''' <summary>
    ''' DrawBar lays the bar out as follows: ten pencil buttons start at y 32 in 28 px steps and end
    ''' at 312, the mode button sits at 320, the value rows at 356 and 388, the hint at 420, and the
    ''' Move button at 504 - 34 = 470.
    ''' </summary>
    Public Const BarHeight As Integer = 504
    ' Mouse data of the buttons: 100 + pencil type, the mode, the value arrows and the editor move.
    Public Const ModeButton As Integer = 200
    Public Const Data1Down As Integer = 301
    Public Const Data1Up As Integer = 302
    Public Const Data2Down As Integer = 401
    Public Const Data2Up As Integer = 402
    Public Const MoveButton As Integer = 500

    ''' <summary>
    ''' Paired by index with PencilText and drawn top to bottom in this order; the numbers are the
    ''' PencilType values that Data1Name, Data2Name and Data1Max switch on, so both arrays must keep
    ''' the same length.
    ''' </summary>
    Private ReadOnly PencilNr() As Integer = {0, 1, 10, 9, 11, 2, 5, 6, 3, 4}
    Private ReadOnly PencilText() As String = {"Select", "Landscape", "Special", "Area code", "Hex variable", "Road", "River", "Bridge", "Regime", "Location"}

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, BarWidth, BarHeight, 8, -1)
        DrawBar()
    End Sub

    ''' <summary>
    ''' Repaints the whole bar and rebuilds its click areas from EditObj; ClearMouse comes first, so
    ''' each redraw leaves one area per button shown.
    ''' </summary>
    Private Sub DrawBar()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.FromArgb(220, 40, 36, 30))
        ClearMouse()
        g.DrawString("Editor pencil", game.MarcFont3, Brushes.White, 10, 6)
        For i As Integer = 0 To PencilNr.GetUpperBound(0)
            Dim sel As Boolean = game.EditObj.PencilType = PencilNr(i)
            DrawButton(g, New Rectangle(10, 32 + i * 28, 200, 24), PencilText(i), 100 + PencilNr(i), sel)
        Next
        Dim y As Integer = 32 + (PencilNr.GetUpperBound(0) + 1) * 28 + 8
        DrawButton(g, New Rectangle(10, y, 200, 24), If(game.EditObj.PencilMode = 0, "One hex", "Flood fill"), ModeButton, False)
        y += 36
        Dim name1 As String = Data1Name()
        ' Data1Name is "" for the select pencil (0) and the bridge pencil (6), so those pencils
        ' show no value row.
        If name1 <> "" Then
            g.DrawString(name1, game.MarcFont4, Brushes.White, 10, y + 4)
            DrawButton(g, New Rectangle(150, y, 28, 24), "-", Data1Down, False)
            DrawButton(g, New Rectangle(182, y, 28, 24), "+", Data1Up, False)
        End If
        y += 32
        Dim name2 As String = Data2Name()
        If name2 <> "" Then
            g.DrawString(name2 & ": " & game.EditObj.PencilData2, game.MarcFont4, Brushes.White, 10, y + 4)
            DrawButton(g, New Rectangle(150, y, 28, 24), "-", Data2Down, False)
            DrawButton(g, New Rectangle(182, y, 28, 24), "+", Data2Up, False)
        End If
        If game.EditObj.PencilType = 2 Or game.EditObj.PencilType = 5 Or game.EditObj.PencilType = 6 Then
            g.DrawString("Right click the first hex, then click its neighbour.", game.MarcFont8, Brushes.White, New RectangleF(10, y + 32, 200, 40))
        End If
        ' The map window moves OrderUnit to the next clicked hex (OrderType 1 in round 0).
        DrawButton(g, New Rectangle(10, BarHeight - 34, 200, 24), "Move unit", MoveButton, False)
        g.Dispose()
    End Sub

    Private Sub DrawButton(ByVal g As Graphics, ByVal r As Rectangle, ByVal text As String, ByVal data As Integer, ByVal selected As Boolean)
        If selected Then
            DrawBlock(g, r.X, r.Y, r.Width, r.Height, 160, 130, 60, 255)
        Else
            DrawBlock(g, r.X, r.Y, r.Width, r.Height, 90, 80, 60, 255)
        End If
        Dim siz As SizeF = g.MeasureString(text, game.MarcFont4)
        g.DrawString(text, game.MarcFont4, Brushes.White, r.X + (r.Width - siz.Width) / 2, r.Y + (r.Height - siz.Height) / 2)
        AddMouse(r, text, "", data)
    End Sub

    ''' <summary>What PencilData1 stands for with the current pencil, "" where the pencil reads no value.</summary>
    Private Function Data1Name() As String
        ' Looks the value up in the current pencil's table, which the click handler keeps within
        ' its floor and Data1Max. For example, with RegimeCounter 3 the regime pencil (3) runs
        ' from 0 to 4, and 4 reads "No regime"; the special pencil shows "Special: -1" at its
        ' floor.
        Dim d As DataClass = game.Data
        Dim v As Integer = game.EditObj.PencilData1
        Select Case game.EditObj.PencilType
            Case 1
                Return d.LandscapeTypeObj(v).Name
            Case 10
                Return "Special: " & v
            Case 9
                Return "Area slot: " & v
            Case 11
                Return If(v <= d.LibVarCounter, d.LibVarObj(v).Name, "")
            Case 2
                Return d.RoadTypeObj(v).Name
            Case 5
                Return d.RiverTypeObj(v).Name
            Case 3
                Return If(v > d.RegimeCounter, "No regime", d.RegimeObj(v).Name)
            Case 4
                Return d.LocTypeObj(v).Name
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Names the second value only for the landscape and special pencils (sprite), the area code
    ''' pencil (code) and the hex variable pencil (value); any other pencil hides the second row.
    ''' </summary>
    Private Function Data2Name() As String
        Select Case game.EditObj.PencilType
            Case 1, 10
                Return "Sprite"
            Case 9
                Return "Code"
            Case 11
                Return "Value"
        End Select
        Return ""
    End Function

    ''' <summary>The highest PencilData1 of the current pencil: the last of its table, and one past
    ''' the regimes for "no regime".</summary>
    Private Function Data1Max() As Integer
        ' Type 9 takes its top from the AreaCode array of hex 0,0 on the selected map; pencils
        ' with no case here (0, 6 and 10) fall to Integer.MaxValue, so the Up arrow sets them no
        ' ceiling.
        Dim d As DataClass = game.Data
        Select Case game.EditObj.PencilType
            Case 1
                Return d.LandscapeTypeCounter
            Case 9
                Return d.MapObj(game.EditObj.MapSelected).HexObj(0, 0).AreaCode.GetUpperBound(0)
            Case 11
                Return d.LibVarCounter
            Case 2
                Return d.RoadTypeCounter
            Case 5
                Return d.RiverTypeCounter
            Case 3
                Return d.RegimeCounter + 1
            Case 4
                Return d.LocTypeCounter
        End Select
        Return Integer.MaxValue
    End Function

    ''' <summary>
    ''' Hit areas are tested strictly inside their edges, and the first match wins; the mouse button
    ''' b is not read, so left and right clicks act alike.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim retval As New WindowReturnClass
        For i As Integer = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).Right And y > MouseRect(i).Y And y < MouseRect(i).Bottom Then
                Dim data As Integer = MouseData(i)
                If data >= 100 And data < 200 Then
                    game.EditObj.OrderType = 0
                    ' Resetting both values to 0 keeps a number picked in one pencil's table from
                    ' being read as an index into another's.
                    game.EditObj.PencilType = data - 100
                    game.EditObj.PencilData1 = 0
                    game.EditObj.PencilData2 = 0
                ElseIf data = ModeButton Then
                    game.EditObj.PencilMode = If(game.EditObj.PencilMode = 0, 1, 0)
                ElseIf data = Data1Down Then
                    ' Special type and sprite -1 is none.
                    game.EditObj.PencilData1 = Math.Max(If(game.EditObj.PencilType = 10, -1, 0), game.EditObj.PencilData1 - 1)
                ElseIf data = Data1Up Then
                    ' Example: on the road pencil with RoadTypeCounter 4, pressing + at 4 leaves
                    ' the value at 4.
                    game.EditObj.PencilData1 = Math.Min(Data1Max(), game.EditObj.PencilData1 + 1)
                ElseIf data = Data2Down Then
                    game.EditObj.PencilData2 = Math.Max(If(game.EditObj.PencilType = 1 Or game.EditObj.PencilType = 10, -1, Integer.MinValue), game.EditObj.PencilData2 - 1)
                ElseIf data = Data2Up Then
                    game.EditObj.PencilData2 += 1
                ElseIf data = MoveButton And game.EditObj.UnitSelected > -1 Then
                    game.EditObj.PencilType = 0
                    game.EditObj.OrderType = 1
                    game.EditObj.OrderUnit = game.EditObj.UnitSelected
                End If
                DrawBar()
                retval.SetFlag(True)
                Return retval
            End If
        Next
        ' A click on the bar's background is taken too, so that it does not paint the map below.
        retval.SetFlag(True)
        Return retval
    End Function
End Class
