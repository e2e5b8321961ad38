''' <summary>
''' These tests drive the PBEM login window as the player would: they click a part, set
''' EditObj.TextInputString, and let handleTimer pick the text up. Each window sits on a new
''' GameClass whose AppPath is an empty temp folder, so no stored values fill the form. SubPartIndex
''' finds a part by a predicate, and ClickButton and TypeInto click one pixel inside it. The tests
''' read win.steppy, which is 0 on the form and 1 once a login has started, together with
''' win.status, to see whether a login was refused and why.
''' </summary>
Public Class PbemTests
    ' A game whose editobj.txt lives in a fresh folder, so no saved credentials pre-fill the form.
    Private Function NewWindow(ByRef game As GameClass) As PbemInitializeWindowClass
        ' game is ByRef so the caller receives the new game and can use its EditObj.
        game = New GameClass()
        game.AppPath = IO.Path.Combine(IO.Path.GetTempPath(), "pbemtest_" & Guid.NewGuid().ToString("N")) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(game.AppPath)
        Return New PbemInitializeWindowClass(game)
    End Function

    Private Function SubPartIndex(win As WindowClass, match As Func(Of SubPartClass, Boolean)) As Integer
        For i As Integer = 0 To win.SubPartCounter
            ' The first matching part wins; -1 means no part matched.
            If match(win.SubPartList(i)) Then Return i
        Next
        Return -1
    End Function

    Private Function ClickButton(win As WindowClass, text As String) As WindowReturnClass
        Dim i As Integer = SubPartIndex(win, Function(p) TypeOf p Is TextButtonPartClass AndAlso CType(p, TextButtonPartClass).ButtonText = text)
        Return win.HandleMouseClick(win.SubPartX(i) + 1, win.SubPartY(i) + 1, 1)
    End Function

    ' Clicks the nth input of the page and types text into it, as Form1 does, through a timer tick.
    Private Sub TypeInto(game As GameClass, win As WindowClass, nth As Integer, text As String)
        Dim n As Integer = -1
        ' n counts only InputTextClass3 parts, so the first part where n reaches nth is the nth
        ' input, counting from 0.
        Dim i As Integer = SubPartIndex(win, Function(p)
                                                 If TypeOf p Is InputTextClass3 Then n += 1
                                                 Return n = nth
                                             End Function)
        win.HandleMouseClick(win.SubPartX(i) + 1, win.SubPartY(i) + 1, 1)
        game.EditObj.TextInputString = text
        ' Typed text reaches the focused input only on a timer tick, just as in the running
        ' program.
        win.handleTimer()
    End Sub

    <Fact>
    Public Sub LoginWithAnEmptyFieldIsRefused()
        Dim game As GameClass = Nothing
        Dim win As PbemInitializeWindowClass = NewWindow(game)
        TypeInto(game, win, 0, "anna")
        TypeInto(game, win, 1, "secret")

        ' The serial field is left empty, so the login is refused at once: steppy stays 0 and no
        ' login name is stored.
        ClickButton(win, "LOGIN")
        ' The extra tick shows that the refusal still holds after the window's timer has run.
        win.handleTimer()

        Assert.True(win.status.errorOccured)
        Assert.Equal("Please enter PBEM username, password and serial number.", win.status.errorString)
        Assert.Equal(0, win.steppy)
        Assert.Equal("", game.pbem3.VAR_LoginName)
    End Sub

    <Fact>
    Public Sub RefusedLoginComesBackToTheFormWithTheError()
        Dim game As GameClass = Nothing
        Dim win As PbemInitializeWindowClass = NewWindow(game)
        TypeInto(game, win, 0, "anna")
        TypeInto(game, win, 1, "secret")
        TypeInto(game, win, 2, "ABCD-1234")

        ClickButton(win, "LOGIN")
        ' steppy is 1 once the login starts; the loop ticks at most 10 times until it returns to
        ' 0. A command of type 5 is the one ScreenTests shows opening a question popup.
        Assert.Equal(1, win.steppy)
        Dim popupAsked As Boolean = False
        For tick As Integer = 1 To 10
            Dim ret As WindowReturnClass = win.handleTimer()
            If ret.Counter > -1 AndAlso ret.CommandType(0) = 5 Then popupAsked = True
            If win.steppy = 0 Then Exit For
        Next

        Assert.True(popupAsked)
        Assert.Equal(42, game.EditObj.PopupValue)
        Assert.StartsWith("PBEM++ PUBLIC MESSAGE", game.EditObj.QuestionText)
        Assert.Equal(0, win.steppy)
        Assert.True(win.status.errorOccured)
        ' A refused login leaves VAR_userId at 0.
        Assert.Equal(0, game.pbem3.VAR_userId)
        ' Back on the login page with the typed name, the error's detail as a tooltip, and LOGIN again.
        Assert.True(SubPartIndex(win, Function(p) TypeOf p Is InputTextClass3 AndAlso p.GetText() = "anna") > -1)
        ' The error's detail is the last tooltip entry in MouseText.
        Assert.True(win.MouseCounter > -1 AndAlso win.MouseText(win.MouseCounter).Length > 1)
        Assert.True(SubPartIndex(win, Function(p) TypeOf p Is TextButtonPartClass AndAlso CType(p, TextButtonPartClass).ButtonText = "LOGIN") > -1)
    End Sub

    <Fact>
    Public Sub ASpaceTypedIntoTheFormDoesNotLogIn()
        Dim game As GameClass = Nothing
        Dim win As PbemInitializeWindowClass = NewWindow(game)
        TypeInto(game, win, 0, "anna")
        ' Form1 hands the space key to the window as well as to the typed text.
        win.HandleKeyPress(Windows.Forms.Keys.Space)
        ' The second typing is added to the first field's text, giving "anna maria".
        TypeInto(game, win, 0, " maria")

        Assert.True(IsNothing(win.status) OrElse Not win.status.errorOccured)
        Assert.Equal(0, win.steppy)
        Assert.True(SubPartIndex(win, Function(p) TypeOf p Is InputTextClass3 AndAlso p.GetText() = "anna maria") > -1)
    End Sub
End Class
