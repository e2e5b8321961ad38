Partial Public Class AITheater

Function UnitOffensiveModifier(ByVal unr As Integer) As Single
'Measures the percentage of the unit's strength devoted to offense
Dim i, sf, sft, totalnumber, ofnumber As Integer
totalnumber = 0
ofnumber = 0
' SFCount is the last index, inclusive.
For i = 0 To ai.game.Data.UnitObj(unr).SFCount
sf = ai.game.Data.UnitObj(unr).SFList(i)
sft = ai.game.Data.SFObj(sf).Type
If ai.game.Data.SFTypeObj(sft).AIRoleScore(10) > 0 Then
ofnumber = ofnumber + ai.game.Data.SFObj(sf).Qty
totalnumber = totalnumber + ai.game.Data.SFObj(sf).Qty
Else
totalnumber = totalnumber + ai.game.Data.SFObj(sf).Qty
End If
Next i
' The division gives a fraction from 0 to 1, e.g. 30 offensive of 120 total gives 0.25. With no
' subformation quantity it is 0/0, which yields NaN.
UnitOffensiveModifier = ofnumber / totalnumber
End Function

Function CountUnitsWithSameHistoricalPresent(ByVal his As Integer, ByVal UL As UnitList) As Integer
Dim i, un As Integer
Dim counter As Integer = 0

For i = 0 To UL.counter
un = UL.unr(i)
If ai.game.Data.UnitObj(un).Historical = his Then counter = counter + 1
Next i

Return counter
End Function

''' <summary>
''' Help avoid stacking all the units on top of each other
''' </summary>
''' <param name="forunr">Unit for which to check for other historical units</param>
''' <param name="forx">X location</param>
''' <param name="fory">Y location</param>
''' <returns>Returns half the score of units of the same historical unit, where units within distance 1 are worth two and units within distance 2 are worth one</returns>
Function CountUnitsWithSameHistoricalNearHex(ByVal forunr As Integer, ByVal forx As Integer, ByVal fory As Integer) As Integer
'Try to avoid having multiple historical units in the same hex
Dim i, un, d, counter As Integer
counter = 0
For i = 0 To front.units.counter
un = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
' A result of -1 means the AIid maps to no unit. The unit itself is left out of its own count.
If un > -1 And un <> forunr Then
If ai.game.Data.UnitObj(un).Historical = ai.game.Data.UnitObj(forunr).Historical Then
d = ai.game.HandyFunctionsObj.Distance(ai.game.Data.UnitObj(un).X, ai.game.Data.UnitObj(un).Y, 0, forx, fory, 0, 9999)

If d <= 1 Then
counter = counter + 2
ElseIf d <= 2 Then
counter = counter + 1
End If

End If

End If
Next i

' CInt rounds halves to even, so scores of 3 and 5 both give 2.
Return CInt(counter / 2)
End Function

End Class
