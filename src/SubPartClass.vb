''' <summary>
''' Base of the parts a window holds (buttons, lists, the map). A part paints itself into its own
''' bitmap; the window copies that bitmap to the part's place.
''' The members below Click are used through WindowClass.SubPartList, so the base declares them;
''' a part that has no map, text or input leaves them as they are here.
''' </summary>
Public Class SubPartClass
    Public OwnBitmap As Bitmap
    Public Descript As String = ""
    ' Set by a part whose look a click changed (a list scrolled); the window then repaints it.
    Public Changed As Boolean

    ''' <summary>Makes the part's own bitmap of the given size (at least 1x1).</summary>
    Protected Sub MakeOwnBitmap(ByVal twidth As Integer, ByVal theight As Integer)
        OwnBitmap = New Bitmap(Math.Max(1, twidth), Math.Max(1, theight), Imaging.PixelFormat.Format32bppPArgb)
        OwnBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
    End Sub

    Public Overridable Function Paint() As Bitmap
        Return OwnBitmap
    End Function

    Private BackCopy As Bitmap

    ''' <summary>Starts a paint: clears OwnBitmap and lays on it the part of tback that lies under the
    ''' part (its place in tback is tbackx,tbacky). The first paint keeps a copy of that part, so a
    ''' repaint does not pick up the part's own earlier look from the window's bitmap.</summary>
    Protected Function StartPaint(ByVal tback As Bitmap, ByVal tbackx As Integer, ByVal tbacky As Integer) As Graphics
        If IsNothing(BackCopy) And Not IsNothing(tback) Then
            BackCopy = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            BackCopy.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            Dim gb As Graphics = Graphics.FromImage(BackCopy)
            gb.DrawImage(tback, New Rectangle(-tbackx, -tbacky, tback.Width, tback.Height))
            gb.Dispose()
        End If
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.Transparent)
        If Not IsNothing(BackCopy) Then g.DrawImage(BackCopy, 0, 0)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        Return g
    End Function

    ''' <summary>The font to draw with: tfont, or the game's plain font when none was given.</summary>
    Protected Shared Function UseFont(ByVal tfont As Font) As Font
        If Not IsNothing(tfont) Then Return tfont
        Return DrawMod.TGame.MarcFont4
    End Function

    ''' <summary>Breaks ttext into lines no wider than twidth; line breaks in the text are kept.</summary>
    Public Shared Function WrapText(ByVal g As Graphics, ByVal ttext As String, ByVal tfont As Font, ByVal twidth As Integer) As String()
        Dim lines As New List(Of String)
        If IsNothing(ttext) Then ttext = ""
        For Each para As String In ttext.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)
            Dim line As String = ""
            For Each word As String In para.Split(" "c)
                Dim test As String = If(line.Length = 0, word, line & " " & word)
                If line.Length > 0 And g.MeasureString(test, tfont).Width > twidth Then
                    lines.Add(line)
                    line = word
                Else
                    line = test
                End If
            Next
            lines.Add(line)
        Next
        Return lines.ToArray()
    End Function

    ''' <summary>Returns the id of what was hit inside the part, -1 for nothing.</summary>
    Public Overridable Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Return -1
    End Function

    Public Overridable Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
    End Sub

    ''' <summary>Sets Descript to the tip for part-local x,y. A part with one tip keeps Descript as it is.</summary>
    Public Overridable Sub DescriptInfo(ByVal x As Integer, ByVal y As Integer)
    End Sub

    ''' <summary>The text the part holds (input fields); "" for a part without text.</summary>
    Public Overridable Function GetText() As String
        Return ""
    End Function

    ''' <summary>Feeds typed text to the part (input fields); other parts ignore it.</summary>
    Public Overridable Sub Refresh(ByVal ttext As String)
    End Sub

    ''' <summary>Repaints one hex (map parts). g Nothing means the part's own bitmap; alpha 0-255.
    ''' The type of the last argument is not known from the callers, who all pass Nothing.</summary>
    Public Overridable Sub PaintCoordinate(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, Optional ByVal alpha As Integer = 255, Optional ByVal tother As Object = Nothing)
    End Sub

    ''' <summary>The hex under part-local pixel x,y (map parts); onmap False for other parts.</summary>
    Public Overridable Function ClickMap(ByVal x As Integer, ByVal y As Integer) As Coordinate
        Dim c As New Coordinate
        c.onmap = False
        Return c
    End Function

    ''' <summary>Shift the cached map image one column or row (map parts).</summary>
    Public Overridable Sub ShiftLeft()
    End Sub

    Public Overridable Sub ShiftRight()
    End Sub

    Public Overridable Sub ShiftUp()
    End Sub

    Public Overridable Sub ShiftDown()
    End Sub

    ''' <summary>Releases the part's bitmap.</summary>
    Public Overridable Sub Dispose()
        If Not IsNothing(OwnBitmap) Then
            OwnBitmap.Dispose()
            OwnBitmap = Nothing
        End If
    End Sub
End Class
