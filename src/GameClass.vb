''' <summary>
''' Holds the planned-move records and the shared state of the game. DC5PlannedMove describes one
''' move from a start cell to a destination with its cost, priority and path, and DC5ManeuverPlan
''' groups such moves with an attack list, an attack cell and split targets. GameClass builds
''' everything in its constructor in a fixed order: it assigns itself to TGame, loads the font
''' collection and the system sprites, fills the height-map tile tables, then creates the edit
''' settings, the logs folder, the helpers that take the game as owner, an empty 25 by 25 DataClass,
''' and the bitmap and AI helpers. GameClassSmall is a lighter holder with only the path, a data
''' slot and one helper made without an owner.
''' </summary>
Public Class DC5PlannedMove
	Public AIid As Integer
	Public Slot As Integer
	Public FromX As Integer
	Public FromY As Integer
	Public Destination As Coordinate
	Public Cost As Integer
	Public Priority As Double
	''' <summary>
	''' Starts as an empty list rather than Nothing, so steps can be added at once; the lists of
	''' DC5ManeuverPlan start the same way.
	''' </summary>
	Public Path As List(Of Coordinate) = New List(Of Coordinate)
End Class

Public Class DC5ManeuverPlan
	''' <summary>
	''' Starts as an empty string, so it can be compared or joined without a check for Nothing.
	''' </summary>
	Public Family As String = ""
	Public Moves As List(Of DC5PlannedMove) = New List(Of DC5PlannedMove)
	Public Attacks As AIMoveList = New AIMoveList
	''' <summary>
	''' Defaults to -1 rather than 0, so an unset attack cell can be told apart from cell 0,0.
	''' </summary>
	Public AttackX As Integer = -1
	Public AttackY As Integer = -1
	Public RawAttackScore As Integer
	Public PreserveOrder As Boolean
	''' <summary>
	''' Defaults to -1 like AttackX, so an unset value can be told apart from an AIid of 0.
	''' </summary>
	Public SplitAIid As Integer = -1
	Public SplitMode As Integer
	Public SplitX As Integer
	Public SplitY As Integer
	Public SplitTargets As List(Of Coordinate) = New List(Of Coordinate)
End Class


''' <summary>
''' A lighter holder than GameClass, with the program folder, a data slot and one helper; it loads
''' no fonts or sprites and does not set TGame.
''' </summary>
Public Class GameClassSmall
	''' <summary>
	''' Taken from the application base directory, so it does not depend on the current working
	''' directory.
	''' </summary>
	Public AppPath As String = AppDomain.CurrentDomain.BaseDirectory
	''' <summary>
	''' Not created by the constructor, so it stays Nothing until a caller assigns it.
	''' </summary>
	Public Data As DataClass
	Public HandyFunctionsObj As HandyFunctionsclass

	Public Sub New()
		' Given Nothing instead of a game, unlike GameClass, which hands its helper itself.
		HandyFunctionsObj = New HandyFunctionsclass(Nothing)
	End Sub

End Class

