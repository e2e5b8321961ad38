Imports System.IO

Public Class CinematicsScreenClass
    Inherits ScreenClass

    Private lasttime As Date = Now
    Private lastfadetime As Date
    Private pagespeed As Integer = 500
    Private fadespeed As Integer
    Private pagenr, lastpagenr, fadenr As Integer
    Private fadeFrameCap As Integer = 14
    Private bmp, lastbmp As Bitmap

    Sub New(ByRef tGame As GameClass, tformref As Form1)
        MyBase.new(tGame, -1, tformref)

        ' Milliseconds between fade steps, longer on wider screens. At width 2560 (30 ms) the 13
        ' steps take at least 390 ms, and at 1920 (10 ms) at least 130 ms.
        fadespeed = 10
        If Game.RealScreenWidth > 2620 Then
            fadespeed = 60
        ElseIf Game.RealScreenWidth > 1920 Then
            fadespeed = 30
        End If

        ' Starts before the first page so the first page change, after 500 ms, loads page 0.
        ' lastpagenr must match the highest page drawn in Paint.
        pagenr = -1
        lastpagenr = 20

        If Game.EditObj.IntroSoundOn Then
            PlayEventBackground(Game.AppPath & "sound/" & Game.ModOpeningSoundtrack, Game.EditObj)
        End If

        loadPageStuff(pagenr)
    End Sub

    Public Overrides Function Paint(Optional onlyToolTip As Boolean = False) As Bitmap

        Dim g As Graphics = Graphics.FromImage(OwnBackground)

        Dim y1, sizex, sizey As Integer
        Dim tx, ty As Integer

        If Not IsNothing(bmp) Then

            sizex = Game.ScreenWidth
            sizey = Game.ScreenHeight

            ' y1 is the width of a 16:9 picture at screen height and x1 its height at screen
            ' width. Each gets one extra pixel, the short side is scaled up until the rectangle
            ' covers the screen, and any overflow beyond one pixel is split between both edges. At
            ' 1920x1080 this gives 1921x1081 at 0,0, with the spare pixel cut off at right and
            ' bottom.
            y1 = 1.7777777777777777 * sizey
            Dim x1 As Integer = 0.5625 * sizex

            sizex = y1 + 1
            sizey = x1 + 1
            If sizex < Game.ScreenWidth Then
                sizey = sizey * (Game.ScreenWidth / sizex)
                sizex = Game.ScreenWidth
            End If
            If sizey < Game.ScreenHeight Then
                sizex = sizex * (Game.ScreenHeight / sizey)
                sizey = Game.ScreenHeight
            End If
            If sizex > Game.ScreenWidth + 1 Then
                tx -= (sizex - Game.ScreenWidth) / 2
            End If
            If sizey > Game.ScreenHeight + 1 Then
                ty -= (sizey - Game.ScreenHeight) / 2
            End If

            ' The crossfade runs while fadenr is 1 to 13. The old picture is drawn opaque and the
            ' new one goes over it at alpha fadenr/14, so 7/14 = 0.5 is halfway. From 14 on only
            ' the new picture is drawn. The first picture has no lastbmp, so it appears without a
            ' fade.
            If Not IsNothing(lastbmp) And fadenr >= 1 And fadenr < fadeFrameCap Then
                ' The source is always the top-left 1920x1080, so the pictures are expected to be
                ' at least that size.
                DrawMod.DrawSimplePart2(g, lastbmp, New Rectangle(0, 0, 1920, 1080), New Rectangle(tx, ty, sizex, sizey))
                DrawMod.DrawSimplePartAlpha(g, bmp, New Rectangle(0, 0, 1920, 1080), New Rectangle(tx, ty, sizex, sizey), fadenr / fadeFrameCap)
            Else
                DrawMod.DrawSimplePart2(g, bmp, New Rectangle(0, 0, 1920, 1080), New Rectangle(tx, ty, sizex, sizey))
            End If
        Else
            g.Clear(Color.Black)
        End If

        ' Captions are laid out for a 768-pixel band centred vertically. At height 1080, texty is
        ' 156 + 120 = 276.
        Dim texty As Integer = (Game.ScreenHeight - 768) / 2 + 120

        ' Page durations in milliseconds are set here while drawing. HandleTimer times each page
        ' with the value from the most recent Paint, so a page that has not been painted yet runs
        ' on the previous page's duration.
        If pagenr = 0 Then
            pagespeed = 500
        End If
        If pagenr = 1 Then
            pagespeed = 2000
        End If
        '05SU - Before Typhoon
        If pagenr = 2 Then
            introText(g, "After months of relentless fighting", 2, texty + 0)
            introText(g, "The Wehrmacht has marched deep into the USSR", 2, texty + 90)
            pagespeed = 2500
        End If
        If pagenr = 3 Then
            introText(g, "After months of relentless fighting", 2, texty + 0)
            introText(g, "The Wehrmacht has marched deep into the USSR", 2, texty + 90)
            introText(g, "Tired and weathered, but...", 2, texty + 180)
            introText(g, "victorious!", 3, texty + 260, 1)
            pagespeed = 4500
        End If

        If pagenr = 4 Then
            pagespeed = 2500
        End If
        '11AU - Start of Typhoon
        If pagenr = 5 Then
            introText(g, "Autumn 1941", 1, texty + 0, 1)
            introText(g, "Army Group Center is ordered to attack once more", 2, texty + 60)
            pagespeed = 2500
        End If
        If pagenr = 6 Then
            introText(g, "Autumn 1941", 1, texty + 0, 1)
            introText(g, "Army Group Center is ordered to attack once more", 2, texty + 60)
            introText(g, "codename", 1, texty + 165 + 30)
            introText(g, "Operation TYPHOON", 3, texty + 205 + 30)
            pagespeed = 5000
        End If

        If pagenr = 7 Then
            pagespeed = 2500
        End If
        '11AU - Start of Typhoon, progress 1
        If pagenr = 8 Then
            introText(g, "Typhoon gave early victories", 2, texty + 0)
            introText(g, "Vyazma, Bryansk, encirclements...", 2, texty + 70)
            pagespeed = 2500
        End If
        If pagenr = 9 Then
            introText(g, "Typhoon gave early victories", 2, texty + 0)
            introText(g, "Vyazma, Bryansk, encirclements...", 2, texty + 70)
            introText(g, "shattered Soviet armies......", 2, texty + 140 + 70, 1)
            pagespeed = 5000
        End If

        If pagenr = 10 Then
            pagespeed = 2500
        End If
        '10OC - Start of Typhoon, progress 2
        If pagenr = 11 Then
            introText(g, "But autumn rain, Rasputitsa", 2, texty + 0, 1)
            introText(g, "leads to logistical nightmares", 2, texty + 70 + 50)
            introText(g, "The Red Army grows too strong...", 2, texty + 140 + 50)
            pagespeed = 3000
        End If
        If pagenr = 12 Then
            introText(g, "But autumn rain, Rasputitsa", 2, texty + 0, 1)
            introText(g, "leads to logistical nightmares", 2, texty + 70 + 50)
            introText(g, "The Red Army grows too strong...", 2, texty + 140 + 50)
            introText(g, "Moscow seems too far", 3, texty + 265 + 50, 1)
            pagespeed = 5500
        End If

        If pagenr = 13 Then
            pagespeed = 2500
        End If
        '20OC - Start of Typhoon, progress 3
        If pagenr = 14 Then
            introText(g, "But then the ground freezes over...", 2, texty + 0)
            introText(g, "There is one more chance!", 2, texty + 70)
            pagespeed = 2500
        End If
        If pagenr = 15 Then
            introText(g, "But then the ground freezes over...", 2, texty + 0)
            introText(g, "There is one more chance!", 2, texty + 70)
            introText(g, "Panzer Groups start rolling forward again.", 2, texty + 200)
            introText(g, "A final push towards victory!", 2, texty + 340, 1)
            pagespeed = 5000
        End If

        If pagenr = 16 Then
            pagespeed = 2500
        End If
        '02NO - Start of Typhoon, progress 4
        If pagenr = 17 Then
            introText(g, "The spires of the Kremlin appear on the horizon", 2, texty + 0)
            pagespeed = 2000
        End If
        If pagenr = 18 Then
            introText(g, "The spires of the Kremlin appear on the horizon", 2, texty + 0)
            introText(g, "A fight against impossible odds...", 2, texty + 70)
            pagespeed = 2000
        End If
        If pagenr = 19 Then
            introText(g, "The spires of the Kremlin appear on the horizon", 2, texty + 0)
            introText(g, "A fight against impossible odds...", 2, texty + 70)
            introText(g, "It's the time of the...", 1, texty + 210)
            pagespeed = 2500
        End If
        If pagenr = 20 Then
            introText(g, "The spires of the Kremlin appear on the horizon", 2, texty + 0)
            introText(g, "A fight against impossible odds...", 2, texty + 70)
            introText(g, "It's the time of the...", 1, texty + 210)
            introText(g, "Twilight in the East", 3, texty + 260, 2)
            pagespeed = 4500
        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBackground

    End Function

    ''' <summary>
    ''' mode picks the font (1 small, 2 medium, 3 large); any other value draws nothing. In modes 1
    ''' and 2, opt1 = 1 draws black text on a white box instead of white text with shadows. Text is
    ''' centred on the screen's middle column, and plusy is added to a base of 30, plus another 30
    ''' in modes 2 and 3.
    ''' </summary>
    Sub introText(ByRef g As Graphics, s As String, mode As Integer, plusy As Integer, Optional opt1 As Integer = 0)

        Dim mx As Integer = Game.ScreenWidth / 2
        Dim my As Integer = Game.ScreenHeight / 2

        Dim ofx As Integer = 3
        Dim ofy As Integer = 30

        Dim ofx5, ofx7 As Integer
        Dim dst As Integer = 3
        ofx5 = 5
        Dim dst5 As Integer = 5
        ofx7 = 7
        Dim dst7 As Integer = 7

        If mode = 1 Then
            ofy += plusy
            Dim siz As SizeF = g.MeasureString(s, Game.introfont1b)
            If opt1 = 1 Then
                DrawBlock(g, mx + ofx - (10 + siz.Width / 2), ofy + 3, siz.Width + 16, siz.Height - 14, 255, 255, 255, 228)
                DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont1b, mx, ofy, Color.FromArgb(255, 0, 0, 0))
            Else
                DrawBlock(g, mx + ofx - (10 + siz.Width / 2), ofy + 3, siz.Width + 16, siz.Height - 14, 0, 0, 0, 128)
                DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont1b, mx + ofx, ofy, Color.FromArgb(98, 0, 0, 0))
                DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont1b, mx, ofy + dst, Color.FromArgb(98, 0, 0, 0))
                DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont1b, mx + ofx, ofy + dst, Color.FromArgb(98, 0, 0, 0))
                ' Shadow copies go first and the white text last so it stays on top, here and in
                ' the other modes.
                DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont1b, mx - 1, ofy - 1, Color.FromArgb(255, 0, 0, 0))
                DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont1b, mx, ofy, Color.FromArgb(255, 255, 255, 255))
            End If
        ElseIf mode = 2 Then
            ofy += 30
            ofy += plusy
            Dim siz As SizeF = g.MeasureString(s, Game.introfont2b)
            If opt1 = 1 Then
                DrawBlock(g, mx + ofx5 - (10 + siz.Width / 2), ofy + 6, siz.Width + 20, siz.Height - 20, 255, 255, 255, 228)
                DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, mx, ofy, Color.FromArgb(255, 0, 0, 0))
            Else
                DrawBlock(g, mx + ofx5 - (10 + siz.Width / 2), ofy + 6, siz.Width + 20, siz.Height - 20, 0, 0, 0, 128)
                DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, mx + ofx5, ofy, Color.FromArgb(78, 0, 0, 0))
                DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, mx, ofy + dst5, Color.FromArgb(78, 0, 0, 0))
                DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, mx + ofx5, ofy + dst5, Color.FromArgb(78, 0, 0, 0))
                DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, mx + ofx, ofy, Color.FromArgb(126, 0, 0, 0))
                DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, mx, ofy + dst, Color.FromArgb(128, 0, 0, 0))
                DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, mx + ofx, ofy + dst, Color.FromArgb(126, 0, 0, 0))
                DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, mx - 1, ofy - 1, Color.FromArgb(255, 0, 0, 0))
                DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, mx, ofy, Color.FromArgb(255, 255, 255, 255))
            End If
        ElseIf mode = 3 Then
            ofy += 30
            ofy += plusy
            Dim siz As SizeF = g.MeasureString(s, Game.introfont3)
            ' opt1 below 1 gives red, 2 gives cyan, and anything else, including 1, gives black.
            If opt1 < 1 Then    'red
                DrawBlock(g, mx + ofx7 - (15 + siz.Width / 2), ofy + 6, siz.Width + 20, siz.Height - 32, 100, 0, 0, 128)
            ElseIf opt1 = 2 Then    'cyan
                DrawBlock(g, mx + ofx7 - (15 + siz.Width / 2), ofy + 6, siz.Width + 20, siz.Height - 32, 0, 100, 100, 128)
            Else    'normal black
                DrawBlock(g, mx + ofx7 - (15 + siz.Width / 2), ofy + 6, siz.Width + 20, siz.Height - 32, 0, 0, 0, 128)
            End If

            DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, mx + ofx7, ofy, Color.FromArgb(68, 0, 0, 0))
            DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, mx, ofy + dst7, Color.FromArgb(68, 0, 0, 0))
            DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, mx + ofx7, ofy + dst7, Color.FromArgb(68, 0, 0, 0))
            DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, mx + ofx5, ofy, Color.FromArgb(122, 0, 0, 0))
            DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, mx, ofy + dst5, Color.FromArgb(122, 0, 0, 0))
            DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, mx + ofx5, ofy + dst5, Color.FromArgb(122, 0, 0, 0))
            DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, mx + ofx, ofy, Color.FromArgb(189, 0, 0, 0))
            DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, mx, ofy + dst, Color.FromArgb(189, 0, 0, 0))
            DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, mx + ofx, ofy + dst, Color.FromArgb(189, 0, 0, 0))
            DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, mx - 1, ofy - 1, Color.FromArgb(255, 0, 0, 0))
            DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, mx, ofy, Color.FromArgb(255, 255, 255, 255))
        End If

    End Sub

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim ts As TimeSpan
        Dim dt As Date
        Dim tmp As New ScreenReturnClass
        Game.FormRef.Timer1.Interval = 1    '1 = best quality at 1080p, otherwise flickering

        dt = Now

        ts = dt.Subtract(lasttime)

        ' Only the Seconds and Milliseconds parts are summed and whole minutes are dropped, so
        ' pagespeed and fadespeed must stay below 60000. A 61.2 second gap reads as 1200.
        If (ts.Milliseconds + ts.Seconds * 1000) > pagespeed Then
            ' After the last page has run its duration, both bitmaps are released as the screen
            ' changes.
            If pagenr >= lastpagenr Then
                tmp.NewScreen = 12
                unloadAnyStuff()
            Else
                pagenr += 1

                ' Restarting the fade clock with the page keeps the first fade step a full
                ' fadespeed away.
                lastfadetime = Now
                loadPageStuff(pagenr)
            End If

            lasttime = Now
            tmp.flag = True
        End If

        ts = dt.Subtract(lastfadetime)
        If (ts.Milliseconds + ts.Seconds * 1000) > fadespeed Then

            lastfadetime = Now
            fadenr += 1
            tmp.flag = True
        End If

        Return tmp
    End Function

    ''' <summary>
    ''' Any button anywhere ends the whole slideshow at once, not just the current page.
    ''' </summary>
    Public Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As ScreenReturnClass

        Dim tmp2 As New ScreenReturnClass

        tmp2.NewScreen = 12
        tmp2.flag = True

        unloadAnyStuff()

        Return tmp2

    End Function

    Public Overrides Function HandleKeyPress(nr As Integer) As ScreenReturnClass

        Dim tmp As New WindowReturnClass
        Dim tmp2 As New ScreenReturnClass

        Try
            ' 27 is Escape and 32 is Space; any other key leaves the slideshow running.
            If nr = 27 Or nr = 32 Then
                tmp2.NewScreen = 12
                tmp2.flag = True
                unloadAnyStuff()
                Return tmp2
            End If
        Catch

        End Try

        Return tmp2

    End Function

    Sub unloadAnyStuff()

        If Not IsNothing(bmp) Then
            bmp.Dispose()
            bmp = Nothing
        End If
        If Not IsNothing(lastbmp) Then
            lastbmp.Dispose()
            lastbmp = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Only these pages change the picture; every other page keeps the current one and only changes
    ''' the captions. Page -1, used by the constructor, loads nothing, so the screen stays black for
    ''' the first 500 ms.
    ''' </summary>
    Sub loadPageStuff(nr As Integer)
        If nr = 0 Then
            loadSpecificBmp(Game.AppPath & "intrographics/east0.jpg")
        End If
        If nr = 1 Then
            loadSpecificBmp(Game.AppPath & "intrographics/east1.jpg")
        End If
        If nr = 7 Then
            loadSpecificBmp(Game.AppPath & "intrographics/east2.jpg")
        End If
        If nr = 13 Then
            loadSpecificBmp(Game.AppPath & "intrographics/east3.jpg")
        End If
        If nr = 16 Then
            loadSpecificBmp(Game.AppPath & "graphics/eastmodgraphics/cat1/background4marc.png")
        End If
    End Sub

    Sub loadSpecificBmp(s As String)

        If Not IsNothing(lastbmp) Then
            lastbmp.Dispose()
            lastbmp = Nothing
        End If
        If Not IsNothing(bmp) Then
            ' The outgoing picture is copied to lastbmp before it is disposed so Paint can fade
            ' from it. The older lastbmp is disposed first, so at most two pictures are held.
            lastbmp = bmp.Clone
            bmp.Dispose()
            bmp = Nothing
        End If

        ' Image.FromStream needs its stream for the image's whole life, so the picture is copied
        ' into a new premultiplied-alpha bitmap before the stream is closed. A missing file throws
        ' here, after bmp has already been released.
        Dim fs1 As New FileStream(s, FileMode.Open, FileAccess.Read)
        Dim g As Graphics
        Dim temp1 As Bitmap = Image.FromStream(fs1)
        Dim tmp As New Bitmap(temp1.Width, temp1.Height, Imaging.PixelFormat.Format32bppPArgb)
        g = Graphics.FromImage(tmp)
        g.DrawImage(temp1, New Rectangle(0, 0, temp1.Width, temp1.Height))
        g.Dispose()
        g = Nothing

        tmp.SetResolution(DPIx, DPIy)

        fs1.Close()
        fs1.Dispose()
        fs1 = Nothing
        temp1.Dispose()
        temp1 = Nothing
        bmp = tmp
        ' Restarts the crossfade for the new picture.
        fadenr = 1

    End Sub


End Class
