Imports System.IO

''' <summary>
''' The interface state: selection, orders, popups, tooltips, the working matrices of the move
''' predictions and the user's settings. The settings named in SettingNames are read from and
''' written to editobj.txt, one Name=Value a line.
''' </summary>
Public Class EditClass
    ''' <summary>
    ''' MyDelegate holds a callback of this shape, with no arguments and no result.
    ''' </summary>
    Public Delegate Sub AfterPopUpRefresh()

    ''' <summary>
    ''' The constructor that takes a path and Save look fields up by these strings through
    ''' reflection, case-sensitively, so each entry must be the exact name of a public field of this
    ''' class; an entry with no such field makes GetField return Nothing, and both would then throw.
    ''' Save writes the lines in this array's order.
    ''' </summary>
    Private Shared ReadOnly SettingNames() As String = {"ShowIntro", "IntroSoundOn", "SoundOn", "Volume", "Volume2", "PbemUserName", "PbemPassword", "PbemSerial", "PbemServer",
        "Zoom", "CounterAlpha", "PrefMinimalistCounter", "HexRasterOn", "CombatTextual", "CombatNumbers", "AutoCombat", "CombatSim", "quickInterceptCombat",
        "useLeftRightClickMode", "dontShowAImoves", "AutoSave", "Screenshoton"}

    ' Settings
    Public ShowIntro As Boolean = True
    Public IntroSoundOn As Boolean = True
    Public SoundOn As Boolean = True
    Public Volume As Integer = 100
    Public Volume2 As Integer = 100
    Public PbemUserName As String = ""
    Public PbemPassword As String = ""
    Public PbemSerial As String = ""
    ' The play-by-e-mail server's address; the stand-in only checks it is a host name.
    Public PbemServer As String = "localhost"
    Public Zoom As Integer ' -1, 0 or 1
    Public CounterAlpha As Integer = 255
    Public PrefMinimalistCounter As Boolean
    Public HexRasterOn As Boolean = True
    Public CombatTextual As Boolean
    Public CombatNumbers As Boolean
    Public AutoCombat As Boolean
    Public CombatSim As Boolean
    Public quickInterceptCombat As Boolean
    Public useLeftRightClickMode As Boolean = True
    Public dontShowAImoves As Boolean
    Public AutoSave As Boolean = True
    Public Screenshoton As Boolean

    ' Typed text, taken by the window that has focus on the next tick
    Public TextInputString As String = ""

    ' Selection and view
    Public UnitSelected As Integer = -1
    ''' <summary>
    ''' Here, as in the other index fields below that start at -1, -1 stands for nothing chosen; the
    ''' pencil bar's Move button acts only when UnitSelected is above -1.
    ''' </summary>
    Public OldUnit As Integer = -1
    Public SFSelected As Integer = -1
    Public MapSelected As Integer
    Public ScrollDir As Integer ' edge-scroll request: 1 up, 2 right, 3 down, 4 left
    Public MouseOverX As Integer = -1
    Public MouseOverY As Integer = -1
    Public mouseOverActive As Boolean
    Public CurrentDescript As String = ""
    Public FeedBackString As String = ""
    Public HideUnit As Integer = 1 ' 0 units hidden, 1 and 2 display modes
    Public SpreadUnit As Boolean
    Public HideDetail As Boolean
    Public HideAS As Boolean
    Public AIMoving As Boolean
    Public inSimpleEditor As Boolean
    Public ShowInitialMenu As Boolean
    Public NextTurnButtonPress As Boolean
    Public helpAlreadyOpened As Boolean
    Public MapPopupMode As Boolean
    Public LeftDown As Boolean
    Public RightDown As Boolean
    Public resourceVpCacheSet As Boolean
    Public PurelyOrderRedrawRefresh As Boolean
    Public InsideSlotty As Boolean
    Public ProdFlap As Boolean

    ' View modes of the bottom bar and the top bar
    Public SetViewMode As Integer
    Public SetViewMode2 As Integer
    Public SetViewMode4 As Integer
    Public SetViewModeExtraNr As Integer
    Public SetSubViewMode As Integer
    Public SubformationListMode As Boolean

    ' Orders
    Public OrderType As Integer
    Public OrderSubType As Integer
    ''' <summary>
    ''' The pencil bar's Move button copies UnitSelected here and sets OrderType 1 and PencilType 0,
    ''' while picking a pencil sets OrderType back to 0, so that bar never leaves a pencil and a
    ''' move order set at once.
    ''' </summary>
    Public OrderUnit As Integer = -1
    Public OrderTarget As Integer = -1
    Public OrderX As Integer = -1
    Public OrderY As Integer = -1
    Public OrderMap As Integer
    Public OrderLoc As Integer = -1
    Public OrderData As Integer = -1
    Public OrderBombMode As Integer
    Public TargetX As Integer = -1
    Public TargetY As Integer = -1
    Public TargetMap As Integer
    Public AreaSlot As Integer = -1
    Public AreaValue As Integer = -1
    Public AreaX As Integer = -1
    Public AreaY As Integer = -1
    Public AreaMap As Integer = -1
    ' The order a left click on a unit previews (1 move, 48 group move, 11 artillery, 0 none). The
    ' scenario's order panel scripts that switch it are not held, so units start in move mode.
    Public udsUnitOrderMode As Integer = 1
    Public udsOrderPossible As Boolean
    Public udsReturnFromPopup As Boolean
    Public DoCardSlot As Integer = -1
    Public HandCard As Integer = -1
    Public OfficerHisOverrule As Integer = -1
    Public SkippedPreSelectPopup As Boolean
    Public DoQuit As Boolean
    Public warningshown As Boolean
    Public dc4_temp_warning1done As Boolean
    Public dc4_temp_warning2done As Boolean
    Public dc4_last_supply_x As Integer = -1

    ' Action card pre-event feedback
    Public dc4_card_select_feedback As String = ""
    Public dc4_card_select_feedback_short As String = ""
    Public dc4_card_select_feedback_Color As Color
    Public dc4_temp_cardtab_cache As Boolean

    ' Scripted interface panels
    Public interfaceCue As Integer
    Public UDSbottomText As String = ""
    Public UDSpopupText As String = ""

    ' Battle
    Public BattleTimerActive As Boolean
    Public BattleTimer As Date
    Public BattleAnimNr As Integer
    Public battleTimerInterceptFire As Boolean
    Public battleTimerBreakCloseContact As Boolean
    Public attackTypeOption As Integer
    Public OddsCalcStarted As Boolean
    Public OddsCalcFinished As Boolean
    Public CombatOneSentence As String = ""
    Public CombatOneSentenceCustom As String = ""
    ''' <summary>
    ''' Each Start... array has the two slots 0 and 1, as VB declares an array by its upper bound.
    ''' </summary>
    Public StartRdn(1) As Integer
    Public StartXp(1) As Integer
    Public StartMor(1) As Integer
    Public StartEntr(1) As Integer
    Public TempUnitList As UnitList
    Public TempPossibleUnitList As UnitList

    ' Battle reports shown by popup 37
    Public HisAttBattleReport As BattleReportClass
    Public HisDefBattleReportForHisWindow As BattleReportClass

    ' Popups
    Public PopupValue As Integer
    Public MyDelegate As AfterPopUpRefresh
    Public QuestionText As String = ""
    Public AnswerCount As Integer
    ''' <summary>
    ''' Four answers, indices 0 to 3; each slot starts as an empty string rather than Nothing, as
    ''' does every slot of AnswerTextMouseOver.
    ''' </summary>
    Public AnswerText() As String = New String(3) {"", "", "", ""}
    Public AnswerTextMouseOver() As String = New String(3) {"", "", "", ""}
    Public AnswerChosen As Integer
    Public FromMessage As Integer = -1
    Public form3windowClass As WindowClass

    ' Tooltips
    Public TipButton As Boolean
    Public TipTitle As String = ""
    Public TipText As String = ""

    ' Tutorial
    Public TutMode As Boolean
    Public TutOrder As Integer = -1
    Public TutX As Integer = -1
    Public TutY As Integer = -1

    ' Editor
    Public PencilType As Integer
    Public PencilMode As Integer ' 0 one hex, else fill
    ''' <summary>
    ''' The pencil bar keeps this from 0 (or -1 for the special pencil, type 10) up to the top of
    ''' the current pencil's table, and resets it to 0 when another pencil is picked.
    ''' </summary>
    Public PencilData1 As Integer
    ''' <summary>
    ''' The pencil bar lowers this no further than -1 for the landscape and special pencils (types 1
    ''' and 10); for other pencils, and upward, it sets no limit.
    ''' </summary>
    Public PencilData2 As Integer
    Public RightClickX As Integer = -1
    Public RightCLickY As Integer = -1
    Public RightClickMap As Integer

    ' Map layers
    Public ShowAirRange As Boolean
    Public ShowArtRange As Boolean
    Public ShowLISRange As Boolean
    Public ShowHQPower As Boolean
    Public ShowSameHistorical As Boolean
    Public ShowUnderHQ As Boolean
    Public LayerSupplyOn As Boolean
    Public LayerSupplyHQ As Integer = -1
    Public layerLisUsed As Boolean
    Public layerLisBottlenecks As Boolean
    Public layerLisPreview As Boolean
    Public layerLisTotal As Boolean

    ' Per-map working matrices, indexed by map; allocated by the RedimTemp... helpers
    Public TempValue() As MapMatrix2 = New MapMatrix2(0) {}
    Public TempValue2() As MapMatrix2 = New MapMatrix2(0) {}
    Public TempValue3() As MapMatrix2 = New MapMatrix2(0) {}
    Public TempValue4() As MapMatrix2 = New MapMatrix2(0) {}
    Public TempValueSpecial() As MapMatrix2 = New MapMatrix2(0) {}
    Public TempValueSpecial2() As MapMatrix2 = New MapMatrix2(0) {}
    Public TempSup() As MapMatrix2 = New MapMatrix2(0) {}
    Public TempLos() As MapMatrix2 = New MapMatrix2(0) {}
    Public TempObstruct() As MapMatrix2 = New MapMatrix2(0) {}
    Public HisOwner() As MapMatrix2
    Public TempString() As MapMatrix2String = New MapMatrix2String(0) {}
    Public TempAttack() As MapMatrix2Plus6 = New MapMatrix2Plus6(0) {}
    Public TempCameFrom() As MapMatrix2Coordinate = New MapMatrix2Coordinate(0) {}
    Public TempSupCameFrom() As MapMatrix2Coordinate = New MapMatrix2Coordinate(0) {}
    ' Copies of TempLos(0) and TempObstruct(0) for the air range layer
    Public airRangeTempLos As MapMatrix2
    Public airRangeMaxObstruct As MapMatrix2

    ' Coordinate lists: hexes to repaint, paths and group moves
    Public TempCoordList As CoordList = New CoordList
    Public TempCoordListLastMove As CoordList
    Public TempMovePathList As CoordList
    Public SupplyPath As CoordList
    Public tempDidInterceptList As CoordList
    Public tempGroupMoveCounter As Integer = -1
    ''' <summary>
    ''' Both lists start with no element (upper bound -1), in step with tempGroupMoveCounter's -1.
    ''' </summary>
    Public tempGroupMovePath() As CoordList = New CoordList(-1) {}
    Public tempGroupMoveCameFrom() As CoordList = New CoordList(-1) {}

    ' Right sidebar and delegation
    Public rightSideBarMode As Integer ' 0 normal, 4 delegation area view
    Public delegateMode As Integer ' 0 re-analyse after each edit
    Public Dc4_RightWindow_Expand1 As Boolean
    Public Dc4_RightWindow_Expand2 As Boolean
    Public Dc4_RightWindow_Expand3 As Boolean
    Public Dc4_RightWindow_Expand4 As Boolean
    Public Dc4_RightWindow_Expand5 As Boolean
    Public Dc4_RightWindow_Expand6 As Boolean
    Public Dc4_RightWindow_Expand7 As Boolean
    Public Dc4_RightWindow_Expand11 As Boolean
    Public Dc4_RightWindow_Expand12 As Boolean
    Public Dc4_RightWindow_Expand13 As Boolean

    ''' <summary>
    ''' Leaves every field at its declared default, the same state the path constructor leaves when
    ''' the settings file is missing.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads Name=Value lines and sets each matching setting, converting the text to the field's
    ''' type with the invariant culture; a line repeated later in the file overrides the earlier
    ''' one, and a field with no line keeps its default.
    ''' </summary>
    Public Sub New(ByVal path As String)
        If Not File.Exists(path) Then Exit Sub
        For Each line As String In File.ReadAllLines(path)
            Dim p As Integer = line.IndexOf("="c)
            ' p is -1 for a line with no '=' and 0 for one that starts with it, and both are
            ' skipped; splitting at the first '=' lets a value itself contain '='.
            If p < 1 Then Continue For
            Dim name As String = line.Substring(0, p)
            ' Array.IndexOf compares exactly, so "soundon=False" is skipped and SoundOn keeps its
            ' default.
            If Array.IndexOf(SettingNames, name) = -1 Then Continue For
            Dim f As Reflection.FieldInfo = GetType(EditClass).GetField(name)
            Try
                ' Example: "Volume=80" gives p = 6, the name "Volume" and the Integer 80;
                ' "Volume=abc" raises a FormatException, which is dropped, so Volume stays 100.
                ' Other conversion errors, such as an OverflowException for a number too large for
                ' an Integer, are not caught here.
                f.SetValue(Me, Convert.ChangeType(line.Substring(p + 1), f.FieldType, Globalization.CultureInfo.InvariantCulture))
            Catch ex As FormatException
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Writes every setting in SettingNames order, one Name=Value a line, through the invariant
    ''' culture, so the path constructor can read the file back: Booleans become "True" or "False"
    ''' and numbers carry no group separators.
    ''' </summary>
    Public Sub Save(ByVal path As String)
        Dim lines As New List(Of String)
        For Each name As String In SettingNames
            lines.Add(name & "=" & Convert.ToString(GetType(EditClass).GetField(name).GetValue(Me), Globalization.CultureInfo.InvariantCulture))
        Next
        ' WriteAllLines creates the file, or replaces all of an existing one.
        File.WriteAllLines(path, lines)
    End Sub
End Class
