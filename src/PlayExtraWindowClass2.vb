' Holds the state of a screen-wide, 225-pixel strip window and decides when it is redrawn. The
' constructor takes one-shot view modes left in EditObj, picks a unit from the selected hex when
' none is selected, resets the card and detail selections and draws through dostuff. DoRefresh
' moves the selection off a unit whose X is -1 and clears the card and detail selections when the
' selected unit differs from lastunit. It then redraws. The stand and sfid fields hold sub part
' ids, with 0 meaning none, and dostuff removes those parts before each redraw.
Imports System
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Math
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    Dim CurrentView As Integer
    Dim currentView4 As Integer
    Dim w As Integer
    Dim h As Integer
    Dim cardsel As Integer
    Dim cardhover As Integer
    Dim lastunit As Integer
    Dim playcardid As Integer
    Dim playcard2id As Integer
    Dim fakeid As Integer
    Dim detailnr As Integer
    Dim detailnr2 As Integer
    Dim detailnr3 As Integer
    Dim detailnr2Top As Integer
    Dim rlistobj As ListClass
    Dim rlist2obj As ListClass
    Dim rlist3obj As ListClass
    Dim rlist4obj As ListClass
    Dim rlist5obj As ListClass
    Dim rlist6obj As ListClass
    Dim rlistid As Integer
    Dim rlist2id As Integer
    Dim rlist3id As Integer
    Dim rlist4id As Integer
    Dim rlist5id As Integer
    Dim rlist6id As Integer
    Dim tSelectX As Integer
    Dim tSelectY As Integer
    Dim tSelectMap As Integer
    Dim tCornerX As Integer
    Dim tCornerY As Integer
    Dim sfid1 As Integer
    Dim sfid2 As Integer
    Dim sfid3 As Integer
    Dim sfid1b As Integer 'reinforce symbol top
    Dim sfid2b As Integer
    Dim sfid3b As Integer

    Dim viewingtrooptab As Boolean

    Dim extraTabId As Integer
    Dim smallTabId As Integer
    '-----extratab
    Dim leftTab1 As Integer
    Dim leftTab2 As Integer
    Dim leftTab3 As Integer

    Dim midTab1 As Integer
    Dim midTab2 As Integer
    Dim midTab3 As Integer
    Dim midTab4 As Integer
    Dim midTab5 As Integer
    Dim midTab6 As Integer

    ''' <summary>
    ''' Each of these arrays has ten entries, indices 0 to 9.
    ''' </summary>
    Dim SOretr(9) As Integer
    Dim SOsup(9) As Integer
    Dim SOrepl(9) As Integer
    Dim SOintercept(9) As Integer
    Dim SOmode(9) As Integer

    Dim goToMarchMove As Boolean
    Dim goToCombatMove As Boolean
    Dim timerRefreshMap As Boolean
    Dim stand1 As Integer
    Dim stand1b As Integer
    Dim stand2 As Integer
    Dim stand3 As Integer
    Dim stand4 As Integer

    Dim pageNr As Integer = 1
    Dim calledFromPopup As Boolean = False

    ''' <summary>
    ''' Builds a strip as wide as the screen and 225 pixels high (its panels and tab strips reach
    ''' down to y 224), drawn on the MARCBOTBAR background, then draws its contents at once.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, Optional ByVal screenbitmap As Bitmap = Nothing, Optional ByVal sx As Integer = -1, Optional ByVal sy As Integer = -1, Optional tCalledFromPopup As Boolean = False)
        MyBase.New(tGame, tGame.ScreenWidth, 225, -1, tGame.MARCBOTBAR, False, 0, True, "", True, Nothing, -1, -1, False)

        w = tGame.ScreenWidth
        h = 225

        BlockBlit = True
        calledFromPopup = tCalledFromPopup

        CurrentView = 0
        currentView4 = 0

        ' A SetViewMode above 0 is a pending request; it is taken into CurrentView and zeroed so
        ' it is not applied twice.
        If game.EditObj.SetViewMode > 0 Then
            CurrentView = game.EditObj.SetViewMode
            game.EditObj.SetViewMode = 0
        End If


        ' SetViewMode4 is taken the same way into currentView4.
        If game.EditObj.SetViewMode4 > 0 Then
            currentView4 = game.EditObj.SetViewMode4
            game.EditObj.SetViewMode4 = 0
        End If

        ' With a hex selected but no unit, the entry at index UnitCounter of that hex's UnitList
        ' is chosen, so a UnitCounter of 2 picks UnitList(2); a UnitCounter of -1 leaves the
        ' selection at -1.
        If game.SelectX > -1 And game.SelectY > -1 Then
            If game.EditObj.UnitSelected = -1 Then
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter > -1 Then
                    game.EditObj.UnitSelected = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter)
                End If
            End If
        End If

        ' -1 is the reset value for the detail and card selections, while detailnr2Top resets to
        ' 0.
        detailnr = -1
        detailnr2 = -1
        detailnr3 = -1
        detailnr2Top = 0
        cardsel = -1
        cardhover = -1
        ' DrawViewPanel1280 draws the view that EditObj holds, so the view read above goes back there.
        game.EditObj.SetViewMode = CurrentView
        game.EditObj.SetViewMode4 = currentView4
        viewingtrooptab = False
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()

        If game.EditObj.UnitSelected > -1 Then
            ' A selected unit whose X is -1 is replaced by the unit in its OnBoard field, so the
            ' panels show that unit instead.
            If game.Data.UnitObj(game.EditObj.UnitSelected).X = -1 Then
                game.EditObj.UnitSelected = game.Data.UnitObj(game.EditObj.UnitSelected).OnBoard
            End If
        End If

        ' A change of selected unit since lastunit drops the card and detail selections, which
        ' were made for the old unit.
        If lastunit <> game.EditObj.UnitSelected Then
            cardsel = -1
            detailnr = -1
            detailnr2 = -1
            detailnr3 = -1
            cardhover = -1
        End If

        ' While delegateRunning is True, the strip is redrawn only when the selected unit has
        ' changed; otherwise every refresh redraws it.
        If game.delegateRunning = True Then
            If lastunit <> game.EditObj.UnitSelected Then
                dostuff()
            End If
        Else
            dostuff()
        End If

    End Sub

End Class
