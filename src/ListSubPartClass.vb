''' <summary>
''' A list of rows (ListClass): trows rows of trowheight pixels and below them one more for the
''' scroll arrows, so the part is twidth wide and (trows + 1) * trowheight high. Each row shows its
''' picture and name at the left and its texts ListData1 to 4 in columns sharing the rightmost
''' tvaluewidth pixels. Click returns the id of the row hit.
''' </summary>
Public Class ListSubPartClass
    Inherits SubPartClass

    Public ListObj As ListClass
    Public ListSize As Integer
    Public Width As Integer
    Public Height As Integer
    ' Index of the selected row, -1 for none.
    Public SelectNr As Integer
    Public game As GameClass
    ' The meaning of arguments 6 to 9, 11, 13, 17, 20 and 21 is not known from the callers.
    Public Flag6 As Boolean
    Public Text7 As String
    Public Flag8 As Boolean
    Public Flag9 As Boolean
    ' Index of the first row shown (scroll position).
    Public TopItem As Integer
    Public Flag11 As Boolean
    ' Width of the value columns together, at the right; the name takes the rest.
    Public ValueWidth As Integer
    Public Flag13 As Boolean
    Public BackBitmap As Bitmap
    Public BackX As Integer
    Public BackY As Integer
    Public Flag17 As Boolean
    Public OwnFont As Font
    Public RowHeight As Integer
    Public Flag20 As Boolean
    Public Flag21 As Boolean

    Public Sub New(ByVal tlist As ListClass, ByVal trows As Integer, ByVal twidth As Integer, Optional ByVal tselect As Integer = -1, Optional ByVal tgame As GameClass = Nothing, Optional ByVal tflag6 As Boolean = False, Optional ByVal ttext7 As String = "", Optional ByVal tflag8 As Boolean = False, Optional ByVal tflag9 As Boolean = False, Optional ByVal ttopitem As Integer = 0, Optional ByVal tflag11 As Boolean = False, Optional ByVal tvaluewidth As Integer = 50, Optional ByVal tflag13 As Boolean = False, Optional ByVal tbackbitmap As Bitmap = Nothing, Optional ByVal tbackx As Integer = 0, Optional ByVal tbacky As Integer = 0, Optional ByVal tflag17 As Boolean = True, Optional ByVal tfont As Font = Nothing, Optional ByVal trowheight As Integer = 16, Optional ByVal tflag20 As Boolean = False, Optional ByVal tflag21 As Boolean = False)
        ListObj = tlist
        ListSize = trows
        Width = twidth
        SelectNr = tselect
        game = tgame
        Flag6 = tflag6
        Text7 = ttext7
        Flag8 = tflag8
        Flag9 = tflag9
        TopItem = ttopitem
        Flag11 = tflag11
        ValueWidth = tvaluewidth
        Flag13 = tflag13
        BackBitmap = tbackbitmap
        BackX = tbackx
        BackY = tbacky
        Flag17 = tflag17
        OwnFont = tfont
        RowHeight = trowheight
        Flag20 = tflag20
        Flag21 = tflag21
        Height = (trows + 1) * trowheight
        MakeOwnBitmap(Width, Height)
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = StartPaint(BackBitmap, BackX, BackY)
        Dim f As Font = UseFont(OwnFont)
        DrawMod.DrawBlock(g, 0, 0, Width, Height, 0, 0, 0, 120)
        Dim cols As Integer = 0
        For i As Integer = 0 To ListObj.ListCount
            If ListObj.ListData1(i).Length > 0 Then cols = Math.Max(cols, 1)
            If ListObj.ListData2(i).Length > 0 Then cols = Math.Max(cols, 2)
            If ListObj.ListData3(i).Length > 0 Then cols = Math.Max(cols, 3)
            If ListObj.ListData4(i).Length > 0 Then cols = Math.Max(cols, 4)
        Next
        Dim valx As Integer = If(cols > 0, Width - ValueWidth, Width)
        For r As Integer = 0 To ListSize - 1
            Dim i As Integer = TopItem + r
            If i > ListObj.ListCount Then Exit For
            Dim y As Integer = r * RowHeight
            Dim ty As Integer = y + CInt((RowHeight - g.MeasureString("Ag", f).Height) / 2)
            If i = SelectNr Then
                DrawMod.DrawBlock(g, 0, y, Width, RowHeight, 150, 130, 70, 200)
            ElseIf r Mod 2 = 1 Then
                DrawMod.DrawBlock(g, 0, y, Width, RowHeight, 255, 255, 255, 20)
            End If
            Dim x As Integer = 4
            If Not IsNothing(ListObj.ListBmp(i)) Then
                g.DrawImage(ListObj.ListBmp(i), New Rectangle(2, y + 1, RowHeight - 2, RowHeight - 2))
                x = RowHeight + 2
            End If
            g.SetClip(New Rectangle(0, y, valx - 2, RowHeight))
            DrawMod.DrawTextColouredMarc(g, ListObj.ListName(i), f, x, ty, Color.White)
            g.ResetClip()
            Dim texts() As String = {ListObj.ListData1(i), ListObj.ListData2(i), ListObj.ListData3(i), ListObj.ListData4(i)}
            For c As Integer = 0 To cols - 1
                Dim cx As Integer = valx + CInt(c * ValueWidth / cols)
                g.SetClip(New Rectangle(cx, y, CInt(ValueWidth / cols), RowHeight))
                DrawMod.DrawTextColouredMarc(g, texts(c), f, cx + 2, ty, Color.White)
                g.ResetClip()
            Next
        Next
        If ListObj.ListCount + 1 > ListSize Then
            Dim y As Integer = ListSize * RowHeight
            Dim s As String = "<<   " & (TopItem + 1).ToString & "-" & Math.Min(TopItem + ListSize, ListObj.ListCount + 1).ToString & " of " & (ListObj.ListCount + 1).ToString & "   >>"
            Dim siz As SizeF = g.MeasureString(s, f)
            DrawMod.DrawBlock(g, 0, y, Width, RowHeight, 60, 60, 70, 200)
            DrawMod.DrawTextColouredMarc(g, s, f, CInt((Width - siz.Width) / 2), y + CInt((RowHeight - siz.Height) / 2), Color.White)
        End If
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>The id (ListValue) of the row hit, and that row becomes the selected one; -1 when no row
    ''' was hit. A click on the bottom row scrolls a page: its left half up, its right half down.</summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        If x < 0 Or x >= Width Or y < 0 Then Return -1
        Dim r As Integer = y \ RowHeight
        If r >= ListSize Then
            If ListObj.ListCount + 1 > ListSize Then
                If x < Width / 2 Then
                    TopItem = Math.Max(0, TopItem - ListSize)
                Else
                    TopItem = Math.Max(0, Math.Min(ListObj.ListCount + 1 - ListSize, TopItem + ListSize))
                End If
                Changed = True
            End If
            Return -1
        End If
        Dim i As Integer = TopItem + r
        If i > ListObj.ListCount Then Return -1
        SelectNr = i
        Changed = True
        Return ListObj.ListValue(i)
    End Function
End Class