''' <summary>
''' The game: its data, the interface state, the helpers and engines, the main form, and the
''' fonts, colours and sprite ids that the windows draw with.
''' </summary>
Public Class GameClass
    ''' <summary>
    ''' Every path in the class is this folder plus a relative name, joined by plain concatenation,
    ''' as with the logs, fonts and savedgames folders.
    ''' </summary>
    Public AppPath As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Only the path is built here; unlike the logs folder, the constructor does not create this
    ''' folder.
    ''' </summary>
    Public AppPath_SAVEGAMES As String = AppDomain.CurrentDomain.BaseDirectory & "savedgames/"
    Public Data As DataClass
    Public EditObj As EditClass
    Public HandyFunctionsObj As HandyFunctionsclass
    Public FormRef As Form1
    ''' <summary>
    ''' Both size pairs start at 1920 by 1080, and nothing in the constructor changes them.
    ''' </summary>
    Public ScreenWidth As Integer = 1920
    Public ScreenHeight As Integer = 1080
    Public RealScreenWidth As Integer = 1920
    Public RealScreenHeight As Integer = 1080
    Public ModOpeningSoundtrack As String = "opening.wav"

    ' Engines and helpers
    Public ProcessingObj As ProcessingClass
    Public EventRelatedObj As EventRelatedClass
    Public CustomBitmapObj As CustomBitmapClass
    Public DC2AIObj As DC2AIClass
    Public NewAIObj As NewAIClass
    Public TempCombat As CombatClass
    Public pbem3 As Pbem3Class

    ' Map view: the top-left hex shown and the selected hex (-1 for none)
    Public CornerX As Integer
    Public CornerY As Integer
    Public SelectX As Integer = -1
    Public SelectY As Integer = -1

    ' Computer player and delegation state
    Public AIRunning As Boolean
    Public AIThreadRunning As Boolean
    ''' <summary>
    ''' These -1 starts, like SelectX and SelectY, keep 0 free as a real index or cell.
    ''' </summary>
    Public delegateAreaSelected As Integer = -1
    Public delegateHigherHQ As Integer
    Public delegateOverruleX As Integer = -1
    Public delegateOverruleY As Integer = -1
    Public delegatePaintMode As Integer = -1
    Public delegateRunning As Boolean
    Public delegateRunRequest As Boolean
    Public delegateWait As Boolean

    ' Switches
    Public IsWin10 As Boolean = Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major >= 10
    Public AllowHeightMap As Boolean = True
    Public EmpireStyle As Boolean
    Public SuperAdminRights As Boolean
    ' The feedback page behind the "User Poll" button is only a placeholder address, so the button stays hidden.
    Public blockTesterPoll As Boolean = True

    ' Fonts. FontCol.Families(1) is the counter font of CustomBitmapClass.
    Public FontCol As Text.FontCollection
    ''' <summary>
    ''' All fonts use the generic families and pixel units, so text size does not follow the
    ''' display's DPI setting; bold and regular variants at one size are separate objects.
    ''' </summary>
    Public introfont1b As Font = New Font(FontFamily.GenericSansSerif, 36, FontStyle.Bold, GraphicsUnit.Pixel)
    Public introfont2b As Font = New Font(FontFamily.GenericSansSerif, 54, FontStyle.Bold, GraphicsUnit.Pixel)
    Public introfont3 As Font = New Font(FontFamily.GenericSerif, 96, FontStyle.Bold, GraphicsUnit.Pixel)
    Public introFont1 As Font = New Font(FontFamily.GenericSansSerif, 24, FontStyle.Regular, GraphicsUnit.Pixel)
    Public introFont2 As Font = New Font(FontFamily.GenericSansSerif, 32, FontStyle.Regular, GraphicsUnit.Pixel)
    Public MarcFont1 As Font = New Font(FontFamily.GenericSansSerif, 20, FontStyle.Bold, GraphicsUnit.Pixel)
    Public MarcFont2 As Font = New Font(FontFamily.GenericSansSerif, 18, FontStyle.Bold, GraphicsUnit.Pixel)
    Public MarcFont3 As Font = New Font(FontFamily.GenericSansSerif, 16, FontStyle.Bold, GraphicsUnit.Pixel)
    Public MarcFont4 As Font = New Font(FontFamily.GenericSansSerif, 14, FontStyle.Regular, GraphicsUnit.Pixel)
    Public MarcFont5 As Font = New Font(FontFamily.GenericSansSerif, 13, FontStyle.Regular, GraphicsUnit.Pixel)
    Public MarcFont6 As Font = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold, GraphicsUnit.Pixel)
    Public MarcFont7 As Font = New Font(FontFamily.GenericSansSerif, 24, FontStyle.Bold, GraphicsUnit.Pixel)
    Public MarcFont8 As Font = New Font(FontFamily.GenericSansSerif, 11, FontStyle.Regular, GraphicsUnit.Pixel)
    Public MarcFont8b As Font = New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold, GraphicsUnit.Pixel)
    Public MarcFont11 As Font = New Font(FontFamily.GenericSansSerif, 10, FontStyle.Regular, GraphicsUnit.Pixel)
    Public MarcFont11b As Font = New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold, GraphicsUnit.Pixel)
    Public MarcFont12 As Font = New Font(FontFamily.GenericSansSerif, 9, FontStyle.Regular, GraphicsUnit.Pixel)
    Public MarcFont13 As Font = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Regular, GraphicsUnit.Pixel)
    Public MarcFont15 As Font = New Font(FontFamily.GenericSansSerif, 28, FontStyle.Bold, GraphicsUnit.Pixel)
    Public MarcFont16 As Font = New Font(FontFamily.GenericSansSerif, 15, FontStyle.Bold, GraphicsUnit.Pixel)
    Public marcFont18 As Font = New Font(FontFamily.GenericSansSerif, 40, FontStyle.Bold, GraphicsUnit.Pixel)
    Public BradatroFont1 As Font = New Font(FontFamily.GenericSansSerif, 28, FontStyle.Bold, GraphicsUnit.Pixel)
    Public BradatroFont2 As Font = New Font(FontFamily.GenericSansSerif, 24, FontStyle.Bold, GraphicsUnit.Pixel)
    Public BradatroFont3 As Font = New Font(FontFamily.GenericSansSerif, 20, FontStyle.Bold, GraphicsUnit.Pixel)
    Public BradatroFont4 As Font = New Font(FontFamily.GenericSansSerif, 13, FontStyle.Regular, GraphicsUnit.Pixel)
    Public BradatroFont5 As Font = New Font(FontFamily.GenericSansSerif, 13, FontStyle.Bold, GraphicsUnit.Pixel)
    Public BradatroFont6 As Font = New Font(FontFamily.GenericSansSerif, 16, FontStyle.Bold, GraphicsUnit.Pixel)
    Public BradatroFont7 As Font = New Font(FontFamily.GenericSansSerif, 18, FontStyle.Bold, GraphicsUnit.Pixel)
    Public BradatroFont8 As Font = New Font(FontFamily.GenericSansSerif, 11, FontStyle.Regular, GraphicsUnit.Pixel)
    Public BradatroFont8b As Font = New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold, GraphicsUnit.Pixel)
    Public BradatroFont8c As Font = New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold, GraphicsUnit.Pixel)
    Public BradatroFont9 As Font = New Font(FontFamily.GenericSansSerif, 36, FontStyle.Bold, GraphicsUnit.Pixel)
    Public BradatroFont10 As Font = New Font(FontFamily.GenericSansSerif, 9, FontStyle.Regular, GraphicsUnit.Pixel)
    Public BradatroFont11 As Font = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Regular, GraphicsUnit.Pixel)
    Public BradatroFont11b As Font = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold, GraphicsUnit.Pixel)
    Public BradatroFont12 As Font = New Font(FontFamily.GenericSansSerif, 15, FontStyle.Bold, GraphicsUnit.Pixel)
    Public BradatroFont13 As Font = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold, GraphicsUnit.Pixel)
    Public BradatroFont16 As Font = New Font(FontFamily.GenericSansSerif, 14, FontStyle.Regular, GraphicsUnit.Pixel)
    Public bradatroFont17 As Font = New Font(FontFamily.GenericSansSerif, 22, FontStyle.Bold, GraphicsUnit.Pixel)
    Public PridaniaFont1 As Font = New Font(FontFamily.GenericSansSerif, 18, FontStyle.Bold, GraphicsUnit.Pixel)
    Public PridaniaFont2 As Font = New Font(FontFamily.GenericSansSerif, 14, FontStyle.Bold, GraphicsUnit.Pixel)
    Public PridaniaFont3 As Font = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Regular, GraphicsUnit.Pixel)
    Public VicFont6 As Font = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold, GraphicsUnit.Pixel)

    ' Colours
    Public BradatroCol1 As Color = Color.FromArgb(255, 240, 230, 205)
    Public BradatroCol2 As Color = Color.FromArgb(255, 205, 185, 145)
    Public BradatroCol3 As Color = Color.FromArgb(255, 165, 145, 105)
    Public BradatroCol4 As Color = Color.FromArgb(255, 105, 95, 75)
    Public MarcCol1 As Color = Color.FromArgb(255, 255, 255, 255)
    Public MarcCol2 As Color = Color.FromArgb(255, 200, 200, 200)
    Public MarcCol3 As Color = Color.FromArgb(255, 140, 140, 140)
    Public MarcCol4 As Color = Color.FromArgb(255, 230, 200, 120)
    Public VicColor1 As Color = Color.FromArgb(255, 215, 205, 175)
    Public VicColor1Shade As Color = Color.FromArgb(255, 40, 35, 25)
    Public PridaniaColor2 As Color = Color.FromArgb(255, 230, 210, 160)
    Public PridaniaColor2Shade As Color = Color.FromArgb(255, 30, 25, 15)

    ' Sprite ids (BitmapStore), given when the sprites are loaded
    Public ACTIONFRAME As Integer
    Public BACKGROUND1BRADATRO As Integer
    Public COMBATART1 As Integer
    Public COMBATART2 As Integer
    Public COMBATICONS As Integer
    Public DC4COUNTER As Integer
    Public DC4_ARROW1 As Integer
    Public DC4_DEFMODE As Integer
    Public DC4_FIREMODE As Integer
    Public DC4_GRIDBAR As Integer
    Public DC4_ICONHIGHLIGHT As Integer
    Public DC4_ICONS As Integer
    Public DC4_SMALLBARHORIZ As Integer
    Public DC4_TOPRIGHT As Integer
    Public DC4_TOPTAB As Integer
    Public DEFAULTCOUNTER As Integer
    Public DEFAULTCOUNTERBIG As Integer
    Public DEFAULTCOUNTERSMALL As Integer
    Public HEIGHTMAP_BEACH As Integer
    Public HEIGHTMAP_LINE1 As Integer
    Public HEIGHTMAP_LINE2 As Integer
    Public HEIGHTMAP_LINE3 As Integer
    Public HEIGHTMAP_SHADOW1 As Integer
    Public HEIGHTMAP_SHADOW2 As Integer
    Public HEIGHTMAP_SHADOW3 As Integer
    Public HEIGHTMAP_TRANS_LINE As Integer
    Public HEIGHTMAP_TRANS_SHADOW As Integer
    Public HEXICONS As Integer
    Public ICONAP1 As Integer
    Public ICONEN1 As Integer
    Public ICONEP As Integer
    Public ICONEX1 As Integer
    Public ICONEX1_VARIED As Integer
    Public ICONFLAG As Integer
    Public ICONHQPOW As Integer
    Public ICONIN1 As Integer
    Public ICONMO1 As Integer
    Public ICONRD1 As Integer
    Public ICONSTR As Integer
    Public ICONSU1 As Integer
    Public ICONSUP2 As Integer
    Public ICONSUPATT As Integer
    Public ICONSUPDEF As Integer
    Public ICONVIGOR As Integer
    Public MARCBOTBAR As Integer
    Public MARCCARD1A As Integer
    Public MARCCARD1B As Integer
    Public MARCCARD1C As Integer
    Public MARCCARD2A As Integer
    Public MARCCARD2B As Integer
    Public MARCCARD2C As Integer
    Public MARCCARD3A As Integer
    Public MARCCARD3B As Integer
    Public MARCCARD3C As Integer
    Public MARCCARD4A As Integer
    Public MARCCARD4B As Integer
    Public MARCCARD4C As Integer
    Public MARCCARD5A As Integer
    Public MARCCARD5B As Integer
    Public MARCCARD5C As Integer
    Public MARCCARD6A As Integer
    Public MARCCARD6B As Integer
    Public MARCCARD6C As Integer
    Public MARCLARGETAB As Integer
    Public MARCOPTSLOTS As Integer
    Public MARCSCOPE As Integer
    Public MARCTAB As Integer
    Public MARCTABBUTTON As Integer
    Public MINICARD As Integer
    Public MINICARDBIG As Integer
    Public SUPPLIESSYMBOL As Integer
    Public TRAFFIC1 As Integer
    Public TRAFFIC2 As Integer
    Public TRAFFIC3 As Integer
    Public TRAFFIC4 As Integer
    Public WARNINGTRIANGLE As Integer
    Public WHITEHEX As Integer
    ''' <summary>Sprite ids of the NATO symbols, by NATO number.</summary>
    Public NATO() As Integer = New Integer(-1) {}

    ' Action card frames by colour scheme 0..4, drawn as pictures rather than through BitmapStore ids
    Public CARD1 As Bitmap
    Public CARD2 As Bitmap
    Public CARD3 As Bitmap
    Public CARD4 As Bitmap
    Public CARD5 As Bitmap

    ' The 64-tile height-map sheets: SPRITE64(n1..n6) gives the tile for the pattern of the six
    ' neighbours (each 0 or 1); SHEETX/SHEETY give that tile's column and row (8 by 8).
    Public SPRITE64(1, 1, 1, 1, 1, 1) As Integer
    ''' <summary>
    ''' SHEETX(37) = 5 and SHEETY(37) = 4, so tile 37 sits at pixel 320,192 in a sheet of 64 x 48
    ''' cells; the 64 tiles fill the top 8 of the sheet's 12 rows.
    ''' </summary>
    Public SHEETX(63) As Integer
    Public SHEETY(63) As Integer

    Public Sub New()
        ' Assigned before anything else in the body, so any code reached from the later steps
        ' through TGame finds this game.
        TGame = Me
        ' Field initialisers, AppPath included, have already run by now, so the fonts folder path
        ' is complete; fonts are loaded before sprites and helpers.
        FontCol = MakeFontCollection()
        LoadSprites()
        For n1 As Integer = 0 To 1
            For n2 As Integer = 0 To 1
                For n3 As Integer = 0 To 1
                    For n4 As Integer = 0 To 1
                        For n5 As Integer = 0 To 1
                            For n6 As Integer = 0 To 1
                                ' Weights 1, 2, 4, 8, 16 and 32 make each of the 64 patterns a
                                ' distinct number from 0 to 63, so SHEETX and SHEETY cover every
                                ' one.
                                SPRITE64(n1, n2, n3, n4, n5, n6) = n1 + 2 * n2 + 4 * n3 + 8 * n4 + 16 * n5 + 32 * n6
                            Next
                        Next
                    Next
                Next
            Next
        Next
        For i As Integer = 0 To 63
            ' Row-major over 8 columns: i = 13 gives column 5, row 1.
            SHEETX(i) = i Mod 8
            SHEETY(i) = i \ 8
        Next
        EditObj = New EditClass(AppPath & "editobj.txt")
        ' The map's Delete key writes its logs into logs/ beside the program.
        IO.Directory.CreateDirectory(AppPath & "logs")
        ' The helpers from here on receive this game as owner, so they are made only after the
        ' fonts, sprites and tables are in place.
        HandyFunctionsObj = New HandyFunctionsclass(Me)
        ProcessingObj = New ProcessingClass(Me)
        EventRelatedObj = New EventRelatedClass(Me)
        ' A fresh 25 by 25 data set; CustomBitmapObj and DC2AIObj are made after it, and moving
        ' them above this line would hand them a game whose Data is still Nothing.
        Data = New DataClass(25, 25, False)
        CustomBitmapObj = New CustomBitmapClass(Me)
        ' NewAIObj, TempCombat, pbem3 and FormRef are not created here and stay Nothing until
        ' assigned.
        DC2AIObj = New DC2AIClass(Me)
    End Sub

    ''' <summary>
    ''' Registers the program's own sprites. The files are looked for under graphics/systemgraphics;
    ''' a missing one is a blank placeholder of the size given here (the normal size, sprite size 0).
    ''' </summary>
    Private Sub LoadSprites()
        ACTIONFRAME = Sprite("actionframe", 266, 200)
        ' Given a dark grey fill, as is MARCBOTBAR, while most sprites pass no fill and get the
        ' default Color value.
        BACKGROUND1BRADATRO = Sprite("background1bradatro", 1024, 768, Color.FromArgb(255, 40, 40, 40))
        COMBATART1 = Sprite("combatart1", 286, 110)
        COMBATART2 = Sprite("combatart2", 650, 95)
        ' One row of 32 px cells, one per preview code.
        COMBATICONS = Sprite("combaticons", 32 * 40, 32)
        ' 38 px counter frames at x 0 and 38, then 8 px meter cells from x 76 (big: 76 px frames, 17 px cells from x 153).
        DC4COUNTER = Sprite("dc4counter", 152, 80)
        DC4_ARROW1 = Sprite("dc4_arrow1", 54, 39)
        ' Icon cells of 34 x 36 down the left, at y 47, 93 and 139.
        DC4_DEFMODE = Sprite("dc4_defmode", 36, 176)
        DC4_FIREMODE = Sprite("dc4_firemode", 36, 176)
        ' 42 px cells in a row at y 87.
        DC4_GRIDBAR = Sprite("dc4_gridbar", 130, 130)
        DC4_ICONHIGHLIGHT = Sprite("dc4_iconhighlight", 42, 64)
        ' 42 x 32 cells by icon slot; the second row is the highlighted one.
        DC4_ICONS = Sprite("dc4_icons", 42 * 12, 64)
        DC4_SMALLBARHORIZ = Sprite("dc4_smallbarhoriz", 256, 32)
        DC4_TOPRIGHT = Sprite("dc4_topright", 72, 60)
        DC4_TOPTAB = Sprite("dc4_toptab", 200, 75)
        ' Blank counters are white, so that the colour tints of the counter routines show.
        DEFAULTCOUNTER = Sprite("defaultcounter", 38, 38, Color.White)
        DEFAULTCOUNTERBIG = Sprite("defaultcounterbig", 76, 76, Color.White)
        DEFAULTCOUNTERSMALL = Sprite("defaultcountersmall", 18, 18, Color.White)
        ' Height-map sheets: 8 columns and 12 rows of 64 x 48 hex cells.
        HEIGHTMAP_BEACH = Sprite("heightmap_beach", 512, 576)
        HEIGHTMAP_LINE1 = Sprite("heightmap_line1", 512, 576)
        HEIGHTMAP_LINE2 = Sprite("heightmap_line2", 512, 576)
        HEIGHTMAP_LINE3 = Sprite("heightmap_line3", 512, 576)
        HEIGHTMAP_SHADOW1 = Sprite("heightmap_shadow1", 512, 576)
        HEIGHTMAP_SHADOW2 = Sprite("heightmap_shadow2", 512, 576)
        HEIGHTMAP_SHADOW3 = Sprite("heightmap_shadow3", 512, 576)
        HEIGHTMAP_TRANS_LINE = Sprite("heightmap_trans_line", 512, 576)
        HEIGHTMAP_TRANS_SHADOW = Sprite("heightmap_trans_shadow", 512, 576)
        ' Used big: one row of 36 x 36 tiles 0 to 14.
        HEXICONS = Sprite("hexicons", 18 * 15, 18)
        ICONAP1 = Sprite("iconap1", 32, 44)
        ICONEN1 = Sprite("iconen1", 32, 44)
        ICONEP = Sprite("iconep", 32, 44)
        ICONEX1 = Sprite("iconex1", 32, 44)
        ' One 32 x 44 frame per experience band.
        ICONEX1_VARIED = Sprite("iconex1_varied", 32 * 10, 44)
        ICONFLAG = Sprite("iconflag", 32, 44)
        ICONHQPOW = Sprite("iconhqpow", 32, 44)
        ICONIN1 = Sprite("iconin1", 32, 44)
        ICONMO1 = Sprite("iconmo1", 32, 44)
        ICONRD1 = Sprite("iconrd1", 32, 44)
        ICONSTR = Sprite("iconstr", 32, 44)
        ICONSU1 = Sprite("iconsu1", 32, 44)
        ICONSUP2 = Sprite("iconsup2", 32, 44)
        ICONSUPATT = Sprite("iconsupatt", 32, 44)
        ICONSUPDEF = Sprite("iconsupdef", 32, 44)
        ICONVIGOR = Sprite("iconvigor", 32, 44)
        MARCBOTBAR = Sprite("marcbotbar", 1920, 150, Color.FromArgb(255, 40, 40, 40))
        ' Action card frames by colour scheme: A large 190 x 266, B medium 105 x 147, C small 33 x 46.
        ' Plain dark cards, since the card text is white.
        MARCCARD1A = Sprite("marccard1a", 190, 266, Color.FromArgb(255, 55, 50, 45))
        MARCCARD2A = Sprite("marccard2a", 190, 266, Color.FromArgb(255, 55, 50, 45))
        MARCCARD3A = Sprite("marccard3a", 190, 266, Color.FromArgb(255, 55, 50, 45))
        MARCCARD4A = Sprite("marccard4a", 190, 266, Color.FromArgb(255, 55, 50, 45))
        MARCCARD5A = Sprite("marccard5a", 190, 266, Color.FromArgb(255, 55, 50, 45))
        MARCCARD6A = Sprite("marccard6a", 190, 266, Color.FromArgb(255, 55, 50, 45))
        MARCCARD1B = Sprite("marccard1b", 105, 147, Color.FromArgb(255, 55, 50, 45))
        MARCCARD2B = Sprite("marccard2b", 105, 147, Color.FromArgb(255, 55, 50, 45))
        MARCCARD3B = Sprite("marccard3b", 105, 147, Color.FromArgb(255, 55, 50, 45))
        MARCCARD4B = Sprite("marccard4b", 105, 147, Color.FromArgb(255, 55, 50, 45))
        MARCCARD5B = Sprite("marccard5b", 105, 147, Color.FromArgb(255, 55, 50, 45))
        MARCCARD6B = Sprite("marccard6b", 105, 147, Color.FromArgb(255, 55, 50, 45))
        MARCCARD1C = Sprite("marccard1c", 33, 46, Color.FromArgb(255, 55, 50, 45))
        MARCCARD2C = Sprite("marccard2c", 33, 46, Color.FromArgb(255, 55, 50, 45))
        MARCCARD3C = Sprite("marccard3c", 33, 46, Color.FromArgb(255, 55, 50, 45))
        MARCCARD4C = Sprite("marccard4c", 33, 46, Color.FromArgb(255, 55, 50, 45))
        MARCCARD5C = Sprite("marccard5c", 33, 46, Color.FromArgb(255, 55, 50, 45))
        MARCCARD6C = Sprite("marccard6c", 33, 46, Color.FromArgb(255, 55, 50, 45))
        MARCLARGETAB = Sprite("marclargetab", 170, 40)
        ' 25 x 25 slot cells in a row.
        MARCOPTSLOTS = Sprite("marcoptslots", 130, 25)
        MARCSCOPE = Sprite("marcscope", 300, 75)
        ' Tab pieces: left edge, middle from x 10, right edge at x 170; rows from y 20.
        MARCTAB = Sprite("marctab", 186, 95)
        MARCTABBUTTON = Sprite("marctabbutton", 78, 33)
        MINICARD = Sprite("minicard", 8, 10)
        MINICARDBIG = Sprite("minicardbig", 16, 20)
        SUPPLIESSYMBOL = Sprite("suppliessymbol", 38, 38)
        ' Used big: 32 x 24.
        TRAFFIC1 = Sprite("traffic1", 16, 12)
        TRAFFIC2 = Sprite("traffic2", 16, 12)
        TRAFFIC3 = Sprite("traffic3", 16, 12)
        TRAFFIC4 = Sprite("traffic4", 16, 12)
        WARNINGTRIANGLE = Sprite("warningtriangle", 20, 18)
        WHITEHEX = Sprite("whitehex", 64, 48)
        ' Resized from the empty array to 100 slots, 0 to 99.
        ReDim NATO(99)
        For i As Integer = 0 To 99
            ' File names run from nato0 to nato99 without padding, e.g. nato7.png; each symbol is
            ' 38 x 19, half the height of a 38 px counter.
            NATO(i) = Sprite("nato" & i.ToString, 38, 19)
        Next
        ' Classic card faces: plain light cards under black text.
        CARD1 = BitmapStore.GetBitmap(Sprite("card1", 300, 450, Color.FromArgb(255, 225, 215, 190)), 0)
        CARD2 = BitmapStore.GetBitmap(Sprite("card2", 300, 450, Color.FromArgb(255, 225, 215, 190)), 0)
        CARD3 = BitmapStore.GetBitmap(Sprite("card3", 300, 450, Color.FromArgb(255, 225, 215, 190)), 0)
        CARD4 = BitmapStore.GetBitmap(Sprite("card4", 300, 450, Color.FromArgb(255, 225, 215, 190)), 0)
        CARD5 = BitmapStore.GetBitmap(Sprite("card5", 300, 450, Color.FromArgb(255, 225, 215, 190)), 0)
    End Sub

    Private Function Sprite(ByVal name As String, ByVal w As Integer, ByVal h As Integer, Optional ByVal fill As Color = Nothing) As Integer
        ' Joins the name into graphics/systemgraphics/<name>.png under AppPath and returns the id
        ' BitmapStore.AddFile gives; an omitted fill passes the default Color value through
        ' unchanged.
        Return BitmapStore.AddFile(AppPath & "graphics/systemgraphics/" & name & ".png", w, h, True, fill)
    End Function

    ''' <summary>The fonts in the program's fonts folder when it holds at least two, else the installed fonts.</summary>
    Private Function MakeFontCollection() As Text.FontCollection
        ' The private collection is kept only if it ends with at least two families, since
        ' Families(1) must exist for the counter font.
        Dim pfc As New Text.PrivateFontCollection()
        Dim folder As String = AppPath & "fonts"
        ' A missing fonts folder skips loading and leads straight to the fallback below.
        If IO.Directory.Exists(folder) Then
            Dim files As New List(Of String)(IO.Directory.GetFiles(folder))
            ' Sorted case-insensitively, so fonts are added in the same order whatever order the
            ' file system lists them in.
            files.Sort(StringComparer.OrdinalIgnoreCase)
            For Each f As String In files
                ' Lower-cased so that .TTF and .OTF files count too; any other file in the folder
                ' is ignored.
                Dim ext As String = IO.Path.GetExtension(f).ToLowerInvariant()
                If ext = ".ttf" Or ext = ".otf" Then pfc.AddFontFile(f)
            Next
        End If
        ' Two files of the same family count as one family, so two font files can still fail this
        ' test.
        If pfc.Families.Length >= 2 Then Return pfc
        ' The unused private collection is disposed before falling back to the installed fonts,
        ' whose second family then serves as Families(1).
        pfc.Dispose()
        Return New Text.InstalledFontCollection()
    End Function
End Class
