''' <summary>
''' Base of the screens. A screen holds windows, each in a numbered slot, and at most one popup
''' over them. It hands input to the popup, or else to the topmost window under the mouse, and
''' carries out the commands that the windows return.
''' </summary>
Public Class ScreenClass
    Public Game As GameClass
    Public formref As Form1
    Public OwnBackground As Bitmap
    Public WindowCounter As Integer = -1
    Public WindowList() As WindowClass = New WindowClass(-1) {}
    Public WindowX() As Integer = New Integer(-1) {}
    Public WindowY() As Integer = New Integer(-1) {}
    Public WindowSlot() As Integer = New Integer(-1) {}
    Public PopupWindow As WindowClass
    Public PopupX, PopupY As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tbackground As Integer, ByVal tformref As Form1)
        Game = tGame
        formref = tformref
        OwnBackground = New Bitmap(Math.Max(1, Game.ScreenWidth), Math.Max(1, Game.ScreenHeight), Imaging.PixelFormat.Format32bppPArgb)
        OwnBackground.SetResolution(DPIx, DPIy)
    End Sub

    Public Sub AddWindow(ByVal win As WindowClass, ByVal x As Integer, ByVal y As Integer, ByVal slot As Integer)
        WindowCounter += 1
        ReDim Preserve WindowList(WindowCounter), WindowX(WindowCounter), WindowY(WindowCounter), WindowSlot(WindowCounter)
        WindowList(WindowCounter) = win
        WindowX(WindowCounter) = x
        WindowY(WindowCounter) = y
        WindowSlot(WindowCounter) = slot
    End Sub

    Public Sub RemoveWindow(ByVal slot As Integer)
        For i As Integer = WindowCounter To 0 Step -1
            If WindowSlot(i) = slot Then
                For j As Integer = i To WindowCounter - 1
                    WindowList(j) = WindowList(j + 1)
                    WindowX(j) = WindowX(j + 1)
                    WindowY(j) = WindowY(j + 1)
                    WindowSlot(j) = WindowSlot(j + 1)
                Next
                WindowCounter -= 1
                ReDim Preserve WindowList(WindowCounter), WindowX(WindowCounter), WindowY(WindowCounter), WindowSlot(WindowCounter)
            End If
        Next
    End Sub

    Public Function GetWindow(ByVal ttype As Type) As WindowClass
        If Not IsNothing(PopupWindow) AndAlso PopupWindow.GetType() Is ttype Then Return PopupWindow
        For i As Integer = WindowCounter To 0 Step -1
            If WindowList(i).GetType() Is ttype Then Return WindowList(i)
        Next
        Return Nothing
    End Function

    Public Function WindowPresent(ByVal ttype As Type) As Boolean
        Return Not IsNothing(GetWindow(ttype))
    End Function

    ''' <summary>Opens view nr; False where the screen holds no such view.</summary>
    Public Overridable Function MakeView(ByVal nr As Integer) As Boolean
        Return False
    End Function

    ''' <summary>Opens popup nr (EditObj.PopupValue) centred on the screen.</summary>
    Public Overridable Sub OpenPopup(ByVal nr As Integer)
        Dim win As WindowClass = Nothing
        Select Case nr
            Case 10, 42 ' the question; 42 is the play-by-e-mail public message, shown in the same window
                win = New FlexMessageWindowClass(Game)
            Case 7 ' the battle window over the running game.TempCombat
                win = New CombatResultWindowClass2(Game, 768)
            Case 22 ' the attack preparation
                win = New CombatSelectWindowClass(Game)
            Case Else
                Exit Sub
        End Select
        PopupWindow = win
        PopupX = (Game.ScreenWidth - win.OwnBitmap.Width) \ 2
        PopupY = (Game.ScreenHeight - win.OwnBitmap.Height) \ 2
    End Sub

    ''' <summary>Carries out a window's commands and tells Form1 what follows.</summary>
    Public Function DoCommands(ByVal tret As WindowReturnClass) As ScreenReturnClass
        Dim sret As New ScreenReturnClass
        If IsNothing(tret) Then Return sret
        sret.flag = tret.Flag
        For i As Integer = 0 To tret.Counter
            Dim value As Integer = tret.CommandData(i)
            Select Case tret.CommandType(i)
                Case 1 ' close view n
                    RemoveWindow(value)
                Case 2 ' open view n
                    MakeView(value)
                Case 3 ' switch to screen n: 11 play, 12 start menu, 13 next regime, 4 game loaded, 5 old combat, 16 history, 22 intro
                    sret.NewScreen = value
                Case 4, 7 ' refresh the window in slot n; (7,12), with every view change, the top bar. The delegation codes 2 and 3
                    ' and the old layout's 18 mean the sidebar (68), 44 and 66 the map (67)
                    If value = 2 Or value = 3 Or value = 18 Then value = 68
                    If value = 44 Or value = 66 Then value = 67
                    For j As Integer = 0 To WindowCounter
                        If WindowSlot(j) = value Then WindowList(j).DoRefresh()
                    Next
                Case 5 ' (5,14) and (5,10): open the popup named by EditObj.PopupValue
                    OpenPopup(Game.EditObj.PopupValue)
                Case 6 ' close the popup, then call EditObj.MyDelegate where one is set
                    PopupWindow = Nothing
                    Dim tdelegate As EditClass.AfterPopUpRefresh = Game.EditObj.MyDelegate
                    Game.EditObj.MyDelegate = Nothing
                    If Not IsNothing(tdelegate) Then tdelegate.Invoke()
            End Select
            sret.flag = True
        Next
        Return sret
    End Function

    Public Overridable Function Paint(Optional ByVal onlyToolTip As Boolean = False) As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBackground)
        g.Clear(Color.Black)
        For i As Integer = 0 To WindowCounter
            g.DrawImage(WindowList(i).Paint(), WindowX(i), WindowY(i))
        Next
        If Not IsNothing(PopupWindow) Then g.DrawImage(PopupWindow.Paint(), PopupX, PopupY)
        If Game.EditObj.TipText.Length > 0 Or Game.EditObj.TipTitle.Length > 0 Then
            Dim s As String = Trim(Game.EditObj.TipTitle & vbCrLf & Game.EditObj.TipText)
            Dim siz As SizeF = g.MeasureString(s, Game.MarcFont4, 400)
            Dim tx As Integer = Math.Min(formref.LastMouseX + 16, Game.ScreenWidth - CInt(siz.Width) - 8)
            Dim ty As Integer = Math.Min(formref.LastMouseY + 16, Game.ScreenHeight - CInt(siz.Height) - 8)
            g.FillRectangle(New SolidBrush(Color.FromArgb(230, 20, 20, 20)), tx - 4, ty - 4, siz.Width + 8, siz.Height + 8)
            g.DrawString(s, Game.MarcFont4, Brushes.White, New RectangleF(tx, ty, siz.Width + 1, siz.Height + 1))
        End If
        g.Dispose()
        Return OwnBackground
    End Function

    ''' <summary>The popup takes all clicks while it is open; else the topmost window under the mouse that takes it.</summary>
    Public Overridable Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        If Not IsNothing(PopupWindow) Then
            Return DoCommands(PopupWindow.HandleMouseClick(x - PopupX, y - PopupY, b))
        End If
        For i As Integer = WindowCounter To 0 Step -1
            Dim win As WindowClass = WindowList(i)
            If x >= WindowX(i) And x < WindowX(i) + win.OwnBitmap.Width And y >= WindowY(i) And y < WindowY(i) + win.OwnBitmap.Height Then
                Dim tret As WindowReturnClass = win.HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
                If tret.Flag Or tret.Counter > -1 Or tret.NoMouseClickBelow Then Return DoCommands(tret)
            End If
        Next
        Return New ScreenReturnClass
    End Function

    Public Overridable Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim sret As New ScreenReturnClass
        Dim hadTip As Boolean = Game.EditObj.TipText.Length > 0 Or Game.EditObj.TipTitle.Length > 0
        Game.EditObj.TipTitle = ""
        Game.EditObj.TipText = ""
        If Not IsNothing(PopupWindow) Then
            sret = DoCommands(PopupWindow.HandleMouseMove(x - PopupX, y - PopupY))
            PopupWindow.HandleToolTip(x - PopupX, y - PopupY)
        Else
            Dim found As Boolean = False
            For i As Integer = WindowCounter To 0 Step -1
                Dim win As WindowClass = WindowList(i)
                Dim inside As Boolean = x >= WindowX(i) And x < WindowX(i) + win.OwnBitmap.Width And y >= WindowY(i) And y < WindowY(i) + win.OwnBitmap.Height
                win.MouseInThisWindow = inside And Not found
                If win.MouseInThisWindow Then
                    found = True
                    Dim tret As WindowReturnClass = win.HandleMouseMove(x - WindowX(i), y - WindowY(i))
                    win.HandleToolTip(x - WindowX(i), y - WindowY(i))
                    Dim r As ScreenReturnClass = DoCommands(tret)
                    If r.NewScreen > -1 Then sret.NewScreen = r.NewScreen
                    sret.flag = sret.flag Or r.flag
                    If tret.allowOtherMouseOverWindow Then found = False
                End If
            Next
        End If
        If hadTip Or Game.EditObj.TipText.Length > 0 Or Game.EditObj.TipTitle.Length > 0 Then sret.flag = True
        Return sret
    End Function

    Public Overridable Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        If Not IsNothing(PopupWindow) Then Return DoCommands(PopupWindow.HandleKeyPress(nr))
        For i As Integer = WindowCounter To 0 Step -1
            Dim tret As WindowReturnClass = WindowList(i).HandleKeyPress(nr)
            If tret.Flag Or tret.Counter > -1 Then Return DoCommands(tret)
        Next
        Return New ScreenReturnClass
    End Function

    Public Overridable Function HandleKeyUp(ByVal nr As Integer) As ScreenReturnClass
        If Not IsNothing(PopupWindow) Then Return DoCommands(PopupWindow.HandleKeyup(nr))
        For i As Integer = WindowCounter To 0 Step -1
            Dim tret As WindowReturnClass = WindowList(i).HandleKeyup(nr)
            If tret.Flag Or tret.Counter > -1 Then Return DoCommands(tret)
        Next
        Return New ScreenReturnClass
    End Function

    ''' <summary>Every window gets the tick, or only the popup while one is open.</summary>
    Public Overridable Function HandleTimer() As ScreenReturnClass
        Dim sret As New ScreenReturnClass
        Dim wins As New List(Of WindowClass)
        ' While a popup is open only it gets the tick: the windows below wait for its answer.
        If Not IsNothing(PopupWindow) Then
            wins.Add(PopupWindow)
        Else
            For i As Integer = 0 To WindowCounter
                wins.Add(WindowList(i))
            Next
        End If
        For Each win As WindowClass In wins
            Dim r As ScreenReturnClass = DoCommands(win.handleTimer())
            If r.NewScreen > -1 Then sret.NewScreen = r.NewScreen
            sret.flag = sret.flag Or r.flag
            If sret.NewScreen > -1 Then Exit For
        Next
        Return sret
    End Function
End Class
