''' <summary>
''' Base of every window of a screen. A window draws into OwnBitmap, holds sub-parts painted into
''' it and mouse regions with tooltips, and answers input with a WindowReturnClass.
''' Coordinates given to the handlers are window-local.
''' </summary>
Public Class WindowClass
    Public game As GameClass
    Public formref As Form1
    Public OwnBitmap As Bitmap
    Public BackBitmap As Bitmap
    Public Style As Integer
    Public Background As Integer
    Public mapframe As Boolean
    ' Set by the bars; GDI+ is the one drawing path, so it changes nothing here.
    Public NewGfx As Boolean
    ' Set by the bars; the screen copies every window whole, so it changes nothing here.
    Public BlockBlit As Boolean
    ' The window beneath this one and the part of it this window covers. The screen draws the
    ' windows in order with their transparency, so the lower window shows through the parts a
    ' window leaves clear, and a click the window does not take goes on down to it.
    Public LowerWindow As WindowClass
    Public LowerRect As Rectangle
    Public MouseInThisWindow As Boolean

    Public MouseCounter As Integer = -1
    Public MouseRect() As Rectangle = New Rectangle(-1) {}
    Public MouseTitle() As String = New String(-1) {}
    Public MouseText() As String = New String(-1) {}
    Public MouseData() As Integer = New Integer(-1) {}
    Public MouseData2() As Integer = New Integer(-1) {}

    Public SubPartCounter As Integer = -1
    Public SubPartID() As Integer = New Integer(-1) {}
    Public SubPartX() As Integer = New Integer(-1) {}
    Public SubPartY() As Integer = New Integer(-1) {}
    Public SubPartW() As Integer = New Integer(-1) {}
    Public SubPartH() As Integer = New Integer(-1) {}
    Public SubPartOverlay() As Integer = New Integer(-1) {}
    Public SubPartFlag() As Boolean = New Boolean(-1) {}
    Public SubPartList() As SubPartClass = New SubPartClass(-1) {}
    Private SubPartIdCounter As Integer

    ' The meaning of the optional arguments is not known from the callers; they are kept as given.
    Public Sub New(ByVal tGame As GameClass, ByVal twidth As Integer, ByVal theight As Integer, ByVal tstyle As Integer, ByVal tbackground As Integer, Optional ByVal topt6 As Boolean = False, Optional ByVal topt7 As Integer = 0, Optional ByVal topt8 As Boolean = False, Optional ByVal topt9 As String = "", Optional ByVal topt10 As Boolean = False, Optional ByVal topt11 As Object = Nothing, Optional ByVal topt12 As Integer = -1, Optional ByVal topt13 As Integer = -1, Optional ByVal topt14 As Boolean = False)
        game = tGame
        formref = tGame.FormRef
        Style = tstyle
        NewBackGroundAndClearAll(twidth, theight, tbackground)
    End Sub

    ''' <summary>A new OwnBitmap with the background (a sprite id, -1 for a clear one); all sub-parts are removed.</summary>
    Public Sub NewBackGroundAndClearAll(ByVal twidth As Integer, ByVal theight As Integer, Optional ByVal tbackground As Integer = -1)
        Background = tbackground
        If Not IsNothing(OwnBitmap) Then OwnBitmap.Dispose()
        OwnBitmap = New Bitmap(Math.Max(1, twidth), Math.Max(1, theight), Imaging.PixelFormat.Format32bppPArgb)
        OwnBitmap.SetResolution(DPIx, DPIy)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        If tbackground > -1 Then
            g.DrawImage(BitmapStore.GetBitmap(tbackground), New Rectangle(0, 0, twidth, theight))
        Else
            g.Clear(Color.Transparent)
        End If
        g.Dispose()
        SubPartCounter = -1
        ReDim SubPartID(-1), SubPartX(-1), SubPartY(-1), SubPartW(-1), SubPartH(-1), SubPartOverlay(-1), SubPartFlag(-1), SubPartList(-1)
    End Sub

    Public Sub ClearMouse()
        MouseCounter = -1
        ReDim MouseRect(-1), MouseTitle(-1), MouseText(-1), MouseData(-1), MouseData2(-1)
    End Sub

    Public Sub AddMouse(ByRef trect As Rectangle, ByVal ttitle As String, ByVal ttext As String, Optional ByVal tdata As Integer = 0, Optional ByVal tdata2 As Integer = 0)
        MouseCounter += 1
        ReDim Preserve MouseRect(MouseCounter), MouseTitle(MouseCounter), MouseText(MouseCounter), MouseData(MouseCounter), MouseData2(MouseCounter)
        MouseRect(MouseCounter) = trect
        MouseTitle(MouseCounter) = ttitle
        MouseText(MouseCounter) = ttext
        MouseData(MouseCounter) = tdata
        MouseData2(MouseCounter) = tdata2
    End Sub

    ''' <summary>Adds a part at x,y and returns its id (ids start at 1). overlay > 0 marks a clickable part.</summary>
    Public Function AddSubPart(ByRef tpart As SubPartClass, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal toverlay As Integer = 0) As Integer
        SubPartCounter += 1
        SubPartIdCounter += 1
        ReDim Preserve SubPartID(SubPartCounter), SubPartX(SubPartCounter), SubPartY(SubPartCounter), SubPartW(SubPartCounter), SubPartH(SubPartCounter), SubPartOverlay(SubPartCounter), SubPartFlag(SubPartCounter), SubPartList(SubPartCounter)
        SubPartID(SubPartCounter) = SubPartIdCounter
        SubPartX(SubPartCounter) = x
        SubPartY(SubPartCounter) = y
        SubPartW(SubPartCounter) = w
        SubPartH(SubPartCounter) = h
        SubPartOverlay(SubPartCounter) = toverlay
        SubPartList(SubPartCounter) = tpart
        SubPartFlag(SubPartCounter) = False
        PaintCurrentBitmap(SubPartIdCounter)
        Return SubPartIdCounter
    End Function

    Public Sub RemoveSubPart(ByVal tid As Integer)
        Dim nr As Integer = SubpartNr(tid)
        If nr = -1 Then Exit Sub
        For i As Integer = nr To SubPartCounter - 1
            SubPartID(i) = SubPartID(i + 1)
            SubPartX(i) = SubPartX(i + 1)
            SubPartY(i) = SubPartY(i + 1)
            SubPartW(i) = SubPartW(i + 1)
            SubPartH(i) = SubPartH(i + 1)
            SubPartOverlay(i) = SubPartOverlay(i + 1)
            SubPartFlag(i) = SubPartFlag(i + 1)
            SubPartList(i) = SubPartList(i + 1)
        Next
        SubPartCounter -= 1
        ReDim Preserve SubPartID(SubPartCounter), SubPartX(SubPartCounter), SubPartY(SubPartCounter), SubPartW(SubPartCounter), SubPartH(SubPartCounter), SubPartOverlay(SubPartCounter), SubPartFlag(SubPartCounter), SubPartList(SubPartCounter)
    End Sub

    ''' <summary>The index of the part with this id, -1 when there is none.</summary>
    Public Function SubpartNr(ByVal tid As Integer) As Integer
        For i As Integer = 0 To SubPartCounter
            If SubPartID(i) = tid Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Paints the part with this id and copies its bitmap to its place in OwnBitmap.</summary>
    Public Sub PaintCurrentBitmap(ByVal tid As Integer)
        Dim nr As Integer = SubpartNr(tid)
        If nr = -1 Then Exit Sub
        Dim bmp As Bitmap = SubPartList(nr).Paint()
        If IsNothing(bmp) Then Exit Sub
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        If Not IsNothing(BackBitmap) Then
            g.SetClip(New Rectangle(SubPartX(nr), SubPartY(nr), bmp.Width, bmp.Height))
            g.DrawImage(BackBitmap, 0, 0)
            g.ResetClip()
        End If
        g.DrawImage(bmp, New Rectangle(SubPartX(nr), SubPartY(nr), bmp.Width, bmp.Height))
        g.Dispose()
    End Sub

    ''' <summary>Repaints the parts that asked for it (SubPartFlag, or the part's own Changed) and returns the window's bitmap.</summary>
    Public Overridable Function Paint() As Bitmap
        For i As Integer = 0 To SubPartCounter
            If SubPartFlag(i) Or SubPartList(i).Changed Then
                SubPartFlag(i) = False
                SubPartList(i).Changed = False
                PaintCurrentBitmap(SubPartID(i))
            End If
        Next
        Return OwnBitmap
    End Function

    Public Overridable Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Return New WindowReturnClass
    End Function

    Public Overridable Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Return New WindowReturnClass
    End Function

    Public Overridable Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Return New WindowReturnClass
    End Function

    Public Overridable Function HandleKeyup(ByVal nr As Integer) As WindowReturnClass
        Return New WindowReturnClass
    End Function

    Public Overridable Function handleTimer() As WindowReturnClass
        Return New WindowReturnClass
    End Function

    Public Overridable Sub DoRefresh()
    End Sub

    Public Overridable Sub PopUpRefresh()
    End Sub

    ''' <summary>Fills EditObj.TipTitle, TipText and TipButton from what lies under x,y: the parts
    ''' first (a part's own tip, else its Descript), then the first mouse region. TipButton marks a
    ''' tip of something that can be clicked.</summary>
    Public Overridable Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                game.EditObj.TipButton = False
                SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                SubPartList(i).HandleToolTip(x - SubPartX(i), y - SubPartY(i))
                If game.EditObj.TipButton Then Exit Sub
                If SubPartList(i).Descript.Length > 0 Then
                    game.EditObj.TipButton = True
                    game.EditObj.TipTitle = ""
                    game.EditObj.TipText = SubPartList(i).Descript
                    Exit Sub
                End If
            End If
        Next
        For i As Integer = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width And y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                game.EditObj.TipButton = MouseData(i) > 0
                game.EditObj.TipTitle = MouseTitle(i)
                game.EditObj.TipText = MouseText(i)
                Exit Sub
            End If
        Next
    End Sub
End Class
