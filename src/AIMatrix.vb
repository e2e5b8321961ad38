''' <summary>
''' An Integer value per hex of a computer-player box: Value(x, y) for x 0..Width, y 0..Height
''' (last indices). The box starts at map hex (Left, Top); a map-sized matrix has Left = Top = 0.
''' </summary>
<Serializable()> Public Class AIMatrix
    <NonSerialized()> Public ai As DC2AIClass
    Public Width As Integer
    Public Height As Integer
    Public Top As Integer
    Public Left As Integer
    Public Value(,) As Integer

    ''' <summary>A matrix the size of map 0.</summary>
    Public Sub New(ByVal tai As DC2AIClass)
        Me.New(tai, tai.game.Data.MapObj(0).MapWidth, tai.game.Data.MapObj(0).MapHeight, 0, 0)
    End Sub

    ''' <summary>twidth and theight are the last indices; (tleft, ttop) is the box's first map hex.</summary>
    Public Sub New(ByVal tai As DC2AIClass, ByVal twidth As Integer, ByVal theight As Integer, ByVal ttop As Integer, ByVal tleft As Integer)
        ai = tai
        Width = twidth
        Height = theight
        Top = ttop
        Left = tleft
        ReDim Value(twidth, theight)
    End Sub

    Public Function Clone() As AIMatrix
        Dim t As New AIMatrix(ai, Width, Height, Top, Left)
        t.Value = CType(Value.Clone, Integer(,))
        Return t
    End Function

    ' ---- Setting values ----

    Public Sub SetAllValuesTo(ByVal tvalue As Integer)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                Value(x, y) = tvalue
            Next
        Next
    End Sub

    ''' <summary>Every value other than keepValue becomes tvalue.</summary>
    Public Sub SetAllValuesNotValueXTo(ByVal tvalue As Integer, ByVal keepValue As Integer)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                If Value(x, y) <> keepValue Then Value(x, y) = tvalue
            Next
        Next
    End Sub

    ''' <summary>Every value above limit becomes tvalue.</summary>
    Public Sub SetAllValuesHigherThenXTo(ByVal limit As Integer, ByVal tvalue As Integer)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                If Value(x, y) > limit Then Value(x, y) = tvalue
            Next
        Next
    End Sub

    ''' <summary>Every hex where mask holds maskValue becomes tvalue.</summary>
    Public Sub SetAllValuesToWithMask(ByVal tvalue As Integer, ByVal mask As AIMatrix, ByVal maskValue As Integer)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                If mask.Value(x, y) = maskValue Then Value(x, y) = tvalue
            Next
        Next
    End Sub

    ''' <summary>Every value equal to fromValue becomes toValue.</summary>
    Public Sub SetValueXToValueY(ByVal fromValue As Integer, ByVal toValue As Integer)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                If Value(x, y) = fromValue Then Value(x, y) = toValue
            Next
        Next
    End Sub

    Public Sub SetAllValuesSubtractWith(ByVal amount As Integer)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                Value(x, y) -= amount
            Next
        Next
    End Sub

    Public Sub MultiplyAllValues(ByVal factor As Single)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                Value(x, y) = CInt(Value(x, y) * factor)
            Next
        Next
    End Sub

    ''' <summary>Scales the values so that the highest becomes 100. Nothing changes when no value is above 0.</summary>
    Public Sub Percentify()
        Dim highest As Integer = 0
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                If Value(x, y) > highest Then highest = Value(x, y)
            Next
        Next
        If highest <= 0 Then Exit Sub
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                Value(x, y) = CInt(CLng(Value(x, y)) * 100 / highest)
            Next
        Next
    End Sub

    ''' <summary>Every hex where mask holds maskValue becomes 0. Every caller passes -1 for tunused; no caller shows another use.</summary>
    Public Sub RemoveValuesByMask(ByVal mask As AIMatrix, ByVal maskValue As Integer, Optional ByVal tunused As Integer = -1)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                If mask.Value(x, y) = maskValue Then Value(x, y) = 0
            Next
        Next
    End Sub

    ''' <summary>Every hex where mask does not hold maskValue becomes 0.</summary>
    Public Sub RemoveValuesByNotMask(ByVal mask As AIMatrix, ByVal maskValue As Integer)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                If mask.Value(x, y) <> maskValue Then Value(x, y) = 0
            Next
        Next
    End Sub

    ''' <summary>Takes percentMatrix.Value(x, y) out of scale off each value: 25 of 100 leaves three quarters.</summary>
    Public Sub RemoveValueByPercentage(ByVal percentMatrix As AIMatrix, ByVal scale As Integer)
        If scale <= 0 Then Exit Sub
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                Dim p As Integer = Math.Max(0, Math.Min(scale, percentMatrix.Value(x, y)))
                Value(x, y) = CInt(CLng(Value(x, y)) * (scale - p) / scale)
            Next
        Next
    End Sub

    ' ---- Combining matrices ----

    ''' <summary>Adds source.Value(x, y) * factor; source has the same box.</summary>
    Public Sub AddValue(ByVal source As AIMatrix, ByVal factor As Single)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                Value(x, y) += CInt(source.Value(x, y) * factor)
            Next
        Next
    End Sub

    ''' <summary>Adds source's value at the same map hex times factor; source is a larger matrix (map-sized, or starting at or before this box).</summary>
    Public Sub AddValueFromBigger(ByVal source As AIMatrix, ByVal factor As Single)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                Value(x, y) += CInt(source.Value(x + Left - source.Left, y + Top - source.Top) * factor)
            Next
        Next
    End Sub

    ''' <summary>Copies the map values of m into this matrix (at map hex x + Left, y + Top).</summary>
    Public Sub MapMatrix2import(ByVal m As MapMatrix2)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                If x + Left <= m.Value.GetUpperBound(0) AndAlso y + Top <= m.Value.GetUpperBound(1) Then
                    Value(x, y) = m.Value(x + Left, y + Top)
                End If
            Next
        Next
    End Sub

    ''' <summary>Copies this matrix into the map values of m (at map hex x + Left, y + Top).</summary>
    Public Sub MapMatrix2export(ByVal m As MapMatrix2)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                If x + Left <= m.Value.GetUpperBound(0) AndAlso y + Top <= m.Value.GetUpperBound(1) Then
                    m.Value(x + Left, y + Top) = Value(x, y)
                End If
            Next
        Next
    End Sub

    ' ---- Neighbours ----

    ''' <summary>Map column of matrix column x; on a looped map a box may run past MapWidth.</summary>
    Private Function MapX(ByVal x As Integer) As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim tx As Integer = x + Left
        If map.MapLoop Then
            While tx > map.MapWidth
                tx -= map.MapWidth + 1
            End While
        End If
        Return tx
    End Function

    ''' <summary>Neighbour of map hex (x, y) on side dir (0 to 5), from ai.TempHexNeighbour when it is built for this map.</summary>
    Friend Shared Function MapNeighbour(ByVal tai As DC2AIClass, ByVal x As Integer, ByVal y As Integer, ByVal dir As Integer) As Coordinate
        Dim map As MapClass = tai.game.Data.MapObj(0)
        Dim t(,,) As Coordinate = tai.TempHexNeighbour
        If Not t Is Nothing AndAlso t.GetUpperBound(0) = map.MapWidth AndAlso t.GetUpperBound(1) = map.MapHeight Then Return t(x, y, dir)
        Return tai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir + 1)
    End Function

    ''' <summary>Neighbour of matrix hex (x, y) on side dir (0 to 5) in matrix coordinates; onmap is False outside the box.</summary>
    Private Function Neighbour(ByVal x As Integer, ByVal y As Integer, ByVal dir As Integer) As Coordinate
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim c As Coordinate
        Dim mx As Integer = MapX(x)
        If mx < 0 Or mx > map.MapWidth Or y + Top < 0 Or y + Top > map.MapHeight Then Return c
        c = MapNeighbour(ai, mx, y + Top, dir)
        If Not c.onmap Then Return c
        c.x -= Left
        If map.MapLoop And c.x < 0 Then c.x += map.MapWidth + 1
        c.y -= Top
        c.onmap = c.x >= 0 And c.x <= Width And c.y >= 0 And c.y <= Height
        Return c
    End Function

    Private Function Hex(ByVal x As Integer, ByVal y As Integer) As HexClass
        Return ai.game.Data.MapObj(0).HexObj(MapX(x), y + Top)
    End Function

    Private Function IsSea(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return ai.game.Data.LandscapeTypeObj(Hex(x, y).LandscapeType).IsSea
    End Function

    ' ---- Expanding values over neighbouring hexes ----
    ' In every Expand member the Boolean named noSea keeps the spread off sea hexes.

    ''' <summary>
    ''' Spreads the values of the source hexes over the target hexes, nearest source first, up to
    ''' range steps. stepCost gives the steps needed to enter a hex (0 = cannot). A reached target
    ''' gets result(source value, steps).
    ''' </summary>
    Private Sub Spread(ByVal range As Integer, ByVal isSource As Func(Of Integer, Integer, Boolean), ByVal isTarget As Func(Of Integer, Integer, Boolean), ByVal stepCost As Func(Of Integer, Integer, Integer, Integer, Integer, Integer), ByVal result As Func(Of Integer, Integer, Integer))
        Dim steps(Width, Height) As Integer
        Dim origin(Width, Height) As Integer
        Dim target(Width, Height) As Boolean
        Dim buckets As New List(Of List(Of Point))
        buckets.Add(New List(Of Point))
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                steps(x, y) = Integer.MaxValue
                If isSource(x, y) Then
                    steps(x, y) = 0
                    origin(x, y) = Value(x, y)
                    buckets(0).Add(New Point(x, y))
                ElseIf isTarget(x, y) Then
                    target(x, y) = True
                End If
            Next
        Next
        Dim s As Integer = 0
        While s < buckets.Count
            For Each p As Point In buckets(s)
                If steps(p.X, p.Y) <> s Then Continue For
                For d As Integer = 0 To 5
                    Dim n As Coordinate = Neighbour(p.X, p.Y, d)
                    If Not n.onmap OrElse Not target(n.x, n.y) Then Continue For
                    Dim c As Integer = stepCost(p.X, p.Y, n.x, n.y, d)
                    If c <= 0 OrElse s + c > range OrElse s + c >= steps(n.x, n.y) Then Continue For
                    steps(n.x, n.y) = s + c
                    origin(n.x, n.y) = origin(p.X, p.Y)
                    While buckets.Count <= s + c
                        buckets.Add(New List(Of Point))
                    End While
                    buckets(s + c).Add(New Point(n.x, n.y))
                Next
            Next
            s += 1
        End While
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                If target(x, y) AndAlso steps(x, y) <> Integer.MaxValue Then Value(x, y) = result(origin(x, y), steps(x, y))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Spreads values step by step up to range steps; a hex takes an offered value only when it is
    ''' higher than its own (offer(value, fromX, fromY, toX, toY, dir), 0 or less = none).
    ''' </summary>
    Private Sub SpreadMax(ByVal range As Integer, ByVal offer As Func(Of Integer, Integer, Integer, Integer, Integer, Integer, Integer))
        Dim active As New List(Of Point)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                If Value(x, y) > 0 Then active.Add(New Point(x, y))
            Next
        Next
        For s As Integer = 1 To range
            If active.Count = 0 Then Exit For
            Dim newValue(,) As Integer = CType(Value.Clone, Integer(,))
            Dim changed As New List(Of Point)
            For Each p As Point In active
                For d As Integer = 0 To 5
                    Dim n As Coordinate = Neighbour(p.X, p.Y, d)
                    If Not n.onmap Then Continue For
                    Dim v As Integer = offer(Value(p.X, p.Y), p.X, p.Y, n.x, n.y, d)
                    If v > 0 AndAlso v > newValue(n.x, n.y) Then
                        If newValue(n.x, n.y) = Value(n.x, n.y) Then changed.Add(New Point(n.x, n.y))
                        newValue(n.x, n.y) = v
                    End If
                Next
            Next
            Value = newValue
            active = changed
        Next
    End Sub

    ''' <summary>Empty (0) hexes within range of a value below maxValue get that value plus the steps taken.</summary>
    Public Sub ExpandAndAddValueForAnyRegime(ByVal range As Integer, ByVal noSea As Boolean, ByVal maxValue As Integer, ByVal tunused As Boolean)
        Spread(range, Function(x, y) Value(x, y) <> 0 And Value(x, y) < maxValue, Function(x, y) Value(x, y) = 0 AndAlso Not (noSea AndAlso IsSea(x, y)), Function(fx, fy, tx, ty, d) 1, Function(v, s) v + s)
    End Sub

    ''' <summary>As ExpandAndAddValueForAnyRegime, entering only hexes where mask is not 0.</summary>
    Public Sub ExpandAndAddValueForAnyRegimeMask(ByVal range As Integer, ByVal mask As AIMatrix, ByVal noSea As Boolean, ByVal maxValue As Integer, ByVal tunused As Boolean)
        Spread(range, Function(x, y) Value(x, y) <> 0 And Value(x, y) < maxValue, Function(x, y) Value(x, y) = 0 AndAlso mask.Value(x, y) <> 0 AndAlso Not (noSea AndAlso IsSea(x, y)), Function(fx, fy, tx, ty, d) 1, Function(v, s) v + s)
    End Sub

    ''' <summary>Every value, however high, spreads into empty hexes as value plus steps.</summary>
    Public Sub ExpandAllNonZeroValuesForAnyRegime(ByVal range As Integer)
        Spread(range, Function(x, y) Value(x, y) <> 0, Function(x, y) Value(x, y) = 0, Function(fx, fy, tx, ty, d) 1, Function(v, s) v + s)
    End Sub

    ''' <summary>Empty hexes get value plus steps, spreading only between hexes of the same map regime.</summary>
    Public Sub ExpandAndAddValueForSameRegime(ByVal range As Integer)
        Spread(range, Function(x, y) Value(x, y) <> 0, Function(x, y) Value(x, y) = 0, Function(fx, fy, tx, ty, d) If(Hex(fx, fy).Regime = Hex(tx, ty).Regime, 1, 0), Function(v, s) v + s)
    End Sub

    ''' <summary>Empty hexes get value plus steps, spreading only between hexes of the same value in owner.</summary>
    Public Sub ExpandAndAddValueForSameOwner(ByVal range As Integer, ByVal owner As AIMatrix)
        Spread(range, Function(x, y) Value(x, y) <> 0, Function(x, y) Value(x, y) = 0, Function(fx, fy, tx, ty, d) If(owner.Value(fx, fy) = owner.Value(tx, ty), 1, 0), Function(v, s) v + s)
    End Sub

    ''' <summary>As ExpandAndAddValueForSameOwner; hexes where owner holds side keep their values and take no part.</summary>
    Public Sub ExpandAndAddValueForSameOwner2(ByVal range As Integer, ByVal owner As AIMatrix, ByVal side As Integer)
        Spread(range, Function(x, y) Value(x, y) <> 0 And owner.Value(x, y) <> side, Function(x, y) Value(x, y) = 0 And owner.Value(x, y) <> side, Function(fx, fy, tx, ty, d) If(owner.Value(fx, fy) = owner.Value(tx, ty), 1, 0), Function(v, s) v + s)
    End Sub

    ''' <summary>Each positive value spreads outward losing 1 a step; a hex keeps the highest value offered.</summary>
    Public Sub ExpandAndRemoveValueForAnyRegime(ByVal range As Integer, ByVal noSea As Boolean)
        SpreadMax(range, Function(v, fx, fy, tx, ty, d) If(noSea AndAlso IsSea(tx, ty), 0, v - 1))
    End Sub

    ''' <summary>Empty hexes take the value (an id) of the nearest hex of the same map regime. Every caller passes -1 for the two tunused.</summary>
    Public Sub ExpandUniquesValuesForSameRegime(ByVal range As Integer, ByVal tunused As Integer, ByVal tunused2 As Integer)
        Spread(range, Function(x, y) Value(x, y) <> 0, Function(x, y) Value(x, y) = 0, Function(fx, fy, tx, ty, d) If(Hex(fx, fy).Regime = Hex(tx, ty).Regime, 1, 0), Function(v, s) v)
    End Sub

    ''' <summary>Empty hexes take the value of the nearest hex within range. Every caller passes -1 for tunused.</summary>
    Public Sub ExpandValueForAnyRegime(ByVal range As Integer, ByVal tunused As Integer, ByVal noSea As Boolean)
        Spread(range, Function(x, y) Value(x, y) <> 0, Function(x, y) Value(x, y) = 0 AndAlso Not (noSea AndAlso IsSea(x, y)), Function(fx, fy, tx, ty, d) 1, Function(v, s) v)
    End Sub

    ''' <summary>Empty hexes where mask is not 0 take the value of the nearest hex within range.</summary>
    Public Sub ExpandValueForAnyRegimeWithinMask(ByVal mask As AIMatrix, ByVal range As Integer)
        Spread(range, Function(x, y) Value(x, y) <> 0, Function(x, y) Value(x, y) = 0 And mask.Value(x, y) <> 0, Function(fx, fy, tx, ty, d) 1, Function(v, s) v)
    End Sub

    ''' <summary>Every hex within range of a tvalue hex becomes tvalue, whatever it held.</summary>
    Public Sub ExpandSpecificValueForAnyRegime(ByVal tvalue As Integer, ByVal range As Integer, ByVal noSea As Boolean)
        Spread(range, Function(x, y) Value(x, y) = tvalue, Function(x, y) Value(x, y) <> tvalue AndAlso Not (noSea AndAlso IsSea(x, y)), Function(fx, fy, tx, ty, d) 1, Function(v, s) v)
    End Sub

    ''' <summary>As ExpandSpecificValueForAnyRegime, entering only hexes where mask is not 0.</summary>
    Public Sub ExpandSpecificValueForAnyRegimeMasked(ByVal tvalue As Integer, ByVal range As Integer, ByVal mask As AIMatrix, ByVal noSea As Boolean)
        Spread(range, Function(x, y) Value(x, y) = tvalue, Function(x, y) Value(x, y) <> tvalue AndAlso mask.Value(x, y) <> 0 AndAlso Not (noSea AndAlso IsSea(x, y)), Function(fx, fy, tx, ty, d) 1, Function(v, s) v)
    End Sub

    ''' <summary>As ExpandSpecificValueForAnyRegime, spreading only between hexes of the same map regime.</summary>
    Public Sub ExpandSpecificValueForSameRegime(ByVal tvalue As Integer, ByVal range As Integer)
        Spread(range, Function(x, y) Value(x, y) = tvalue, Function(x, y) Value(x, y) <> tvalue, Function(fx, fy, tx, ty, d) If(Hex(fx, fy).Regime = Hex(tx, ty).Regime, 1, 0), Function(v, s) v)
    End Sub

    ''' <summary>As ExpandSpecificValueForSameRegime, entering only hexes where mask is not 0.</summary>
    Public Sub ExpandSpecificValueForSameRegimeWithinMask(ByVal tvalue As Integer, ByVal range As Integer, ByVal mask As AIMatrix)
        Spread(range, Function(x, y) Value(x, y) = tvalue, Function(x, y) Value(x, y) <> tvalue And mask.Value(x, y) <> 0, Function(fx, fy, tx, ty, d) If(Hex(fx, fy).Regime = Hex(tx, ty).Regime, 1, 0), Function(v, s) v)
    End Sub

    ''' <summary>
    ''' Empty hexes where mask is not 0 take the value of the nearest hex of the same map regime;
    ''' crossing a river without a bridge costs two steps.
    ''' </summary>
    Public Sub ExpandValueForSameRegimeWithinMaskWithExtraRiverCost(ByVal mask As AIMatrix, ByVal range As Integer, ByVal noSea As Boolean)
        Spread(range, Function(x, y) Value(x, y) <> 0, Function(x, y) Value(x, y) = 0 AndAlso mask.Value(x, y) <> 0 AndAlso Not (noSea AndAlso IsSea(x, y)),
               Function(fx, fy, tx, ty, d)
                   Dim h As HexClass = Hex(fx, fy)
                   If h.Regime <> Hex(tx, ty).Regime Then Return 0
                   If h.RiverType(d) > -1 And Not h.Bridge(d) Then Return 2
                   Return 1
               End Function, Function(v, s) v)
    End Sub

    ''' <summary>
    ''' Each value spreads outward up to range steps, times factor where supply has a route (below
    ''' 999) and times factor2 where it has none, and times limit percent when limit is given; a hex
    ''' keeps the highest value offered.
    ''' </summary>
    Public Sub ExpandValueForSpreadOut(ByVal supply As AIMatrix, ByVal factor As Single, ByVal factor2 As Single, ByVal limit As AIMatrix, ByVal range As Integer)
        SpreadMax(range, Function(v, fx, fy, tx, ty, d)
                             Dim f As Single = If(supply.Value(tx, ty) < 999, factor, factor2)
                             If Not limit Is Nothing Then f = f * limit.Value(tx, ty) / 100.0F
                             Return CInt(Math.Floor(v * f))
                         End Function)
    End Sub

    ''' <summary>
    ''' Each value spreads up to range steps along roads (any hexside with anySide), times factor
    ''' a step and times limit percent when limit is given; a hex keeps the highest value offered.
    ''' </summary>
    Public Sub ExpandValueForAnyRegimeOverRoadOnly_Dc4version(ByVal factor As Single, ByVal limit As AIMatrix, ByVal range As Integer, ByVal anySide As Boolean)
        SpreadMax(range, Function(v, fx, fy, tx, ty, d)
                             If Not anySide AndAlso Hex(fx, fy).RoadType(d) < 0 Then Return 0
                             Dim f As Single = factor
                             If Not limit Is Nothing Then f = f * limit.Value(tx, ty) / 100.0F
                             Return CInt(Math.Floor(v * f))
                         End Function)
    End Sub

    ' ---- Supply distances ----
    ' The values are AP distances: hexes below 9000 spread, 9999 means no route. Routes run over
    ' hexes whose owner value is side (owner 0 only with enterNeutral, the other side only with
    ' enterEnemy). A step costs the road's move cost when the hexside has a usable road, else the
    ' landscape's, plus the river penalty and riverExtraAP across an unbridged river.

    Private Sub SupplyRoute(ByVal moveType As Integer, ByVal owner As AIMatrix, ByVal side As Integer, ByVal enterEnemy As Boolean, ByVal enterNeutral As Boolean, ByVal stopInEnemy As Boolean, ByVal maxRange As Integer, ByVal costModifier As Single, ByVal riverExtraAP As Integer, ByVal cameFrom As AICoordinateMatrix, ByVal limX As Integer, ByVal limY As Integer, ByVal limX2 As Integer, ByVal limY2 As Integer, Optional ByVal ignoreOwner As Boolean = False, Optional ByVal flatCost As Integer = -1, Optional ByVal flatRoadCost As Integer = -1, Optional ByVal enemyMoveType As Integer = -1, Optional ByVal troops As AIMatrix = Nothing, Optional ByVal enemySupply As AIMatrix = Nothing)
        Dim data As DataClass = ai.game.Data
        If limX < 0 Then limX = 0
        If limY < 0 Then limY = 0
        If limX2 < 0 Or limX2 > Width Then limX2 = Width
        If limY2 < 0 Or limY2 > Height Then limY2 = Height
        Dim cells As Long = CLng(Width + 1) * (Height + 1)
        Dim seed(Width, Height) As Boolean
        Dim queue As New SortedSet(Of Long)
        For x As Integer = limX To limX2
            For y As Integer = limY To limY2
                If Not cameFrom Is Nothing Then cameFrom.Value(x, y) = New Coordinate
                If Value(x, y) >= 0 And Value(x, y) < 9000 Then
                    seed(x, y) = True
                    queue.Add(Value(x, y) * cells + x * (Height + 1) + y)
                End If
            Next
        Next
        While queue.Count > 0
            Dim key As Long = queue.Min
            queue.Remove(key)
            Dim idx As Long = key Mod cells
            Dim fx As Integer = CInt(idx \ (Height + 1))
            Dim fy As Integer = CInt(idx Mod (Height + 1))
            Dim dist As Integer = CInt(key \ cells)
            If dist <> Value(fx, fy) Then Continue While
            If stopInEnemy AndAlso Not seed(fx, fy) AndAlso Not ignoreOwner AndAlso owner.Value(fx, fy) <> side AndAlso owner.Value(fx, fy) <> 0 Then Continue While
            Dim fh As HexClass = Hex(fx, fy)
            For d As Integer = 0 To 5
                Dim n As Coordinate = Neighbour(fx, fy, d)
                If Not n.onmap OrElse n.x < limX OrElse n.x > limX2 OrElse n.y < limY OrElse n.y > limY2 Then Continue For
                Dim enemyHex As Boolean = False
                If Not ignoreOwner Then
                    Dim o As Integer = owner.Value(n.x, n.y)
                    If o = 0 Then
                        If Not enterNeutral Then Continue For
                    ElseIf o <> side Then
                        If Not enterEnemy Then Continue For
                        If Not troops Is Nothing AndAlso troops.Value(n.x, n.y) > 0 Then Continue For
                        If Not enemySupply Is Nothing AndAlso enemySupply.Value(n.x, n.y) = 0 Then Continue For
                        enemyHex = True
                    End If
                End If
                Dim mt As Integer = If(enemyHex And enemyMoveType > -1, enemyMoveType, moveType)
                Dim th As HexClass = Hex(n.x, n.y)
                Dim lt As LandscapeTypeClass = data.LandscapeTypeObj(th.LandscapeType)
                Dim cost As Integer = -1
                Dim rt As Integer = fh.RoadType(d)
                If rt > -1 AndAlso data.RoadTypeObj(rt).MoveCostOverrule(mt) < 999 Then cost = If(flatRoadCost > -1, flatRoadCost, data.RoadTypeObj(rt).MoveCostOverrule(mt))
                If cost = -1 Then
                    If lt.AIBlock >= 1 OrElse lt.MoveCost(mt) >= 999 Then Continue For
                    cost = If(flatCost > -1, flatCost, lt.MoveCost(mt))
                End If
                Dim river As Integer = fh.RiverType(d)
                If river > -1 AndAlso Not fh.Bridge(d) Then cost += data.RiverTypeObj(river).MovePenalty(mt) + riverExtraAP
                cost = Math.Max(1, CInt(cost * costModifier))
                Dim nd As Integer = dist + cost
                If nd >= 9999 OrElse (maxRange > 0 AndAlso nd > maxRange) OrElse nd >= Value(n.x, n.y) Then Continue For
                If Value(n.x, n.y) < 9000 Then queue.Remove(Value(n.x, n.y) * cells + n.x * (Height + 1) + n.y)
                Value(n.x, n.y) = nd
                seed(n.x, n.y) = False
                If Not cameFrom Is Nothing Then
                    Dim c As New Coordinate
                    c.x = MapX(fx)
                    c.y = fy + Top
                    c.onmap = True
                    cameFrom.Value(n.x, n.y) = c
                End If
                If nd < 9000 Then queue.Add(nd * cells + n.x * (Height + 1) + n.y)
            Next
        End While
    End Sub

    ''' <summary>Supply distances over side's hexes; cameFrom (when given) gets the previous map hex of each route.</summary>
    Public Sub ExpandAsSimplifiedSupplyMatrix(ByVal moveType As Integer, ByVal owner As AIMatrix, ByVal side As Integer, ByVal cameFrom As AICoordinateMatrix, ByVal limX As Integer, ByVal limY As Integer, ByVal limX2 As Integer, ByVal limY2 As Integer)
        SupplyRoute(moveType, owner, side, False, False, True, 0, 1, 0, cameFrom, limX, limY, limX2, limY2)
    End Sub

    ''' <summary>
    ''' Supply distances. stopInEnemy: an enemy hex reached is an end of the route. maxRange 0 is no
    ''' limit. Steps cost costModifier times their AP. limX..limY2 bound the hexes used (-1 = the box).
    ''' Every caller passes False for tunused.
    ''' </summary>
    Public Sub ExpandAsSimplifiedSupplyRouteMatrix(ByVal moveType As Integer, ByVal owner As AIMatrix, ByVal side As Integer, ByVal enterEnemy As Boolean, ByVal enterNeutral As Boolean, ByVal stopInEnemy As Boolean, ByVal maxRange As Integer, ByVal tunused As Boolean, ByVal costModifier As Single, ByVal riverExtraAP As Integer, ByVal cameFrom As AICoordinateMatrix, ByVal limX As Integer, ByVal limY As Integer, ByVal limX2 As Integer, ByVal limY2 As Integer)
        SupplyRoute(moveType, owner, side, enterEnemy, enterNeutral, stopInEnemy, maxRange, costModifier, riverExtraAP, cameFrom, limX, limY, limX2, limY2)
    End Sub

    ''' <summary>A rough, quicker supply route: each step costs stepCost, or roadCost over a road, whatever the landscape.</summary>
    Public Sub ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed(ByVal moveType As Integer, ByVal owner As AIMatrix, ByVal side As Integer, ByVal enterEnemy As Boolean, ByVal enterNeutral As Boolean, ByVal stopInEnemy As Boolean, ByVal stepCost As Integer, ByVal roadCost As Integer)
        SupplyRoute(moveType, owner, side, enterEnemy, enterNeutral, stopInEnemy, 0, 1, 0, Nothing, -1, -1, -1, -1, False, stepCost, roadCost)
    End Sub

    ''' <summary>Supply distances over side's hexes, as Setsupplymatrix asks for them.</summary>
    Public Sub ExpandAsSimplifiedSupplyRouteMatrixFAST_aiWritten(ByVal moveType As Integer, ByVal owner As AIMatrix, ByVal side As Integer)
        SupplyRoute(moveType, owner, side, False, False, True, 0, 1, 0, Nothing, -1, -1, -1, -1)
    End Sub

    ''' <summary>Move distances over any hex whoever holds it, up to maxRange.</summary>
    Public Sub ExpandAsSimplifiedSupplyRouteMatrixFAST_IgnoreOwner(ByVal moveType As Integer, ByVal owner As AIMatrix, ByVal side As Integer, ByVal maxRange As Integer)
        SupplyRoute(moveType, owner, side, True, True, False, maxRange, 1, 0, Nothing, -1, -1, -1, -1, True)
    End Sub

    ''' <summary>
    ''' Supply distances as if the enemy's empty hexes could be taken: enemy hexes without troops
    ''' and not an enemy source (enemySupply 0) are entered at the enemy's move cost. blockSea keeps
    ''' the routes off owner-0 hexes.
    ''' </summary>
    Public Sub ExpandAsSupplyIdealRouteMatrix(ByVal friendlyMoveType As Integer, ByVal enemyMoveType As Integer, ByVal owner As AIMatrix, ByVal side As Integer, ByVal enemySupply As AIMatrix, ByVal troops As AIMatrix, ByVal blockSea As Boolean)
        SupplyRoute(friendlyMoveType, owner, side, True, Not blockSea, False, 0, 1, 0, Nothing, -1, -1, -1, -1, False, -1, -1, enemyMoveType, troops, enemySupply)
    End Sub

    ' ---- Averaging (each returns a new matrix) ----

    ''' <summary>
    ''' A copy where each hex that takes part holds the average of the hexes that take part within
    ''' range of it, reached through hexes of its group (same(x, y, x2, y2)).
    ''' </summary>
    Private Function Average(ByVal range As Integer, ByVal takesPart As Func(Of Integer, Integer, Boolean), ByVal same As Func(Of Integer, Integer, Integer, Integer, Boolean)) As AIMatrix
        Dim t As AIMatrix = Clone()
        If range < 1 Then Return t
        Dim stamp(Width, Height) As Integer
        Dim mark As Integer = 0
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                If Not takesPart(x, y) Then Continue For
                mark += 1
                stamp(x, y) = mark
                Dim sum As Long = Value(x, y)
                Dim count As Integer = 1
                Dim ring As New List(Of Point)
                ring.Add(New Point(x, y))
                For s As Integer = 1 To range
                    Dim nextRing As New List(Of Point)
                    For Each p As Point In ring
                        For d As Integer = 0 To 5
                            Dim n As Coordinate = Neighbour(p.X, p.Y, d)
                            If Not n.onmap OrElse stamp(n.x, n.y) = mark Then Continue For
                            If Not takesPart(n.x, n.y) OrElse Not same(x, y, n.x, n.y) Then Continue For
                            stamp(n.x, n.y) = mark
                            sum += Value(n.x, n.y)
                            count += 1
                            nextRing.Add(New Point(n.x, n.y))
                        Next
                    Next
                    ring = nextRing
                Next
                t.Value(x, y) = CInt(sum / count)
                ' A hex that holds troops is not rounded to empty: the planners read the averaged
                ' troops beside allTroops, which still holds them.
                If Value(x, y) > 0 And t.Value(x, y) < 1 Then t.Value(x, y) = 1
            Next
        Next
        Return t
    End Function

    ''' <summary>
    ''' Moves each hex of owner side 1/divisor of the way to the average of its side's hexes within
    ''' range, passes times (-1 = once). focusOnly: only hexes within range of (focusX, focusY)
    ''' change. minVP above -1: hexes of that many VP or more keep their value. withEmpty: empty
    ''' hexes take part too. Every caller's tunused shows no other use.
    ''' </summary>
    Public Function AverageAndDivideValuesForSameRegime(ByVal range As Integer, ByVal owner As AIMatrix, ByVal focusOnly As Boolean, ByVal side As Integer, ByVal divisor As Integer, ByVal minVP As Integer, ByVal passes As Integer, ByVal withEmpty As Boolean, ByVal focusX As Integer, ByVal focusY As Integer, ByVal tunused As Boolean) As AIMatrix
        Dim focus(Width, Height) As Boolean
        If focusOnly And focusX > -1 And focusY > -1 And focusX <= Width And focusY <= Height Then
            Dim near As New AIMatrix(ai, Width, Height, Top, Left)
            near.Value(focusX, focusY) = 1
            near.ExpandAndAddValueForAnyRegime(range, False, 9999, False)
            For x As Integer = 0 To Width
                For y As Integer = 0 To Height
                    focus(x, y) = near.Value(x, y) > 0
                Next
            Next
        End If
        Dim t As AIMatrix = Clone()
        divisor = Math.Max(1, divisor)
        For p As Integer = 1 To Math.Max(1, passes)
            Dim cur As AIMatrix = t
            Dim avg As AIMatrix = cur.Average(range, Function(x, y) owner.Value(x, y) = side And (withEmpty Or cur.Value(x, y) <> 0), Function(x, y, x2, y2) True)
            For x As Integer = 0 To Width
                For y As Integer = 0 To Height
                    If owner.Value(x, y) <> side Then Continue For
                    If focusOnly AndAlso Not focus(x, y) Then Continue For
                    If minVP > -1 AndAlso Hex(x, y).VP >= minVP Then Continue For
                    t.Value(x, y) = cur.Value(x, y) + CInt((avg.Value(x, y) - cur.Value(x, y)) / divisor)
                Next
            Next
        Next
        Return t
    End Function

    ''' <summary>Average over hexes within range of the same owner value; side -1 averages every side, otherwise only that side. Every caller passes False for tunused.</summary>
    Public Function AverageValuesForSameRegime(ByVal range As Integer, ByVal owner As AIMatrix, ByVal tunused As Boolean, ByVal side As Integer) As AIMatrix
        Return Average(range, Function(x, y) side = -1 Or owner.Value(x, y) = side, Function(x, y, x2, y2) owner.Value(x, y) = owner.Value(x2, y2))
    End Function

    ''' <summary>Same result as AverageValuesForSameRegime.</summary>
    Public Function AverageValuesForSameRegime_Fast(ByVal range As Integer, ByVal owner As AIMatrix, ByVal tunused As Boolean, ByVal side As Integer) As AIMatrix
        Return AverageValuesForSameRegime(range, owner, tunused, side)
    End Function

    ''' <summary>Average over all hexes within range. Every caller passes False for both tunused.</summary>
    Public Function AverageValuesForAnyRegime(ByVal range As Integer, ByVal tunused As Boolean, ByVal tunused2 As Boolean) As AIMatrix
        Return Average(range, Function(x, y) True, Function(x, y, x2, y2) True)
    End Function

    ''' <summary>Average over the hexes within range where mask holds maskValue; other hexes keep their value. Every caller passes False for both tunused.</summary>
    Public Function AverageValuesForAnyRegimeWithSpecificMask(ByVal range As Integer, ByVal mask As AIMatrix, ByVal maskValue As Integer, ByVal tunused As Boolean, ByVal tunused2 As Boolean) As AIMatrix
        Return Average(range, Function(x, y) mask.Value(x, y) = maskValue, Function(x, y, x2, y2) True)
    End Function

    ''' <summary>
    ''' A matrix with 1 on every non-zero hex that has an empty (0) neighbour; with mapEdge a
    ''' side off the box counts as empty too.
    ''' </summary>
    Public Function DetectAndMakeEdgeMatrix(ByVal mapEdge As Boolean) As AIMatrix
        Dim t As New AIMatrix(ai, Width, Height, Top, Left)
        For x As Integer = 0 To Width
            For y As Integer = 0 To Height
                If Value(x, y) = 0 Then Continue For
                For d As Integer = 0 To 5
                    Dim n As Coordinate = Neighbour(x, y, d)
                    If (n.onmap AndAlso Value(n.x, n.y) = 0) OrElse (mapEdge AndAlso Not n.onmap) Then
                        t.Value(x, y) = 1
                        Exit For
                    End If
                Next
            Next
        Next
        Return t
    End Function
End Class
