Imports System.IO

''' <summary>
''' Login, registration and server-handshake window for PBEM++. The user first sees a credential
''' page (login or register), then a scrolling log while handleTimer walks the steppy state machine,
''' one server call per tick, ending at step 999 with CONTINUE or EXIT. Every redraw goes through
''' DoStuff, which discards and recreates all subparts, so a stored subpart id is only valid until
''' the next DoStuff.
''' </summary>
Public Class PbemInitializeWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Shared progress sink passed to every pbem3 task. Its logList feeds the communication panel,
    ''' and errorOccured/errorString drive both the red error text and the branching of the state
    ''' machine.
    ''' </summary>
    Public status As Pbem3StatusClass
    ''' <summary>
    ''' Subpart id of the enabled CONTINUE button, created only at step 999 without an error. A
    ''' value of 0 means the part is absent, as for every id field here.
    ''' </summary>
    Dim OkId As Integer
    ''' <summary>
    ''' Id of the waiting CONTINUE placeholder shown while communication is still running. The click
    ''' handler has no case for it.
    ''' </summary>
    Dim OkId2 As Integer
    Dim ExitId As Integer

    ''' <summary>
    ''' Ids of the login page parts. DoStuff zeroes all of them, and only drawing the login page
    ''' reassigns them, so a nonzero value means the login page is on screen.
    ''' </summary>
    Dim LoginButtonId As Integer
    Dim LoginButton2Id As Integer
    Dim UserNameInputId As Integer
    Dim PasswordInputId As Integer
    Dim SerialInputId As Integer
    Dim PasswordFlagId As Integer

    ''' <summary>
    ''' Register page part ids, with the same lifecycle as the login ids, so at most one of the two
    ''' groups is nonzero at a time.
    ''' </summary>
    Dim RegisterNameInputId As Integer = 0
    Dim RegisterPasswordInputId As Integer = 0
    Dim RegisterEmailInputId As Integer = 0
    Dim RegisterSerialInputId As Integer = 0
    Dim GoRegisterButtonId As Integer = 0
    Dim RegisterButtonId As Integer = 0
    Dim BackToLoginButtonId As Integer = 0

    ''' <summary>
    ''' Id of the log list on the communication panel.
    ''' </summary>
    Dim listId As Integer

    ''' <summary>
    ''' Current step of the handshake run by handleTimer. Step 0 waits on the user; 1, 11, 2, 3, 4,
    ''' 13, 15, 45 and 5 are login and checks; 51, 6, 7, 8 and 9 are the upload chain; 30 is
    ''' registration; 999 is the terminal step with CONTINUE or EXIT.
    ''' </summary>
    Public steppy As Integer = 0
    ''' <summary>
    ''' Subpart id of the credential input with keyboard focus. A value of -1, or an id not on the
    ''' current page, makes the draw routines fall back to the first input.
    ''' </summary>
    Dim selectedid As Integer = -1
    ''' <summary>
    ''' Set from the constructor. When True, a successful login continues into the upload chain at
    ''' step 5 instead of stopping at 999.
    ''' </summary>
    Dim uploadRequired As Boolean = False
    ''' <summary>
    ''' Chooses in DoStuff between a credential page and the server log panel. It starts False when
    ''' a valid token lets the window skip login.
    ''' </summary>
    Dim showCredentialPanel As Boolean = True

    ''' <summary>
    ''' Text of the three login inputs, kept outside the subparts so it survives the teardown in
    ''' every DoStuff.
    ''' </summary>
    Dim InputUserName As String = ""
    Dim InputPassword As String = ""
    Dim InputSerial As String = ""
    ''' <summary>
    ''' Masks both the password input and the serial input. It defaults to True whenever a saved
    ''' password was loaded.
    ''' </summary>
    Dim HideLoginPassword As Boolean = False

    Private Const PBEM_INIT_MODE_LOGIN As Integer = 0
    Private Const PBEM_INIT_MODE_REGISTER As Integer = 1
    Private Const PBEM_CREDENTIAL_MAX_TEXT_SIZE As Integer = 50
    ''' <summary>
    ''' Selects which credential page is drawn while showCredentialPanel is True.
    ''' </summary>
    Private PbemInitMode As Integer = PBEM_INIT_MODE_LOGIN

    ''' <summary>
    ''' Snapshot of the login text, used to prefill the register page.
    ''' </summary>
    Private UiLoginName As String = ""
    Private UiLoginPassword As String = ""
    Private UiSerial As String = ""
    ''' <summary>
    ''' Text of the four register inputs, kept across redraws like the login text.
    ''' </summary>
    Private UiRegisterName As String = ""
    Private UiRegisterPassword As String = ""
    Private UiRegisterEmail As String = ""
    Private UiRegisterSerial As String = ""
    ''' <summary>
    ''' Green note shown on the login page after a successful registration. It is cleared when the
    ''' user switches pages.
    ''' </summary>
    Private LoginInfoText As String = ""
    ''' <summary>
    ''' Ids of the unviewed private messages shown in the last popup. Step 15 sends them back to the
    ''' server.
    ''' </summary>
    Private PrivateMessageIdsToMarkViewed As List(Of Integer) = New List(Of Integer)

    ''' <summary>
    ''' Rebuilds game.EditObj from editobj.txt, reuses an existing pbem3 client or creates one, then
    ''' picks the start step. With a valid token and a positive user id, the credential page is
    ''' skipped and the machine starts at 11 (address already known) or 1. Otherwise it waits at 0
    ''' for input.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, Optional ByVal tuploadRequired As Boolean = False)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND1BRADATRO)
        game.EditObj = New EditClass(game.AppPath & "editobj.txt")
        uploadRequired = tuploadRequired

        If IsNothing(game.pbem3) Then
            game.pbem3 = New Pbem3Class(game)
        End If

        ' Saved values get the same newline strip and 50-character cap as typed text, so an edited
        ' settings file cannot overfill the inputs.
        InputUserName = LimitCredentialText(game.EditObj.PbemUserName)
        InputPassword = LimitCredentialText(game.EditObj.PbemPassword)
        InputSerial = LimitCredentialText(game.EditObj.PbemSerial)
        HideLoginPassword = (Not String.IsNullOrWhiteSpace(InputPassword))

        status = New Pbem3StatusClass()
        If game.pbem3.Has_ValidAuthToken() AndAlso game.pbem3.VAR_userId > 0 Then
            status.logList.Add("PBEM++ token still valid.")
            status.logList.Add("Logged in as: " & game.pbem3.VAR_username)
            status.logList.Add("Skipping credential entry.")
            showCredentialPanel = False
            If game.pbem3.VAR_GotDomain Then
                steppy = 11
            Else
                steppy = 1
            End If
        Else
            status.logList.Add("Enter PBEM++ credentials.")
            showCredentialPanel = True
            steppy = 0
        End If
        ' Builds the first screen. handleTimer does nothing further until steppy leaves 0.
        DoStuff()
    End Sub

    ''' <summary>
    ''' Resets only the error and finish flags, keeping logList so the panel history stays visible.
    ''' It also creates a status when none exists, so callers can use status right after.
    ''' </summary>
    Private Sub ClearPbemStatusError()
        If IsNothing(status) Then
            status = New Pbem3StatusClass()
        End If
        status.errorOccured = False
        status.errorString = ""
        status.finishOccured = False
    End Sub

    ''' <summary>
    ''' Login error codes for which step 3 switches to the register page, prefilled with what was
    ''' typed. Any other code returns to the login page.
    ''' </summary>
    Private Function ShouldOpenRegisterPageAfterLoginError(ByVal errorCode As Integer) As Boolean
        Select Case errorCode
            Case 6, 8, 10
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Function IsSerialRelatedLoginError(ByVal errorCode As Integer) As Boolean
        Select Case errorCode
            Case 2, 3, 4, 5, 11, 22
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Switches to register mode and copies the login snapshot into name, password and serial; the
    ''' email field keeps whatever it held. Callers fill the UiLogin fields first and call DoStuff
    ''' afterwards to show the page.
    ''' </summary>
    Private Sub OpenRegisterPageFromLogin()
        PbemInitMode = PBEM_INIT_MODE_REGISTER
        UiRegisterName = LimitCredentialText(UiLoginName)
        UiRegisterPassword = LimitCredentialText(UiLoginPassword)
        UiRegisterSerial = LimitCredentialText(UiSerial)
    End Sub

    ''' <summary>
    ''' Redraw entry point for every state change. It removes each known subpart and zeroes its id,
    ''' then repaints the background, the header and exactly one panel, chosen by
    ''' showCredentialPanel and PbemInitMode. Removal must come before the draw routines reassign
    ''' ids, or old parts would stay alongside the new ones.
    ''' </summary>
    Sub DoStuff()
        Dim g As Graphics

        Dim tSize As New SizeF

        If OkId > 0 Then
            Me.RemoveSubPart(OkId)
            OkId = 0
        End If
        If OkId2 > 0 Then
            Me.RemoveSubPart(OkId2)
            OkId2 = 0
        End If
        If ExitId > 0 Then
            Me.RemoveSubPart(ExitId)
            ExitId = 0
        End If
        If LoginButtonId > 0 Then
            Me.RemoveSubPart(LoginButtonId)
            LoginButtonId = 0
        End If
        If LoginButton2Id > 0 Then
            Me.RemoveSubPart(LoginButton2Id)
            LoginButton2Id = 0
        End If
        If UserNameInputId > 0 Then
            Me.RemoveSubPart(UserNameInputId)
            UserNameInputId = 0
        End If
        If PasswordInputId > 0 Then
            Me.RemoveSubPart(PasswordInputId)
            PasswordInputId = 0
        End If
        If SerialInputId > 0 Then
            Me.RemoveSubPart(SerialInputId)
            SerialInputId = 0
        End If
        If PasswordFlagId > 0 Then
            Me.RemoveSubPart(PasswordFlagId)
            PasswordFlagId = 0
        End If
        If listId > 0 Then
            Me.RemoveSubPart(listId)
            listId = 0
        End If
        If RegisterNameInputId > 0 Then
            Me.RemoveSubPart(RegisterNameInputId)
            RegisterNameInputId = 0
        End If
        If RegisterPasswordInputId > 0 Then
            Me.RemoveSubPart(RegisterPasswordInputId)
            RegisterPasswordInputId = 0
        End If
        If RegisterEmailInputId > 0 Then
            Me.RemoveSubPart(RegisterEmailInputId)
            RegisterEmailInputId = 0
        End If
        If RegisterSerialInputId > 0 Then
            Me.RemoveSubPart(RegisterSerialInputId)
            RegisterSerialInputId = 0
        End If
        If RegisterButtonId > 0 Then
            Me.RemoveSubPart(RegisterButtonId)
            RegisterButtonId = 0
        End If
        If BackToLoginButtonId > 0 Then
            Me.RemoveSubPart(BackToLoginButtonId)
            BackToLoginButtonId = 0
        End If
        If GoRegisterButtonId > 0 Then
            Me.RemoveSubPart(GoRegisterButtonId)
            GoRegisterButtonId = 0
        End If

        ' Tooltip regions are cleared as well. DrawLoginPage re-adds the error tooltip when it is
        ' needed.
        Call ClearMouse()
        Call NewBackGroundAndClearAll(1024, 768, game.BACKGROUND1BRADATRO)
        ' All static text is painted into OwnBitmap through this Graphics object, which is
        ' disposed at the end.
        g = Graphics.FromImage(OwnBitmap)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        g.TextContrast = 1

        DrawTextColouredBradatro(g, "PBEM++ LOGIN", Game.BradatroFont1, 55, 27, Color.White)
        DrawBlock(g, 40, 60, 925, 3, Game.BradatroCol4.R, Game.BradatroCol4.G, Game.BradatroCol4.B, game.BradatroCol4.A)

        If showCredentialPanel Then
            If PbemInitMode = PBEM_INIT_MODE_LOGIN Then
                DrawLoginPage(g)
            Else
                DrawRegisterPage(g)
            End If
        Else
            DrawServerCommunicationPanel(g)
        End If

        g.Dispose()
        g = Nothing
    End Sub

    ''' <summary>
    ''' Tells other code whether the password field has focus. It returns False whenever the login
    ''' page is not drawn, because the id is then 0.
    ''' </summary>
    Public Function IsPasswordInputSelected() As Boolean
        If PasswordInputId < 1 Then Return False
        Return selectedid = PasswordInputId
    End Function

    ''' <summary>
    ''' Paints the register form: four inputs at x 60, 75 pixels apart, plus REGISTER and BACK TO
    ''' LOGIN buttons. The buttons use the 50-character limit constant as their height, so changing
    ''' that constant also resizes them.
    ''' </summary>
    Private Sub DrawRegisterPage(ByVal g As Graphics)
        DrawTextColouredBradatro(g, "REGISTER NEW PBEM++ ACCOUNT", Game.BradatroFont1, 60, 110, Color.White)

        ' Stored text is re-clamped before it seeds the new input parts.
        UiRegisterName = LimitCredentialText(UiRegisterName)
        UiRegisterPassword = LimitCredentialText(UiRegisterPassword)
        UiRegisterEmail = LimitCredentialText(UiRegisterEmail)
        UiRegisterSerial = LimitCredentialText(UiRegisterSerial)

        DrawTextColouredBradatro(g, "Username", Game.BradatroFont4, 60, 175, Color.White)
        RegisterNameInputId = AddSubPart(New InputTextClass3(UiRegisterName, Game.BradatroFont4, 300, 36, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 1, True), 60, 200, 300, 36, 0)

        DrawTextColouredBradatro(g, "Password", Game.BradatroFont4, 60, 250, Color.White)
        RegisterPasswordInputId = AddSubPart(New InputTextClass3(UiRegisterPassword, Game.BradatroFont4, 300, 36, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 1, True), 60, 275, 300, 36, 0)

        DrawTextColouredBradatro(g, "Email", Game.BradatroFont4, 60, 325, Color.White)
        RegisterEmailInputId = AddSubPart(New InputTextClass3(UiRegisterEmail, Game.BradatroFont4, 300, 36, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 1, True), 60, 350, 300, 36, 0)

        DrawTextColouredBradatro(g, "Serial", Game.BradatroFont4, 60, 400, Color.White)
        RegisterSerialInputId = AddSubPart(New InputTextClass3(UiRegisterSerial, Game.BradatroFont4, 300, 36, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 1, True), 60, 425, 300, 36, 0)

        RegisterButtonId = AddSubPart(New TextButtonPartClass("REGISTER", 240, "Register this account.", Me.OwnBitmap, 60, 500, False, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 13, Game.BradatroFont3, True, True), 60, 500, 240, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 1)
        BackToLoginButtonId = AddSubPart(New TextButtonPartClass("BACK TO LOGIN", 240, "Return to login page.", Me.OwnBitmap, 320, 500, False, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 13, Game.BradatroFont3, True, True), 320, 500, 240, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 1)

        DrawTextColouredBradatro(g, "Password rules are checked by Slitherine's server.", Game.BradatroFont4, 60, 575, Color.White)

        ' Focus falls back to the name input when nothing valid is selected, for example right
        ' after a page switch that set selectedid to -1.
        If selectedid <= 0 OrElse Not IsCredentialInputIdVisible(selectedid) Then
            selectedid = RegisterNameInputId
            SubPartList(Me.SubpartNr(RegisterNameInputId)).Descript = "select"
        End If

        ' Failures from step 30 appear here, because that step keeps the status error and redraws
        ' this page.
        If Not IsNothing(status) AndAlso status.errorOccured Then
            DrawTextColouredConsoleMultiline(g, "ERROR: " & status.errorString, Game.BradatroFont4, 60, 600, Color.Red, 900, 100)
        End If
    End Sub

    ''' <summary>
    ''' Paints the login form. The x position is fixed at 285 (tWidth, xGap and yGap all hold it)
    ''' and tY walks down the page. With no message line, the username label sits at 170 and its
    ''' input at 195; password at 250/275; serial at 330/355; LOGIN and EXIT at 435; the register
    ''' hint at 510 and its button at 540. A message line moves everything down by 20.
    ''' </summary>
    Private Sub DrawLoginPage(ByVal g As Graphics)
        Dim tWidth As Integer
        Dim xGap As Integer
        Dim yGap As Integer
        Dim tX As Integer
        Dim tY As Integer
        Dim showError As Boolean
        Dim errorCodeLine As String
        Dim errorInfoLine As String
        Dim ColonPos As Integer

        tWidth = 285
        xGap = tWidth
        tY = 135

        tX = xGap
        yGap = xGap
        Dim TextHeight As Integer = 36
        Dim TextWidth As Integer = 450

        InputUserName = LimitCredentialText(InputUserName)
        InputPassword = LimitCredentialText(InputPassword)
        InputSerial = LimitCredentialText(InputSerial)

        DrawTextColouredBradatro(g, "PBEM++ account credentials", Game.BradatroFont2, tWidth, 95, Color.White)
        If uploadRequired Then
            DrawTextColouredBradatro(g, "Login is required before uploading your PBEM turn.", Game.BradatroFont4, tWidth, 122, Color.White)
        Else
            DrawTextColouredBradatro(g, "Login is required before entering the PBEM screen.", Game.BradatroFont4, tWidth, 122, Color.White)
        End If

        ' Splits errorString into a short red line and a tooltip detail. It splits only on a first
        ' colon beyond the 10th character. If the remainder holds another colon and "error #", the
        ' split moves to that second colon. For example, "Task_Login failed: error #5: Serial
        ' invalid" has colons at 18 and 28, giving the red line "Task_Login failed: error #5" and
        ' the tooltip "Serial invalid".
        If Not IsNothing(status) AndAlso status.errorOccured Then
            errorCodeLine = status.errorString
            errorInfoLine = ""
            If InStr(errorCodeLine, ":") > 10 Then
                ColonPos = InStr(status.errorString, ":")
                errorCodeLine = Left(status.errorString, ColonPos - 1)
                ' Mid from ColonPos + 2 skips the colon and the space after it.
                errorInfoLine = Mid(status.errorString, ColonPos + 2)
                If InStr(ColonPos + 1, status.errorString, ":") > 5 And InStr(ColonPos + 1, status.errorString, "error #") > 0 Then
                    ColonPos = InStr(ColonPos + 1, status.errorString, ":")
                    errorCodeLine = Left(status.errorString, ColonPos - 1)
                    errorInfoLine = Mid(status.errorString, ColonPos + 2)
                End If
            End If
            DrawTextColouredBradatro(g, "ERROR: " & errorCodeLine, Game.BradatroFont4, tWidth, 155, Color.Red)
            ' The tooltip region is added only when there is detail to show. It covers the area
            ' around the red line.
            If errorInfoLine.Length > 1 Then
                Call AddMouse(New Rectangle(tWidth - 5, 140, 400, 35), errorCodeLine, errorInfoLine)
            End If
            tY = 190
        ElseIf Not String.IsNullOrWhiteSpace(LoginInfoText) Then
            DrawTextColouredBradatro(g, LoginInfoText, Game.BradatroFont4, tWidth, 155, Color.LightGreen)
            tY = 190
        Else
            tY = 170
        End If

        'draw and add label and input for our username
        DrawTextColouredBradatro(g, "PBEM username", Game.BradatroFont4, tX, tY, Color.White)
        UserNameInputId = AddSubPart(New InputTextClass3(InputUserName, Game.BradatroFont4, TextWidth, TextHeight, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 1, True), yGap, tY + 25, TextWidth, TextHeight, 0)
        tY += 80

        'draw and add label and input for our password
        DrawTextColouredBradatro(g, "PBEM password", Game.BradatroFont4, tX, tY, Color.White)
        ' The trailing arguments pass HideLoginPassword so the password is drawn masked. The
        ' serial input below gets the same flag, which is why one button toggles both.
        PasswordInputId = AddSubPart(New InputTextClass3(InputPassword, Game.BradatroFont4, TextWidth, TextHeight, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 1, True, False, HideLoginPassword), yGap, tY + 25, TextWidth, TextHeight, 0)

        'add our ok/show button to the right of our password input field
        Dim tPasswordFlagText As String = "Hide"
        ' The caption names the action the click performs, not the current state.
        If HideLoginPassword Then
            tPasswordFlagText = "Show"
        End If
        ' Placed 8 pixels right of the password input, on the same row and at the same height.
        PasswordFlagId = AddSubPart(New TextButtonPartClass(tPasswordFlagText, 72, If(HideLoginPassword, "Password + serial hidden. Click to show.", "Password + serial visible. Click to hide."), Me.OwnBitmap, yGap + TextWidth + 8, tY + 25, False, False, TextHeight, 13, Game.BradatroFont4, True, True), yGap + TextWidth + 8, tY + 25, 72, TextHeight, 1)

        tY += 80

        'draw and add label and input for our serial number
        DrawTextColouredBradatro(g, "Serial number", Game.BradatroFont4, tX, tY, Color.White)
        SerialInputId = AddSubPart(New InputTextClass3(InputSerial, Game.BradatroFont4, TextWidth, TextHeight, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 1, True, False, HideLoginPassword), yGap, tY + 25, TextWidth, TextHeight, 0)
        tY += 105

        showError = False
        If String.IsNullOrWhiteSpace(InputUserName) Then
            showError = True
        End If
        If String.IsNullOrWhiteSpace(InputPassword) Then
            showError = True
        End If
        If String.IsNullOrWhiteSpace(InputSerial) Then
            showError = True
        End If

        'add our login button to page
        LoginButtonId = AddSubPart(New TextButtonPartClass("LOGIN", 180, "Login to PBEM++.", Me.OwnBitmap, tWidth, tY, False, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 13, Game.BradatroFont4, True, True), tWidth, tY, 180, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 1)

        'add our exit button to page
        ExitId = AddSubPart(New TextButtonPartClass("EXIT", 160, "Return to Main Menu Screen", Me.OwnBitmap, tWidth + 210, tY, False, True, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 13, Game.BradatroFont4, True, True), tWidth + 210, tY, 160, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 1)
        tY += 75

        DrawTextColouredBradatro(g, "If you don't have an account yet, register one.", Game.BradatroFont4, tWidth, tY, Color.White)
        ' Register entry button under the hint. Clicking it carries the typed login text over to
        ' the register page.
        GoRegisterButtonId = AddSubPart(New TextButtonPartClass("REGISTER NEW ACCOUNT", 300, "Create a new Slitherine/PBEM account.", Me.OwnBitmap, tWidth, tY + 30, False, False, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 13, Game.BradatroFont4, True, True), tWidth, tY + 30, 300, PBEM_CREDENTIAL_MAX_TEXT_SIZE, 1)

        ' Focus defaults to the username when nothing valid is selected.
        If selectedid <= 0 OrElse Not IsCredentialInputIdVisible(selectedid) Then
            selectedid = UserNameInputId
            SubPartList(Me.SubpartNr(UserNameInputId)).Descript = "select"
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds the log list from status on each redraw, so entries added by a step appear once
    ''' that step calls DoStuff. The list is 940 pixels wide (1020 minus twice StartX) and starts at
    ''' y 75.
    ''' </summary>
    Private Sub DrawServerCommunicationPanel(ByVal g As Graphics)
        Dim i As Integer
        Dim StartX As Integer = 40
        Dim StartY As Integer = 45
        Dim temp As New ListClass

        If Not IsNothing(status) Then
            ' Counter is the last index, so after the loop i equals Counter + 1 and the error line
            ' takes the next index. With three entries (Counter 2) the error goes to index 3. With
            ' an empty log the loop is skipped and the error uses 0.
            For i = 0 To status.logList.Counter
                temp.add(status.logList.Id(i), i)
            Next
            If status.errorOccured Then
                temp.add("ERROR: " & status.errorString, i)
            End If
        End If

        listId = AddSubPart(New ListSubPartClass(temp, 22, 1020 - (StartX * 2), , game, False, "", False, True, 0, False, 50, False, OwnBitmap, StartX, StartY + 30, True, game.BradatroFont4, 24), StartX, StartY + 30, 1020 - (StartX * 2), 552, 0)

        ' Only the terminal step offers a working button: EXIT when the run ended in error,
        ' CONTINUE otherwise. Every other step shows the waiting placeholder.
        If steppy = 999 Then
            If status.errorOccured Then
                ExitId = AddSubPart(New TextButtonPartClass("EXIT", 160, "Return to Main Menu Screen", Me.OwnBitmap, 420, 700, False, True, 50, 13, game.BradatroFont4, True, True), 420, 700, 160, 50, 1)
            Else
                OkId = AddSubPart(New TextButtonPartClass("CONTINUE", 160, "Go to the PBEM++ Screen", Me.OwnBitmap, 420, 700, False, False, 50, 13, game.BradatroFont4, True, True), 420, 700, 160, 50, 1)
            End If
        Else
            OkId2 = AddSubPart(New TextButtonPartClass("CONTINUE", 160, "Waiting on Server Communications", Me.OwnBitmap, 420, 700, True, False, 50, 13, game.BradatroFont4, True, True), 420, 700, 160, 50, 0)
        End If
    End Sub

    ''' <summary>
    ''' Reads text from the login inputs only. Register inputs are left untouched.
    ''' </summary>
    Private Sub UpdateCredentialTextFromInputs()
        If UserNameInputId > 0 Then InputUserName = LimitCredentialText(SubPartList(SubpartNr(UserNameInputId)).GetText)
        If PasswordInputId > 0 Then InputPassword = LimitCredentialText(SubPartList(SubpartNr(PasswordInputId)).GetText)
        If SerialInputId > 0 Then InputSerial = LimitCredentialText(SubPartList(SubpartNr(SerialInputId)).GetText)
    End Sub


    ''' <summary>
    ''' Normalizer for all credential text. Null becomes "", CR/LF pairs and lone CR or LF
    ''' characters are removed, then the result is cut to 50 characters. For example, "user" &amp;
    ''' vbCrLf &amp; "name" becomes "username", and a 60-character value keeps its first 50.
    ''' </summary>
    Private Function LimitCredentialText(ByVal raw As String) As String
        Dim tempText As String
        If IsNothing(raw) Then Return ""
        tempText = raw
        tempText = tempText.Replace(Chr(13) & Chr(10), "")
        tempText = tempText.Replace(Chr(13), "")
        tempText = tempText.Replace(Chr(10), "")
        If tempText.Length > PBEM_CREDENTIAL_MAX_TEXT_SIZE Then
            tempText = Left(tempText, PBEM_CREDENTIAL_MAX_TEXT_SIZE)
        End If
        Return tempText
    End Function

    ''' <summary>
    ''' Copies the text of every input present on screen into its backing field. Ids of the hidden
    ''' page are 0, so those fields keep their last values. It is called before anything that
    ''' redraws or reads the fields, so typed text is not lost.
    ''' </summary>
    Private Sub UpdateAllCredentialTextFromInputs()
        If UserNameInputId > 0 Then InputUserName = LimitCredentialText(SubPartList(SubpartNr(UserNameInputId)).GetText)
        If PasswordInputId > 0 Then InputPassword = LimitCredentialText(SubPartList(SubpartNr(PasswordInputId)).GetText)
        If SerialInputId > 0 Then InputSerial = LimitCredentialText(SubPartList(SubpartNr(SerialInputId)).GetText)

        If RegisterNameInputId > 0 Then UiRegisterName = LimitCredentialText(SubPartList(SubpartNr(RegisterNameInputId)).GetText)
        If RegisterPasswordInputId > 0 Then UiRegisterPassword = LimitCredentialText(SubPartList(SubpartNr(RegisterPasswordInputId)).GetText)
        If RegisterEmailInputId > 0 Then UiRegisterEmail = LimitCredentialText(SubPartList(SubpartNr(RegisterEmailInputId)).GetText)
        If RegisterSerialInputId > 0 Then UiRegisterSerial = LimitCredentialText(SubPartList(SubpartNr(RegisterSerialInputId)).GetText)
    End Sub

    ''' <summary>
    ''' True only for an id that matches one of the seven credential inputs. DoStuff zeroes the ids
    ''' of parts not drawn and 0 is rejected here, so this effectively tests whether the id is on
    ''' the current page.
    ''' </summary>
    Private Function IsCredentialInputIdVisible(ByVal inputId As Integer) As Boolean
        If inputId <= 0 Then Return False
        If inputId = UserNameInputId Then Return True
        If inputId = PasswordInputId Then Return True
        If inputId = SerialInputId Then Return True
        If inputId = RegisterNameInputId Then Return True
        If inputId = RegisterPasswordInputId Then Return True
        If inputId = RegisterEmailInputId Then Return True
        If inputId = RegisterSerialInputId Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Tab order for the page on screen, empty while the log panel shows. Entries can be 0 if the
    ''' page has not been drawn yet; callers skip them.
    ''' </summary>
    Private Function GetVisibleCredentialInputIds() As Integer()
        If showCredentialPanel = False Then Return New Integer() {}
        If PbemInitMode = PBEM_INIT_MODE_LOGIN Then
            Return {UserNameInputId, PasswordInputId, SerialInputId}
        End If
        Return {RegisterNameInputId, RegisterPasswordInputId, RegisterEmailInputId, RegisterSerialInputId}
    End Function

    ''' <summary>
    ''' Removes the "select" marker from every drawn input and raises its SubPartFlag, so only one
    ''' field shows focus after the next selection.
    ''' </summary>
    Private Sub ClearCredentialInputSelection()
        If UserNameInputId > 0 Then
            SubPartList(SubpartNr(UserNameInputId)).Descript = ""
            SubPartFlag(SubpartNr(UserNameInputId)) = True
        End If
        If PasswordInputId > 0 Then
            SubPartList(SubpartNr(PasswordInputId)).Descript = ""
            SubPartFlag(SubpartNr(PasswordInputId)) = True
        End If
        If SerialInputId > 0 Then
            SubPartList(SubpartNr(SerialInputId)).Descript = ""
            SubPartFlag(SubpartNr(SerialInputId)) = True
        End If
        If RegisterNameInputId > 0 Then
            SubPartList(SubpartNr(RegisterNameInputId)).Descript = ""
            SubPartFlag(SubpartNr(RegisterNameInputId)) = True
        End If
        If RegisterPasswordInputId > 0 Then
            SubPartList(SubpartNr(RegisterPasswordInputId)).Descript = ""
            SubPartFlag(SubpartNr(RegisterPasswordInputId)) = True
        End If
        If RegisterEmailInputId > 0 Then
            SubPartList(SubpartNr(RegisterEmailInputId)).Descript = ""
            SubPartFlag(SubpartNr(RegisterEmailInputId)) = True
        End If
        If RegisterSerialInputId > 0 Then
            SubPartList(SubpartNr(RegisterSerialInputId)).Descript = ""
            SubPartFlag(SubpartNr(RegisterSerialInputId)) = True
        End If
    End Sub

    ''' <summary>
    ''' Moves focus. It saves all typed text first, clears the old markers, then marks the target.
    ''' For ids not on the current page it returns False and changes nothing.
    ''' </summary>
    Private Function SelectCredentialInputBox(ByVal inputId As Integer) As Boolean
        If inputId <= 0 Then Return False
        If Not IsCredentialInputIdVisible(inputId) Then Return False
        UpdateAllCredentialTextFromInputs()
        ClearCredentialInputSelection()
        selectedid = inputId
        SubPartList(SubpartNr(inputId)).Descript = "select"
        SubPartFlag(SubpartNr(inputId)) = True
        Return True
    End Function

    ''' <summary>
    ''' Tab handling: finds the focused input in the page order and moves to the next nonzero id,
    ''' wrapping around. On the login page with the password focused, position 1 gives (1+1) Mod 3 =
    ''' 2, the serial; from the serial, (2+1) Mod 3 = 0, the username. If focus is not in the list,
    ''' the first nonzero entry is chosen.
    ''' </summary>
    Private Function FocusNextCredentialInputBox() As Boolean
        Dim visibleIds() As Integer
        Dim idx As Integer
        Dim currentPos As Integer
        Dim firstVisiblePos As Integer
        Dim scanPos As Integer

        visibleIds = GetVisibleCredentialInputIds()
        If IsNothing(visibleIds) Then Return False
        If visibleIds.Length <= 0 Then Return False

        UpdateAllCredentialTextFromInputs()

        currentPos = -1
        firstVisiblePos = -1
        For idx = 0 To visibleIds.Length - 1
            If visibleIds(idx) > 0 Then
                If firstVisiblePos = -1 Then firstVisiblePos = idx
                If visibleIds(idx) = selectedid Then currentPos = idx
            End If
        Next
        If firstVisiblePos = -1 Then Return False

        If currentPos = -1 Then
            Return SelectCredentialInputBox(visibleIds(firstVisiblePos))
        End If

        ' The loop runs to the array length, so the scan can land back on the current entry when
        ' it is the only nonzero one.
        For idx = 1 To visibleIds.Length
            scanPos = (currentPos + idx) Mod visibleIds.Length
            If visibleIds(scanPos) > 0 Then
                Return SelectCredentialInputBox(visibleIds(scanPos))
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns "" when there is no valid selection or reading the part throws.
    ''' </summary>
    Private Function GetSelectedCredentialInputText() As String
        If Not IsCredentialInputIdVisible(selectedid) Then Return ""
        Try
            Return LimitCredentialText(SubPartList(SubpartNr(selectedid)).GetText)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Calls the input's own EnforceLimits. It silently skips ids not on the page, parts that are
    ''' not InputTextClass3, and exceptions.
    ''' </summary>
    Private Sub EnforceInputLimitsById(ByVal inputId As Integer)
        Dim tInput As InputTextClass3
        If Not IsCredentialInputIdVisible(inputId) Then Return
        Try
            tInput = TryCast(SubPartList(SubpartNr(inputId)), InputTextClass3)
            If Not IsNothing(tInput) Then
                tInput.EnforceLimits()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Ctrl+C support. It returns False when nothing is focused or the clipboard call throws, so
    ''' the key falls through to the later handlers.
    ''' </summary>
    Private Function CopySelectedCredentialInputToClipboard() As Boolean
        If Not IsCredentialInputIdVisible(selectedid) Then Return False
        Try
            Dim tempText As String = GetSelectedCredentialInputText()
            If IsNothing(tempText) Then tempText = ""
            Clipboard.SetText(tempText)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ctrl+V support: replaces the focused field's text with the normalized clipboard text. It
    ''' returns False without changes when the clipboard has no text, the text is empty after
    ''' normalizing, or the part is not InputTextClass3.
    ''' </summary>
    Private Function PasteClipboardToSelectedCredentialInput() As Boolean
        Dim tempText As String
        Dim currentText As String
        Dim availableSize As Integer

        If Not IsCredentialInputIdVisible(selectedid) Then Return False
        Try
            If Not Clipboard.ContainsText Then Return False
            tempText = Clipboard.GetText(TextDataFormat.Text)
            tempText = LimitCredentialText(tempText)
            If tempText.Length <= 0 Then Return False
            Try
                Dim tempInput As InputTextClass3 = TryCast(SubPartList(SubpartNr(selectedid)), InputTextClass3)
                If IsNothing(tempInput) Then Return False
                ' Clearing OwnText first makes the paste replace the field rather than add to it.
                tempInput.OwnText = ""
            Catch
                Return False
            End Try

            currentText = GetSelectedCredentialInputText()
            ' Space left under the 50-character cap, measured after the clear. When none is left,
            ' the field is only re-clamped and the paste is dropped.
            availableSize = PBEM_CREDENTIAL_MAX_TEXT_SIZE - currentText.Length
            If availableSize <= 0 Then
                EnforceInputLimitsById(selectedid)
                UpdateAllCredentialTextFromInputs()
                Return True
            End If

            ' For example, with 10 characters of space and a 30-character paste, only the first 10
            ' are kept.
            If tempText.Length > availableSize Then
                tempText = Left(tempText, availableSize)
            End If

            ' The text goes to the part through Refresh, like typed text; limits are then
            ' re-applied and the backing fields resynced.
            SubPartList(SubpartNr(selectedid)).Refresh(tempText)
            EnforceInputLimitsById(selectedid)
            SubPartFlag(SubpartNr(selectedid)) = True
            UpdateAllCredentialTextFromInputs()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Feeds the keyboard buffer game.EditObj.TextInputString into the focused input, normalized
    ''' like all credential text. It returns True only when something was applied; the caller clears
    ''' the buffer either way.
    ''' </summary>
    Private Function HandleTypedTextForSelectedCredentialInput(ByRef obj As WindowReturnClass) As Boolean
        Dim tempText As String

        If showCredentialPanel = False Then Return False
        If Not IsCredentialInputIdVisible(selectedid) Then Return False
        If IsNothing(game.EditObj.TextInputString) Then Return False
        If game.EditObj.TextInputString.Length <= 0 Then Return False

        tempText = LimitCredentialText(game.EditObj.TextInputString)
        If tempText.Length <= 0 Then Return False

        SubPartList(SubpartNr(selectedid)).Refresh(tempText)
        EnforceInputLimitsById(selectedid)
        SubPartFlag(SubpartNr(selectedid)) = True
        UpdateAllCredentialTextFromInputs()
        obj.SetFlag(True)
        Return True
    End Function

    ''' <summary>
    ''' Picks the instance to upload: the loaded game's PbemGameID wins, then the last instance the
    ''' client downloaded. A result of 0 means none, which step 6 reports as an error.
    ''' </summary>
    Private Function GetUploadInstanceID() As Integer
        If Not IsNothing(game.Data) AndAlso game.Data.PbemGameID > 0 Then
            Return game.Data.PbemGameID
        End If
        If Not IsNothing(game.pbem3) AndAlso game.pbem3.VAR_LastDownloadedInstanceID > 0 Then
            Return game.pbem3.VAR_LastDownloadedInstanceID
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The upload file is expected at savedgames\pbem3_upload_&lt;id&gt;.dc5 under AppPath; id 1234
    ''' gives pbem3_upload_1234.dc5. It returns "" when the id is not positive or the file does not
    ''' exist.
    ''' </summary>
    Private Function GetUploadFilePath(ByVal instanceId As Integer) As String
        If instanceId > 0 Then
            Dim tFile As String = game.AppPath & "savedgames\pbem3_upload_" & instanceId.ToString & ".dc5"
            If File.Exists(tFile) Then Return tFile
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Replaces the in-memory game with a new 25 by 25 DataClass and rebuilds EditObj from
    ''' editobj.txt, so values held only in the old EditObj object are gone. Exceptions propagate to
    ''' step 8, which records them.
    ''' </summary>
    Private Sub ClearGameDataAfterPbemUpload()
        game.Data = New DataClass(25, 25, False)
        game.EditObj = New EditClass(game.AppPath & "editobj.txt")
    End Sub

    ''' <summary>
    ''' Target of the delegate set in ShowPbemServerMessages, used to redraw the window after the
    ''' message popup.
    ''' </summary>
    Public Sub PopUpRefresh()
        DoStuff()
    End Sub

    ''' <summary>
    ''' Drives the window: typed text first while a credential page is up, then one state step per
    ''' call. Each step that does work calls DoStuff, so the log shows progress before the next
    ''' call, and returns a flagged obj. Every step block returns, so a step assigned inside one
    ''' block runs on the next tick.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim obj As New WindowReturnClass

        If showCredentialPanel Then
            ' When text was applied, the buffer is cleared and the tick ends without advancing the
            ' state.
            If HandleTypedTextForSelectedCredentialInput(obj) Then
                game.EditObj.TextInputString = ""
                Return obj
            End If

            ' The buffer is cleared even when unused, so keystrokes do not pile up while no field
            ' has focus.
            game.EditObj.TextInputString = ""
            UpdateAllCredentialTextFromInputs()
            If obj.Flag Then Return obj
        End If

        ' Step 0 waits for the user; the login and register clicks move the machine on.
        If steppy = 0 Then Return obj

        ' Step 30, set by the REGISTER click. It obtains the server address first if it is still
        ' unknown, then registers. Either outcome returns to step 0 on a credential page.
        If steppy = 30 Then
            ClearPbemStatusError()
            UpdateAllCredentialTextFromInputs()

            If Not game.pbem3.VAR_GotDomain Then
                status.logList.Add("Getting PBEM++ server address before registration.")
                game.pbem3.Task_Check_FQDN(status)
                ' A failed address lookup shows its error on the register page so the user can
                ' retry.
                If status.errorOccured Then
                    showCredentialPanel = True
                    PbemInitMode = PBEM_INIT_MODE_REGISTER
                    steppy = 0
                    DoStuff()
                    obj.SetFlag(True)
                    Return obj
                End If
            End If

            game.pbem3.Task_RegisterUser(status, UiRegisterName, UiRegisterPassword, UiRegisterEmail, UiRegisterSerial)
            If Not status.errorOccured Then
                ' On success, the registered values become the login values and are saved to
                ' editobj.txt, so the login page opens filled in. Name and serial are trimmed for
                ' the client; the password is passed as typed.
                InputUserName = UiRegisterName
                InputPassword = UiRegisterPassword
                InputSerial = UiRegisterSerial
                UiLoginName = UiRegisterName
                UiLoginPassword = UiRegisterPassword
                UiSerial = UiRegisterSerial
                game.pbem3.VAR_LoginName = InputUserName.Trim
                game.pbem3.VAR_LoginPassword = InputPassword
                game.pbem3.VAR_SerialCode = InputSerial.Trim
                game.EditObj.PbemUserName = InputUserName
                game.EditObj.PbemPassword = InputPassword
                game.EditObj.PbemSerial = InputSerial
                game.EditObj.Save(game.AppPath & "editobj.txt")
                PbemInitMode = PBEM_INIT_MODE_LOGIN
                showCredentialPanel = True
                LoginInfoText = "Registration successful. You can now log in."
                status.logList.Add("Registration succeeded. You can now log in.")
                steppy = 0
            Else
                ' Registration failed — stay on register page
                showCredentialPanel = True
                PbemInitMode = PBEM_INIT_MODE_REGISTER
                steppy = 0
            End If
            DoStuff()
            obj.SetFlag(True)
            Return obj
        End If

        ' Step 9: upload and cleanup are done, so the run ends at 999 with CONTINUE.
        If steppy = 9 Then
            status.logList.Add("PBEM3 upload completed. Game data cleared.")
            steppy = 999
            DoStuff()
            obj.SetFlag(True)
            Return obj
        End If

        ' Step 8 clears game data after a finished upload. A failure becomes a status error, so
        ' the run ends at 999 with EXIT instead of the exception leaving the timer.
        If steppy = 8 Then
            Try
                ClearGameDataAfterPbemUpload()
                steppy = 9
            Catch ex As Exception
                status.errorOccured = True
                status.errorString = "Upload succeeded, but clearing game data failed: " & ex.Message
                steppy = 999
            End Try
            DoStuff()
            obj.SetFlag(True)
            Return obj
        End If

        ' Step 7 uploads one chunk per tick and logs progress until the client reports completion,
        ' then moves to 8. Any error goes to 999.
        If steppy = 7 Then
            If IsNothing(status) Then
                status = New Pbem3StatusClass
            End If
            game.pbem3.Task_UploadNextInstanceFileIgougoChunk(status)
            If status.errorOccured Then
                steppy = 999
            ElseIf game.pbem3.VAR_ChunkUploadComplete Then
                status.logList.Add("All PBEM3 upload chunks completed.")
                steppy = 8
            Else
                status.logList.Add("Chunk upload progress: " & game.pbem3.VAR_ChunkUploadNextChunkNum.ToString & " / " & game.pbem3.VAR_ChunkUploadChunksTotal.ToString)
                steppy = 7
            End If
            DoStuff()
            obj.SetFlag(True)
            Return obj
        End If

        ' Step 6 works out the instance and the file, then starts the upload. A missing instance
        ' or file ends at 999 with a message naming what was missing.
        If steppy = 6 Then
            If IsNothing(status) Then
                status = New Pbem3StatusClass
            End If

            Dim tInstanceID As Integer = GetUploadInstanceID()
            If tInstanceID <= 0 Then
                status.errorOccured = True
                status.errorString = "Cannot upload PBEM3 turn: no valid InstanceID found in game.Data.PbemGameID or pbem3.VAR_LastDownloadedInstanceID."
                steppy = 999
                DoStuff()
                obj.SetFlag(True)
                Return obj
            End If

            Dim tFilePath As String = GetUploadFilePath(tInstanceID)
            If String.IsNullOrWhiteSpace(tFilePath) Then
                status.errorOccured = True
                status.errorString = "Cannot upload PBEM3 turn: could not find the local PBEM3 save file for InstanceID " & tInstanceID.ToString & "."
                steppy = 999
                DoStuff()
                obj.SetFlag(True)
                Return obj
            End If

            status.logList.Add("Uploading PBEM3 turn for InstanceID " & tInstanceID.ToString & ".")
            status.logList.Add("Upload file: " & tFilePath)

            ' Determine the win/draw/resignation state so the server does not
            ' treat every upload as a normal in-progress game.
            Dim tGameFinished As Boolean = False
            Dim tGameFinishedType As Pbem3GameEndType = Pbem3GameEndType.None
            Dim tVictorRegimeNr As Integer = 0
            Dim tActiveRegimes As Integer
            Dim tResignedRegimes As Integer

            ' A draw takes precedence. Otherwise a winner index above -1 means the game ended.
            ' Human regimes count as active when awake and not surrendered, and as resigned when
            ' surrendered. Three humans with two surrendered give active 1 and resigned 2, so
            ' Resignation; two still active give Victory. With zero active, the game is reported
            ' as not finished.
            If game.Data.PbemDrawGame > 0 Then
                tGameFinished = True
                tGameFinishedType = Pbem3GameEndType.Draw
            ElseIf game.Data.Winner > -1 Then
                tActiveRegimes = 0
                ' The victor is sent as the winning regime's PbemPlayerID, not its regime index.
                tVictorRegimeNr = game.Data.RegimeObj(game.Data.Winner).PbemPlayerID
                For tempreg As Integer = 0 To game.Data.RegimeCounter
                    If game.Data.RegimeObj(tempreg).AI = False And game.Data.RegimeObj(tempreg).Sleep = False And game.Data.RegimeObj(tempreg).surrenderedInRound < 1 Then
                        tActiveRegimes += 1
                    ElseIf game.Data.RegimeObj(tempreg).AI = False And game.Data.RegimeObj(tempreg).surrenderedInRound > 0 Then
                        tResignedRegimes += 1
                    End If
                Next
                If tActiveRegimes > 0 Then
                    tGameFinished = True
                    If tActiveRegimes = 1 And tResignedRegimes > 0 Then
                        tGameFinishedType = Pbem3GameEndType.Resignation
                    Else
                        tGameFinishedType = Pbem3GameEndType.Victory
                    End If
                End If
            End If

            Dim tVictoryLastround As Integer = 0
            Dim tCurrRound As Integer = 0
            Dim tCurrTurn As Integer = 0
            Dim tPbemBaseScenarioNr As Integer = 0
            Dim tLibVarTempNr As Integer

            ' VictoryLastRound is read only under this rule and product combination. FindLibVar
            ' returns -1 when the variable is absent, which leaves 0.
            If game.Data.RuleVar(717) > 0 And game.Data.Product = 6 And game.Data.SubProduct >= 1 Then
                tLibVarTempNr = game.Data.FindLibVar("VictoryLastRound", "VR Basic Lib")
                If tLibVarTempNr > -1 Then tVictoryLastround = game.Data.LibVarObj(tLibVarTempNr).value
            End If

            tCurrRound = game.Data.Round
            tCurrTurn = game.Data.Turn

            tPbemBaseScenarioNr = game.Data.PbemBaseScenarioNr

            game.pbem3.Task_UploadInstanceFileIgougo(status, tInstanceID, tFilePath, "", tGameFinished, tGameFinishedType, tVictorRegimeNr, tCurrRound, tCurrTurn, tVictoryLastround, tPbemBaseScenarioNr)

            ' The client chooses between a straight and a chunked upload. VAR_ChunkUploadActive
            ' selects step 7; otherwise the upload is already complete and step 8 follows.
            If status.errorOccured Then
                steppy = 999
            ElseIf game.pbem3.VAR_ChunkUploadActive Then
                status.logList.Add("PBEM3 chunk upload started: " & game.pbem3.VAR_ChunkUploadChunksTotal.ToString & " chunks.")
                steppy = 7
            Else
                status.logList.Add("PBEM3 straight upload completed.")
                steppy = 8
            End If
            DoStuff()
            obj.SetFlag(True)
            Return obj
        End If

        ' Step 51 refreshes the instance list before the upload. A failure ends the run.
        If steppy = 51 Then
            If IsNothing(status) Then
                status = New Pbem3StatusClass
            End If
            status.logList.Add("Refreshing PBEM3 running games before upload.")
            game.pbem3.Task_ListInstances(status)
            If status.errorOccured Then
                steppy = 999
            Else
                steppy = 6
            End If
            DoStuff()
            obj.SetFlag(True)
            Return obj
        End If

        ' Step 5: all checks have passed, so the path branches on uploadRequired.
        If steppy = 5 Then
            If uploadRequired Then
                status.logList.Add("Login/token OK. Upload is required.")
                steppy = 51
            Else
                status.logList.Add("We are good! Ready to continue.")
                steppy = 999
            End If
            DoStuff()
            obj.SetFlag(True)
            Return obj
        End If

        ' Step 45 compares this build's version with the server minimum. The current value is
        ' fixed at 100, shown as 1.00: a minimum of 0.95 passes, while 1.05 ends at 999 with an
        ' update message. Both values use invariant culture, so the log reads "1.00" in any
        ' locale.
        If steppy = 45 Then
            If IsNothing(status) Then
                status = New Pbem3StatusClass
            End If
            ClearPbemStatusError()
            game.pbem3.Task_GetMinimumGameVersion(status)
            If status.errorOccured Then
                steppy = 999
            Else
                Dim tCurrentVersionText As String
                Dim tMinimumVersionText As String
                Dim tCurrentVersionDecimal As Decimal
                Dim tMinimumVersionDecimal As Decimal
                Dim tCurrentVersionValue As Integer = 100

                tCurrentVersionDecimal = CDec(tCurrentVersionValue) / 100D
                tMinimumVersionDecimal = game.pbem3.VAR_MinimumGameVersion
                tCurrentVersionText = tCurrentVersionDecimal.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture)
                tMinimumVersionText = tMinimumVersionDecimal.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture)

                status.logList.Add("Current game version: " & tCurrentVersionText)
                status.logList.Add("Minimum PBEM++ version: " & tMinimumVersionText)

                If tCurrentVersionDecimal >= tMinimumVersionDecimal Then
                    status.logList.Add("Game version accepted by PBEM++.")
                    steppy = 5
                Else
                    status.errorOccured = True
                    status.errorString = "Your game version is too old for PBEM++. Current version: " & tCurrentVersionText & ". Minimum required version: " & tMinimumVersionText & ". Please update the game."
                    status.logList.Add("Game version rejected.")
                    steppy = 999
                End If
            End If
            DoStuff()
            obj.SetFlag(True)
            Return obj
        End If

        ' Step 15 is reached after the private message popup and reports the shown message ids as
        ' viewed. A failure is only logged and cleared, so it never stops the login.
        If steppy = 15 Then
            If PrivateMessageIdsToMarkViewed.Count > 0 Then
                ClearPbemStatusError()
                game.pbem3.Task_SetServerMessagesViewed(status, PrivateMessageIdsToMarkViewed)
                If status.errorOccured Then
                    status.logList.Add("Could not mark PBEM++ messages viewed: " & status.errorString)
                    ClearPbemStatusError()
                End If
            End If
            ' The list is cleared either way, so the ids are sent at most once.
            PrivateMessageIdsToMarkViewed.Clear()
            steppy = 45
            DoStuff()
            obj.SetFlag(True)
            Return obj
        End If

        ' Step 13 fetches private messages; failures are logged and cleared rather than ending the
        ' run. steppy is set to 15 before the popup, so the next tick marks the messages viewed.
        ' When there is nothing to show, step 15 is skipped and 45 follows.
        If steppy = 13 Then
            If IsNothing(status) Then
                status = New Pbem3StatusClass
            End If
            ClearPbemStatusError()
            game.pbem3.Task_ListPrivateServerMessages(status)
            If status.errorOccured Then
                status.logList.Add("Could not retrieve private PBEM++ messages: " & status.errorString)
                ClearPbemStatusError()
            End If
            steppy = 15
            ' When a popup is queued, the tick returns without DoStuff.
            If ShowPbemServerMessages(obj, game.pbem3.VAR_PrivateServerMessages, True) Then
                Return obj
            End If
            steppy = 45
            DoStuff()
            obj.SetFlag(True)
            Return obj
        End If

        ' Step 4: login is confirmed, so private messages come next.
        If steppy = 4 Then
            status.logList.Add("PBEM3 login/token confirmed.")
            steppy = 13
            DoStuff()
            obj.SetFlag(True)
            Return obj
        End If

        ' Step 3 logs in with the credentials already set on pbem3. A failure returns to a
        ' credential page at step 0 with the error still set, so it is displayed there. Codes
        ' chosen by ShouldOpenRegisterPageAfterLoginError open the register page, prefilled with
        ' the login text.
        If steppy = 3 Then
            If IsNothing(status) Then
                status = New Pbem3StatusClass
            End If
            game.pbem3.Task_Login(status)
            If Not status.errorOccured Then
                steppy = 4
            Else
                showCredentialPanel = True
                If ShouldOpenRegisterPageAfterLoginError(game.pbem3.VAR_LastPBEMErrorCode) Then
                    UiLoginName = InputUserName
                    UiLoginPassword = InputPassword
                    UiSerial = InputSerial
                    OpenRegisterPageFromLogin()
                    status.logList.Add("Login failed. Opening registration page.")
                Else
                    PbemInitMode = PBEM_INIT_MODE_LOGIN
                End If
                steppy = 0
            End If
            DoStuff()
            obj.SetFlag(True)
            Return obj
        End If

        ' Step 11 fetches public messages once the server address is known. Errors are logged and
        ' ignored, and the next step is 2 whether or not a popup is shown.
        If steppy = 11 Then
            If IsNothing(status) Then
                status = New Pbem3StatusClass
            End If
            ClearPbemStatusError()
            game.pbem3.Task_ListPublicServerMessages(status)
            If status.errorOccured Then
                status.logList.Add("Could not retrieve public PBEM++ messages: " & status.errorString)
                ClearPbemStatusError()
            End If
            steppy = 2
            If ShowPbemServerMessages(obj, game.pbem3.VAR_PublicServerMessages, False) Then
                Return obj
            End If
            DoStuff()
            obj.SetFlag(True)
            Return obj
        End If

        ' Step 2 writes a log line only, then moves to the login at 3.
        If steppy = 2 Then
            status.logList.Add("Okay.. lets continue...")
            steppy = 3
            DoStuff()
            obj.SetFlag(True)
            Return obj
        End If

        ' With the address already known, step 1 is skipped. The step 2 block has already been
        ' passed, so the login starts on the next tick. This shortcut also skips the public
        ' messages of step 11.
        If steppy = 1 And game.pbem3.VAR_GotDomain Then
            steppy = 2
        End If

        ' Step 1 resolves the server address. Success continues with public messages; failure ends
        ' at 999.
        If steppy = 1 Then
            If IsNothing(status) Then
                status = New Pbem3StatusClass
            End If
            game.pbem3.Task_Check_FQDN(status)
            If Not status.errorOccured Then
                steppy = 11
            Else
                steppy = 999
            End If
            DoStuff()
            obj.SetFlag(True)
            Return obj
        End If

        Return obj
    End Function

    ''' <summary>
    ''' Keyboard handling. While a credential page is up, Tab, Ctrl+C and Ctrl+V are handled first.
    ''' Escape, Return and Space are then turned into clicks on the matching button, one pixel
    ''' inside its corner, because the click hit test uses strict comparisons.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim obj As New WindowReturnClass
        Dim tempInt As Integer
        ' The low 16 bits hold the key code; modifier bits above them are checked separately.
        Dim myKeyCode As Keys = CType(nr And &HFFFF, Keys)
        Dim HasCtrl As Boolean = False

        Try
            ' Ctrl counts when either the live modifier state or the Keys.Control bit (&H20000) in
            ' nr is set. Any exception leaves it False.
            If ((Control.ModifierKeys And Keys.Control) = Keys.Control) Then HasCtrl = True
            If (nr And &H20000) = &H20000 Then HasCtrl = True
        Catch
            HasCtrl = False
        End Try

        If showCredentialPanel Then
            ' If no focus move happens, the key falls through to the handlers below.
            If myKeyCode = Keys.Tab AndAlso FocusNextCredentialInputBox() Then
                game.EditObj.TextInputString = ""
                obj.SetFlag(True)
                Return obj
            End If

            If HasCtrl AndAlso myKeyCode = Keys.C AndAlso CopySelectedCredentialInputToClipboard() Then
                game.EditObj.TextInputString = ""
                obj.SetFlag(True)
                Return obj
            End If

            If HasCtrl AndAlso myKeyCode = Keys.V AndAlso PasteClipboardToSelectedCredentialInput() Then
                game.EditObj.TextInputString = ""
                obj.SetFlag(True)
                Return obj
            End If
        End If

        ' Escape acts as EXIT whenever that button exists, which is on the login page and at a
        ' failed terminal step.
        If myKeyCode = Keys.Escape And ExitId > 0 Then
            obj = HandleMouseClick(SubPartX(SubpartNr(ExitId)) + 1, SubPartY(SubpartNr(ExitId)) + 1, 1)
            obj.SetFlag(True)
            Return obj
        End If

        tempInt = 0
        If myKeyCode = Keys.Return Then
            tempInt = 1
        End If
        ' Booleans are -1 in VB, so 1 And -1 gives 1 (true) and 1 And 0 gives 0. Return therefore
        ' clicks LOGIN only while the login page is drawn.
        If (tempInt And (LoginButtonId > 0)) Then
            obj = HandleMouseClick(SubPartX(SubpartNr(LoginButtonId)) + 1, SubPartY(SubpartNr(LoginButtonId)) + 1, 1)
            obj.SetFlag(True)
            Return obj
        End If

        tempInt = 0
        If myKeyCode = Keys.Space Or myKeyCode = Keys.Return Then
            tempInt = 1
        End If
        ' Space or Return presses CONTINUE only at a successful terminal step, since OkId is set
        ' nowhere else.
        If (tempInt And (OkId > 0)) Then
            obj = HandleMouseClick(SubPartX(SubpartNr(OkId)) + 1, SubPartY(SubpartNr(OkId)) + 1, 1)
            obj.SetFlag(True)
            Return obj
        End If

        tempInt = 0
        If myKeyCode = Keys.Return Then
            tempInt = 1
        End If
        ' Return reaches REGISTER only when no login button exists, which is the case while the
        ' register page is drawn.
        If (tempInt And (RegisterButtonId > 0)) Then
            obj = HandleMouseClick(SubPartX(SubpartNr(RegisterButtonId)) + 1, SubPartY(SubpartNr(RegisterButtonId)) + 1, 1)
            obj.SetFlag(True)
            Return obj
        End If

        Return obj
    End Function

    ''' <summary>
    ''' Click dispatch: finds the first subpart, in list order, whose rectangle strictly contains
    ''' the point, and acts on its id. A hit on a part with no case, such as the log list, returns
    ''' an unflagged result at once.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim obj As New WindowReturnClass
        Dim i As Integer
        Dim tInt As Integer

        For tInt = MouseCounter To 0 Step -1
            If MouseData(tInt) > 0 Then
                If x > MouseRect(tInt).X And x < MouseRect(tInt).X + MouseRect(tInt).Width Then
                    If y > MouseRect(tInt).Y And y < MouseRect(tInt).Y + MouseRect(tInt).Height Then
                        Dim tMouseData As Integer = MouseData(tInt)
                    End If
                End If
            End If
        Next

        If SubPartCounter > -1 And b = 1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        Select Case (SubPartID(i))
                            ' Saves the typed login text, flips masking for both password and
                            ' serial, and resets focus so the redraw selects the username.
                            Case Is = PasswordFlagId
                                UpdateCredentialTextFromInputs()
                                HideLoginPassword = Not HideLoginPassword
                                selectedid = -1
                                DoStuff()
                                obj.SetFlag(True)
                                Return obj
                            ' Clicking an input only moves focus; its text stays in the subpart
                            ' until it is synced.
                            Case Is = UserNameInputId
                                SelectCredentialInputBox(UserNameInputId)
                                obj.SetFlag(True)
                                Return obj
                            Case Is = PasswordInputId
                                SelectCredentialInputBox(PasswordInputId)
                                obj.SetFlag(True)
                                Return obj
                            Case Is = SerialInputId
                                SelectCredentialInputBox(SerialInputId)
                                obj.SetFlag(True)
                                Return obj
                            Case Is = RegisterNameInputId
                                SelectCredentialInputBox(RegisterNameInputId)
                                obj.SetFlag(True)
                                Return obj
                            Case Is = RegisterPasswordInputId
                                SelectCredentialInputBox(RegisterPasswordInputId)
                                obj.SetFlag(True)
                                Return obj
                            Case Is = RegisterEmailInputId
                                SelectCredentialInputBox(RegisterEmailInputId)
                                obj.SetFlag(True)
                                Return obj
                            Case Is = RegisterSerialInputId
                                SelectCredentialInputBox(RegisterSerialInputId)
                                obj.SetFlag(True)
                                Return obj
                            ' Carries the register values back into the login fields and clears
                            ' any error before redrawing.
                            Case Is = BackToLoginButtonId
                                UpdateAllCredentialTextFromInputs()
                                InputUserName = UiRegisterName
                                InputPassword = UiRegisterPassword
                                InputSerial = UiRegisterSerial
                                LoginInfoText = ""
                                PbemInitMode = PBEM_INIT_MODE_LOGIN
                                selectedid = -1
                                ClearPbemStatusError()
                                DoStuff()
                                obj.SetFlag(True)
                                Return obj
                            ' Only records the request. Step 30 runs on the next timer tick, and
                            ' the register page stays as it is until then.
                            Case Is = RegisterButtonId
                                UpdateAllCredentialTextFromInputs()
                                steppy = 30
                                obj.SetFlag(True)
                                Return obj
                            ' Snapshots the login text so OpenRegisterPageFromLogin can prefill
                            ' the register form.
                            Case Is = GoRegisterButtonId
                                LoginInfoText = ""
                                UpdateCredentialTextFromInputs()
                                UiLoginName = InputUserName
                                UiLoginPassword = InputPassword
                                UiSerial = InputSerial
                                OpenRegisterPageFromLogin()
                                selectedid = -1
                                ClearPbemStatusError()
                                DoStuff()
                                obj.SetFlag(True)
                                Return obj
                            ' Requires all three fields to be non-blank after normalizing;
                            ' otherwise the error shows on the login page and nothing is sent. On
                            ' success, the credentials go to the client and to editobj.txt, the
                            ' log restarts, and step 1 begins the server run.
                            Case Is = LoginButtonId
                                UpdateCredentialTextFromInputs()
                                InputUserName = LimitCredentialText(InputUserName)
                                InputPassword = LimitCredentialText(InputPassword)
                                InputSerial = LimitCredentialText(InputSerial)
                                If String.IsNullOrWhiteSpace(InputUserName) OrElse String.IsNullOrWhiteSpace(InputPassword) OrElse String.IsNullOrWhiteSpace(InputSerial) Then
                                    status.errorOccured = True
                                    status.errorString = "Please enter PBEM username, password and serial number."
                                    DoStuff()
                                    obj.SetFlag(True)
                                    Return obj
                                End If

                                game.pbem3.VAR_LoginName = InputUserName
                                game.pbem3.VAR_LoginPassword = InputPassword
                                game.pbem3.VAR_SerialCode = InputSerial
                                game.EditObj.PbemUserName = InputUserName
                                game.EditObj.PbemPassword = InputPassword
                                game.EditObj.PbemSerial = InputSerial
                                game.EditObj.Save(game.AppPath & "editobj.txt")

                                status = New Pbem3StatusClass()
                                status.logList.Add("Credentials entered.")
                                status.logList.Add("Starting PBEM++ server communication.")
                                showCredentialPanel = False
                                steppy = 1
                                DoStuff()
                                obj.SetFlag(True)
                                Return obj
                            ' CONTINUE returns commands for the caller to act on.
                            Case Is = OkId
                                obj.AddCommand(1, 92)
                                obj.AddCommand(2, 91)
                                obj.SetFlag(True)
                                Return obj
                            ' EXIT sets ShowInitialMenu and returns a command.
                            Case Is = ExitId
                                game.EditObj.ShowInitialMenu = True
                                obj.AddCommand(3, 12)
                                obj.SetFlag(True)
                                Return obj
                            Case Else
                                Return obj
                        End Select
                    End If
                End If
            Next i
            obj.SetFlag(False)
            Return obj
        End If

        obj.SetFlag(False)
        Return obj
    End Function


    ''' <summary>
    ''' Joins a message list into one popup text and queues it through game.EditObj. For private
    ''' lists, messages already viewed are skipped and the ids of the rest are collected for step
    ''' 15. Entries are separated by a dashed line and start with their subject when one exists. It
    ''' returns False, queuing nothing, when the list is null or empty or yields only blank text, so
    ''' the caller redraws itself.
    ''' </summary>
    Private Function ShowPbemServerMessages(ByRef obj As WindowReturnClass, ByVal messages As List(Of Pbem3ServerMessageClass), ByVal privateMessages As Boolean) As Boolean
        Dim tempText As String = ""
        Dim message As Pbem3ServerMessageClass

        If messages Is Nothing OrElse messages.Count = 0 Then
            Return False
        End If
        ' Only the private call resets the id list, so a public popup never changes which ids get
        ' marked.
        If privateMessages Then
            PrivateMessageIdsToMarkViewed.Clear()
        End If

        For Each message In messages
            If privateMessages AndAlso message.Viewed Then Continue For

            If tempText.Length > 0 Then
                tempText &= vbCrLf & vbCrLf
                tempText &= "------------------------------"
                tempText &= vbCrLf & vbCrLf
            End If
            If Not String.IsNullOrWhiteSpace(message.Subject) Then
                tempText &= message.Subject
                tempText &= vbCrLf & vbCrLf
            End If
            tempText &= message.MessageText
            ' Messages with an id of 0 or below are shown but never marked.
            If privateMessages AndAlso message.MessageID > 0 Then
                PrivateMessageIdsToMarkViewed.Add(message.MessageID)
            End If
        Next

        If String.IsNullOrWhiteSpace(tempText) Then
            Return False
        End If

        If privateMessages Then
            tempText = "PBEM++ PRIVATE MESSAGE" & vbCrLf & vbCrLf & tempText
        Else
            tempText = "PBEM++ PUBLIC MESSAGE" & vbCrLf & vbCrLf & tempText
        End If

        ' The popup is configured through EditObj fields and a returned command. MyDelegate is set
        ' to PopUpRefresh so the window can be redrawn after the popup.
        game.EditObj.NextTurnButtonPress = True
        game.EditObj.OrderType = 0
        game.EditObj.QuestionText = tempText
        game.EditObj.AnswerCount = 1
        game.EditObj.AnswerText(1) = "OK"
        game.EditObj.AnswerTextMouseOver(1) = "Close this PBEM++ message."
        game.EditObj.PopupValue = 42
        obj.AddCommand(5, 14)
        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
        obj.SetFlag(True)
        Return True
    End Function

End Class
