''' <summary>
''' Base of the parts a window holds (buttons, lists, the map). A part paints itself into its own
''' bitmap; the window copies that bitmap to the part's place.
''' The members below Click are used through WindowClass.SubPartList, so the base declares them;
''' a part that has no map, text or input leaves them as they are here.
''' </summary>
Public Class SubPartClass
    Public OwnBitmap As Bitmap
    Public Descript As String = ""

    ''' <summary>Makes the part's own bitmap of the given size (at least 1x1).</summary>
    Protected Sub MakeOwnBitmap(ByVal twidth As Integer, ByVal theight As Integer)
        OwnBitmap = New Bitmap(Math.Max(1, twidth), Math.Max(1, theight), Imaging.PixelFormat.Format32bppPArgb)
        OwnBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
    End Sub

    Public Overridable Function Paint() As Bitmap
        Return OwnBitmap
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
