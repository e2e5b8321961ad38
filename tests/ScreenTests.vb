Public Class ScreenTests
    ''' <summary>A window that answers every click with the commands it was given.</summary>
    Private Class CommandWindow
        Inherits WindowClass
        Private ReadOnly kind, value As Integer

        Public Sub New(tGame As GameClass, tkind As Integer, tvalue As Integer)
            MyBase.New(tGame, 100, 100, 8, -1)
            kind = tkind
            value = tvalue
        End Sub

        Public Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As WindowReturnClass
            Dim r As New WindowReturnClass
            r.AddCommand(kind, value)
            r.SetFlag(True)
            Return r
        End Function
    End Class

    <Fact>
    Public Sub PopupCloseCommandClosesPopupAndCallsDelegate()
        Dim game As New GameClass()
        Dim screen As New ScreenClass(game, -1, Nothing)
        Dim called As Integer = 0
        screen.PopupWindow = New CommandWindow(game, 6, 0)
        game.EditObj.MyDelegate = Sub() called += 1

        Dim ret As ScreenReturnClass = screen.HandleMouseClick(screen.PopupX + 10, screen.PopupY + 10, 1)

        Assert.Null(screen.PopupWindow)
        Assert.Equal(1, called)
        Assert.Null(game.EditObj.MyDelegate)
        Assert.Equal(-1, ret.NewScreen)
    End Sub

    <Fact>
    Public Sub ScreenCommandGoesToTheTopmostWindowUnderTheMouse()
        Dim game As New GameClass()
        Dim screen As New ScreenClass(game, -1, Nothing)
        screen.AddWindow(New CommandWindow(game, 3, 11), 0, 0, 1)
        screen.AddWindow(New CommandWindow(game, 3, 12), 50, 50, 2)

        Assert.Equal(12, screen.HandleMouseClick(60, 60, 1).NewScreen)
        Assert.Equal(11, screen.HandleMouseClick(10, 10, 1).NewScreen)
        Assert.Equal(-1, screen.HandleMouseClick(300, 300, 1).NewScreen)
    End Sub

    <Fact>
    Public Sub IntroEndsInStartMenuOnClickOrEscOrSpace()
        Dim game As New GameClass()
        Assert.Equal(12, New CinematicsScreenClass(game, Nothing).HandleMouseClick(5, 5, 1).NewScreen)
        Assert.Equal(12, New CinematicsScreenClass(game, Nothing).HandleKeyPress(27).NewScreen)
        Assert.Equal(12, New CinematicsScreenClass(game, Nothing).HandleKeyPress(32).NewScreen)
        Assert.Equal(-1, New CinematicsScreenClass(game, Nothing).HandleKeyPress(65).NewScreen)
    End Sub
End Class
