''' <summary>
''' Shows a 600 by 200 message window with the question text from game.EditObj broken into centred
''' lines above one to three answer buttons. The constructor draws everything once through View.
''' View records each button's subpart ID in Answer, and HandleMouseClick maps a clicked subpart
''' back to its answer number. The chosen number goes into game.EditObj.AnswerChosen, and the window
''' returns command 6 with the flag set.
''' </summary>
Public Class FlexMessageWindowClass
    Inherits WindowClass

    Dim okid As Integer
    Dim cancelid As Integer
    Dim oktextid As Integer
    Dim Pic1Id As Integer
    Dim TAid As Integer
    Dim His As Integer
    Dim Card As Integer
    Dim Unr As Integer

    ''' <summary>
    ''' Index k holds the subpart ID of answer button k. View fills only indexes 1 to 3, and index 0
    ''' is never used.
    ''' </summary>
    Dim Answer(9) As Integer

    Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 600, 200, 8, -1)
        View()
    End Sub

    Sub View()
        ClearMouse()
        NewBackGroundAndClearAll(600, 200, -1)

        Dim g As Drawing.Graphics = Drawing.Graphics.FromImage(OwnBitmap)

        DrawMessFrame(OwnBitmap, g, 0, 0, 600, 200)
        ' The copy is taken after the frame is drawn but before any text or buttons, so it holds
        ' only the empty framed background.
        BackBitmap = OwnBitmap.Clone

        Dim txt As String
        Dim s As String
        Dim si As SizeF
        si = New SizeF
        ' Aktuelle Daten einlesen
        txt = game.EditObj.QuestionText
        si = g.MeasureString(txt, game.MarcFont4)

        Dim cnt As Integer
        Dim ppos, spos, aa, bb As Integer
        cnt = -1
        ' Each pass cuts at the earlier of the first "." or ":", but only if another "." comes
        ' later. Otherwise the rest of the text becomes the last line. For "Hi. Go: now." this
        ' gives "Hi.", then " Go:", then " now.".
        Do While Len(txt) > 0
            cnt = cnt + 1
            ppos = InStr(txt, ".")
            aa = 0
            spos = InStr(txt, ":")
            bb = 0
            If ppos > 0 Then
                aa = InStr(ppos + 1, txt, ".")
            End If
            If spos > 0 Then
                bb = InStr(spos + 1, txt, ".")
            End If
            If (spos < ppos Or ppos < 1) And spos > 0 Then
                ppos = spos
                aa = bb
            End If
            If ppos > 0 And aa > 0 Then
                s = Left(txt, ppos)
                txt = Mid(txt, ppos + 1)
            Else
                s = txt
                txt = ""
            End If

            si = g.MeasureString(s, game.MarcFont4)
            ' Centring uses half the 600-pixel width, and each line sits 20 pixels below the one
            ' before it, starting at y 40.
            DrawTextColouredMarc(g, s, game.MarcFont4, CInt(300 - (si.Width / 2)), 40 + cnt * 20, Color.White, False)
        Loop

        ' One 100-wide button centred at x 300, two at 175 and 325, or three 166-wide buttons with
        ' 25-pixel gaps. Any other AnswerCount draws no buttons.
        If game.EditObj.AnswerCount = 1 Then
            Answer(1) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(1), 100, "", OwnBitmap, 250, 100, False, False, 35, 13, game.MarcFont3), 250, 100, 100, 36)
            AddMouse(New Rectangle(250, 100, 100, 35), "", game.EditObj.AnswerTextMouseOver(1))
        ElseIf game.EditObj.AnswerCount = 2 Then
            Answer(1) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(1), 100, "", OwnBitmap, 175, 100, False, False, 35, 13, game.MarcFont3), 175, 100, 100, 36)
            AddMouse(New Rectangle(175, 100, 100, 35), "", game.EditObj.AnswerTextMouseOver(1))
            Answer(2) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(2), 100, "", OwnBitmap, 325, 100, False, False, 35, 13, game.MarcFont3), 325, 100, 100, 36)
            AddMouse(New Rectangle(325, 100, 100, 35), "", game.EditObj.AnswerTextMouseOver(2))
        ElseIf game.EditObj.AnswerCount = 3 Then
            Answer(1) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(1), 166, "", OwnBitmap, 25, 100, False, False, 35, 13, game.MarcFont3), 25, 100, 166, 36)
            AddMouse(New Rectangle(25, 100, 166, 36), "", game.EditObj.AnswerTextMouseOver(1))
            Answer(2) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(2), 166, "", OwnBitmap, 216, 100, False, False, 35, 13, game.MarcFont3), 216, 100, 166, 36)
            AddMouse(New Rectangle(216, 100, 166, 36), "", game.EditObj.AnswerTextMouseOver(2))
            Answer(3) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(3), 166, "", OwnBitmap, 407, 100, False, False, 35, 13, game.MarcFont3), 407, 100, 166, 36)
            AddMouse(New Rectangle(407, 100, 166, 36), "", game.EditObj.AnswerTextMouseOver(3))
        End If

        g.Dispose()
    End Sub

    Public Overrides Function HandleKeyPress(nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim wr As New WindowReturnClass

        Try
            If nr = 27 Then
                ' ESC = CANCEL
                game.EditObj.AnswerChosen = 2
                ' This reports the same result as a button click. The value is set whatever
                ' AnswerCount is.
                wr.AddCommand(6, 0)
                wr.SetFlag(True)
                Return wr
            End If

            If nr = 32 Then
                ' Space = OK
                game.EditObj.AnswerChosen = 1
                wr.AddCommand(6, 0)
                wr.SetFlag(True)
                Return wr
            End If
        Catch

        End Try

        ' Any other key returns the new WindowReturnClass without adding a command.
        Return wr
    End Function



    Public Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As WindowReturnClass
        Dim ii As Integer
        Dim k As Integer
        Dim wr As New WindowReturnClass

        If SubPartCounter > -1 Then
            For ii = 0 To SubPartCounter
                ' The bounds are strict, so a click exactly on a subpart's edge does not count as
                ' a hit.
                If x > SubPartX(ii) And x < SubPartX(ii) + SubPartW(ii) AndAlso y > SubPartY(ii) And y < SubPartY(ii) + SubPartH(ii) Then
                    ' auf SubPart geklickt
                    For k = 1 To game.EditObj.AnswerCount
                        ' Only subparts registered as answers 1 to AnswerCount give a result, and
                        ' the first match in subpart order wins.
                        If Answer(k) = SubPartID(ii) Then
                            wr.AddCommand(6, 0)
                            game.EditObj.AnswerChosen = k
                            wr.SetFlag(True)
                            Return wr
                        End If
                    Next
                End If
            Next
            ' This is reached when the click hit no answer button.
            wr.SetFlag(False)
            Return wr
        Else
            wr.SetFlag(False)
            Return wr
        End If

    End Function

End Class
