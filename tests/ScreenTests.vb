''' <summary>
''' A stub CommandWindow answers every click with one fixed command, so the tests can watch how
''' ScreenClass routes clicks and reacts to commands. Kind 3 comes back as the click's NewScreen.
''' Kind 5 opens a FlexMessageWindowClass question built from EditObj's question fields. Clicking an
''' answer or pressing space closes the popup, sets AnswerChosen and calls EditObj.MyDelegate once.
''' The intro screen is also checked to end in screen 12 on a click, Esc or space.
''' </summary>
Public Class ScreenTests
    ''' <summary>A window that answers every click with the commands it was given.</summary>
    Private Class CommandWindow
        Inherits WindowClass
        Private ReadOnly kind, value As Integer

        Public Sub New(tGame As GameClass, tkind As Integer, tvalue As Integer)
            ' The size arguments fit the hit tests below: (60, 60) falls inside the window placed
            ' at (50, 50), and (300, 300) falls inside neither.
            MyBase.New(tGame, 100, 100, 8, -1)
            kind = tkind
            value = tvalue
        End Sub

        Public Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As WindowReturnClass
            Dim r As New WindowReturnClass
            r.AddCommand(kind, value)
            ' The flag marks the click as handled.
            r.SetFlag(True)
            Return r
        End Function
    End Class

    <Fact>
    Public Sub QuestionPopupOpensOnCommandAndItsAnswerClosesItCallingTheDelegate()
        Dim game As New GameClass()
        Dim screen As New ScreenClass(game, -1, Nothing)
        ' Kind 5 opens the question popup, which uses the EditObj fields set just below.
        screen.AddWindow(New CommandWindow(game, 5, 14), 0, 0, 1)
        game.EditObj.QuestionText = "Apply this order to the units below?"
        game.EditObj.AnswerCount = 2
        game.EditObj.AnswerText(1) = "Yes"
        game.EditObj.AnswerText(2) = "No"
        game.EditObj.PopupValue = 10
        Dim called As Integer = 0
        game.EditObj.MyDelegate = Sub() called += 1

        screen.HandleMouseClick(10, 10, 1)
        Assert.IsType(Of FlexMessageWindowClass)(screen.PopupWindow)
        ' A click beside the answer buttons leaves the question open.
        screen.HandleMouseClick(screen.PopupX + 20, screen.PopupY + 118, 1)
        Assert.NotNull(screen.PopupWindow)
        ' The second button (325 to 425, 100 to 136 in the popup) answers 2.
        screen.HandleMouseClick(screen.PopupX + 375, screen.PopupY + 118, 1)
        Assert.Null(screen.PopupWindow)
        Assert.Equal(2, game.EditObj.AnswerChosen)
        ' The delegate runs exactly once and is then cleared.
        Assert.Equal(1, called)
        Assert.Null(game.EditObj.MyDelegate)

        ' Space answers 1.
        screen.HandleMouseClick(10, 10, 1)
        screen.HandleKeyPress(32)
        Assert.Null(screen.PopupWindow)
        Assert.Equal(1, game.EditObj.AnswerChosen)
    End Sub

    <Fact>
    Public Sub ScreenCommandGoesToTheTopmostWindowUnderTheMouse()
        Dim game As New GameClass()
        Dim screen As New ScreenClass(game, -1, Nothing)
        screen.AddWindow(New CommandWindow(game, 3, 11), 0, 0, 1)
        ' The second window overlaps the first at (60, 60); its higher layer 2 makes it topmost,
        ' so 12 wins.
        screen.AddWindow(New CommandWindow(game, 3, 12), 50, 50, 2)

        Assert.Equal(12, screen.HandleMouseClick(60, 60, 1).NewScreen)
        Assert.Equal(11, screen.HandleMouseClick(10, 10, 1).NewScreen)
        ' A click outside every window gives no new screen.
        Assert.Equal(-1, screen.HandleMouseClick(300, 300, 1).NewScreen)
    End Sub

    <Fact>
    Public Sub IntroEndsInStartMenuOnClickOrEscOrSpace()
        Dim game As New GameClass()
        ' Key 27 is Esc and 32 is space; any other key, such as 65, is ignored.
        Assert.Equal(12, New CinematicsScreenClass(game, Nothing).HandleMouseClick(5, 5, 1).NewScreen)
        Assert.Equal(12, New CinematicsScreenClass(game, Nothing).HandleKeyPress(27).NewScreen)
        Assert.Equal(12, New CinematicsScreenClass(game, Nothing).HandleKeyPress(32).NewScreen)
        Assert.Equal(-1, New CinematicsScreenClass(game, Nothing).HandleKeyPress(65).NewScreen)
    End Sub
End Class
