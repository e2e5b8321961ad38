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

    Public Sub RemoveValueByPercentage(ByVal percentMatrix As AIMatrix, ByVal scale As Integer)
        Throw New NotImplementedException() ' issue 9: AIMatrix reduction by a percentage matrix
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

    ' ---- Expanding values over neighbouring hexes ----

    Public Sub ExpandAndAddValueForAnyRegime(ByVal range As Integer, ByVal tflag As Boolean, ByVal maxValue As Integer, ByVal tflag2 As Boolean)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandAndAddValueForAnyRegimeMask(ByVal range As Integer, ByVal mask As AIMatrix, ByVal tflag As Boolean, ByVal maxValue As Integer, ByVal tflag2 As Boolean)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandAndAddValueForSameRegime(ByVal range As Integer)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandAndAddValueForSameOwner(ByVal range As Integer, ByVal owner As AIMatrix)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandAndAddValueForSameOwner2(ByVal range As Integer, ByVal owner As AIMatrix, ByVal side As Integer)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandAndRemoveValueForAnyRegime(ByVal range As Integer, ByVal tflag As Boolean)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandAllNonZeroValuesForAnyRegime(ByVal range As Integer)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandUniquesValuesForSameRegime(ByVal range As Integer, ByVal tvalue As Integer, ByVal tvalue2 As Integer)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandValueForAnyRegime(ByVal range As Integer, ByVal tvalue As Integer, ByVal tflag As Boolean)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandValueForAnyRegimeWithinMask(ByVal mask As AIMatrix, ByVal range As Integer)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandSpecificValueForAnyRegime(ByVal tvalue As Integer, ByVal range As Integer, ByVal tflag As Boolean)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandSpecificValueForAnyRegimeMasked(ByVal tvalue As Integer, ByVal range As Integer, ByVal mask As AIMatrix, ByVal tflag As Boolean)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandSpecificValueForSameRegime(ByVal tvalue As Integer, ByVal range As Integer)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandSpecificValueForSameRegimeWithinMask(ByVal tvalue As Integer, ByVal range As Integer, ByVal mask As AIMatrix)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandValueForSameRegimeWithinMaskWithExtraRiverCost(ByVal mask As AIMatrix, ByVal range As Integer, ByVal tflag As Boolean)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandValueForSpreadOut(ByVal supply As AIMatrix, ByVal factor As Single, ByVal factor2 As Single, ByVal limit As AIMatrix, ByVal range As Integer)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    Public Sub ExpandValueForAnyRegimeOverRoadOnly_Dc4version(ByVal factor As Single, ByVal limit As AIMatrix, ByVal range As Integer, ByVal tflag As Boolean)
        Throw New NotImplementedException() ' issue 9: AIMatrix expansion
    End Sub

    ' ---- Supply distances ----

    Public Sub ExpandAsSimplifiedSupplyMatrix(ByVal moveType As Integer, ByVal owner As AIMatrix, ByVal side As Integer, ByVal cameFrom As AICoordinateMatrix, ByVal limX As Integer, ByVal limY As Integer, ByVal limX2 As Integer, ByVal limY2 As Integer)
        Throw New NotImplementedException() ' issue 9: AIMatrix supply expansion
    End Sub

    Public Sub ExpandAsSimplifiedSupplyRouteMatrix(ByVal moveType As Integer, ByVal owner As AIMatrix, ByVal side As Integer, ByVal enterEnemy As Boolean, ByVal tflag2 As Boolean, ByVal tflag3 As Boolean, ByVal maxRange As Integer, ByVal tflag4 As Boolean, ByVal costModifier As Single, ByVal riverExtraAP As Integer, ByVal cameFrom As AICoordinateMatrix, ByVal limX As Integer, ByVal limY As Integer, ByVal limX2 As Integer, ByVal limY2 As Integer)
        Throw New NotImplementedException() ' issue 9: AIMatrix supply expansion
    End Sub

    Public Sub ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed(ByVal moveType As Integer, ByVal owner As AIMatrix, ByVal side As Integer, ByVal enterEnemy As Boolean, ByVal tflag2 As Boolean, ByVal tflag3 As Boolean, ByVal tvalue As Integer, ByVal tvalue2 As Integer)
        Throw New NotImplementedException() ' issue 9: AIMatrix supply expansion
    End Sub

    Public Sub ExpandAsSimplifiedSupplyRouteMatrixFAST_aiWritten(ByVal moveType As Integer, ByVal owner As AIMatrix, ByVal side As Integer)
        Throw New NotImplementedException() ' issue 9: AIMatrix supply expansion
    End Sub

    Public Sub ExpandAsSimplifiedSupplyRouteMatrixFAST_IgnoreOwner(ByVal moveType As Integer, ByVal owner As AIMatrix, ByVal side As Integer, ByVal maxRange As Integer)
        Throw New NotImplementedException() ' issue 9: AIMatrix supply expansion
    End Sub

    Public Sub ExpandAsSupplyIdealRouteMatrix(ByVal friendlyMoveType As Integer, ByVal enemyMoveType As Integer, ByVal owner As AIMatrix, ByVal side As Integer, ByVal enemySupply As AIMatrix, ByVal troops As AIMatrix, ByVal blockSea As Boolean)
        Throw New NotImplementedException() ' issue 9: AIMatrix supply expansion
    End Sub

    ' ---- Averaging (each returns a new matrix) ----

    Public Function AverageAndDivideValuesForSameRegime(ByVal range As Integer, ByVal owner As AIMatrix, ByVal tflag As Boolean, ByVal side As Integer, ByVal divisor As Integer, ByVal tvalue As Integer, ByVal passes As Integer, ByVal tflag2 As Boolean, ByVal focusX As Integer, ByVal focusY As Integer, ByVal tflag3 As Boolean) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AIMatrix averaging
    End Function

    Public Function AverageValuesForSameRegime(ByVal range As Integer, ByVal owner As AIMatrix, ByVal tflag As Boolean, ByVal side As Integer) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AIMatrix averaging
    End Function

    Public Function AverageValuesForSameRegime_Fast(ByVal range As Integer, ByVal owner As AIMatrix, ByVal tflag As Boolean, ByVal side As Integer) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AIMatrix averaging
    End Function

    Public Function AverageValuesForAnyRegime(ByVal range As Integer, ByVal tflag As Boolean, ByVal tflag2 As Boolean) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AIMatrix averaging
    End Function

    Public Function AverageValuesForAnyRegimeWithSpecificMask(ByVal range As Integer, ByVal mask As AIMatrix, ByVal maskValue As Integer, ByVal tflag As Boolean, ByVal tflag2 As Boolean) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AIMatrix averaging
    End Function

    Public Function DetectAndMakeEdgeMatrix(ByVal tflag As Boolean) As AIMatrix
        Throw New NotImplementedException() ' issue 9: AIMatrix edge detection
    End Function
End Class
