''' <summary>
''' The main window. It holds the current screen, paints it, and hands it the mouse, the keys, the
''' typed text and a timer tick.
''' </summary>
Public Class Form1
    Inherits Form

    Public Game As GameClass
    Public Screeny As ScreenClass
    Public StoredScreeny As ScreenClass
    Public LastMouseX, LastMouseY As Integer
    Public WithEvents Timer1 As New Timer

    Public Sub New()
        Text = "WindowsApplication1"
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        Bounds = Screen.PrimaryScreen.Bounds
        DoubleBuffered = True
        KeyPreview = True
        Game = New GameClass()
        Game.FormRef = Me
        Game.ScreenWidth = Bounds.Width
        Game.ScreenHeight = Bounds.Height
        Game.RealScreenWidth = Bounds.Width
        Game.RealScreenHeight = Bounds.Height
        LastMouseX = Bounds.Width \ 2
        LastMouseY = Bounds.Height \ 2
        SetScreen(If(Game.EditObj.ShowIntro, 22, 12))
        Timer1.Interval = 20
        Timer1.Start()
    End Sub

    ''' <summary>Switches to screen nr: 11 the play screen (4 after a game was loaded, 16 in history mode), 12 the start menu, 13 the turn handed to the next regime, 22 the intro.</summary>
    Public Sub SetScreen(ByVal nr As Integer)
        Game.EditObj.TipTitle = ""
        Game.EditObj.TipText = ""
        Select Case nr
            Case 11, 4, 16
                Screeny = New PlayScreenClass(Game, Me)
            Case 13
                ' A regime played by the computer then plays its turn on the timer, a step a tick.
                Call New TurnClass(Game).NextRegime()
                If Game.Data.RegimeObj(Game.Data.Turn).AI Then
                    Game.DC2AIObj.StartTurn()
                    Game.AIRunning = True
                End If
                Screeny = New PlayScreenClass(Game, Me)
            Case 12
                Screeny = New StartMenuScreenClass(Game, Me)
            Case 22
                Screeny = New CinematicsScreenClass(Game, Me)
        End Select
        Invalidate()
    End Sub

    Private Sub Follow(ByVal sret As ScreenReturnClass)
        If IsNothing(sret) Then Exit Sub
        If sret.NewScreen > -1 Then
            SetScreen(sret.NewScreen)
        ElseIf sret.flag Then
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If IsNothing(Screeny) Then Exit Sub
        e.Graphics.DrawImageUnscaled(Screeny.Paint(), 0, 0)
    End Sub

    ''' <summary>Shows a "please wait" message over the screen at once; the next repaint covers it.</summary>
    Public Sub SuperImposeMessage(ByVal title As String, ByVal text As String)
        Using g As Graphics = CreateGraphics()
            Dim s As String = title & vbCrLf & text
            Dim siz As SizeF = g.MeasureString(s, Game.MarcFont3)
            Dim x As Integer = (Game.ScreenWidth - siz.Width) / 2
            Dim y As Integer = (Game.ScreenHeight - siz.Height) / 2
            g.FillRectangle(New SolidBrush(Color.FromArgb(220, 0, 0, 0)), x - 20, y - 20, siz.Width + 40, siz.Height + 40)
            g.DrawString(s, Game.MarcFont3, Brushes.White, x, y)
        End Using
    End Sub

    ''' <summary>The program's working set in KB.</summary>
    Public Function GetMemorySize() As Integer
        Return CInt(Process.GetCurrentProcess().WorkingSet64 \ 1024)
    End Function

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        If Game.AIRunning Then
            ' One step of the computer's turn, then the map and the top bar show it; at its end
            ' the turn goes on to the next regime.
            If Game.DC2AIObj.DoStep() Then
                Dim tret As New WindowReturnClass
                tret.AddCommand(4, 67)
                tret.AddCommand(4, 12)
                Screeny.DoCommands(tret)
                Invalidate()
            Else
                Game.AIRunning = False
                SetScreen(13)
            End If
            Exit Sub
        End If
        ' The mouse at the screen's edge asks the map to scroll (1 up, 2 right, 3 down, 4 left).
        If LastMouseY <= 1 Then
            Game.EditObj.ScrollDir = 1
        ElseIf LastMouseX >= Game.ScreenWidth - 2 Then
            Game.EditObj.ScrollDir = 2
        ElseIf LastMouseY >= Game.ScreenHeight - 2 Then
            Game.EditObj.ScrollDir = 3
        ElseIf LastMouseX <= 1 Then
            Game.EditObj.ScrollDir = 4
        End If
        If Not IsNothing(Screeny) Then Follow(Screeny.HandleTimer())
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        ' Under Mono the keys stay with a closed InputBox or MsgBox until the window takes the focus back.
        Focus()
        If IsNothing(Screeny) Then Exit Sub
        Follow(Screeny.HandleMouseClick(e.X, e.Y, If(e.Button = MouseButtons.Right, 2, 1)))
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        LastMouseX = e.X
        LastMouseY = e.Y
        If Not IsNothing(Screeny) Then Follow(Screeny.HandleMouseMove(e.X, e.Y))
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        If Not IsNothing(Screeny) Then Follow(Screeny.HandleKeyPress(e.KeyCode))
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        If Not IsNothing(Screeny) Then Follow(Screeny.HandleKeyUp(e.KeyCode))
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        ' A backspace goes along as Chr(8); the input box takes off a character for it.
        If Not Char.IsControl(e.KeyChar) Or e.KeyChar = Chr(8) Then Game.EditObj.TextInputString &= e.KeyChar
    End Sub
End Class
