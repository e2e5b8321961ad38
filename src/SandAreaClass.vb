''' <summary>
''' One delegation area (or sub-front) of a regime's SandAIClass: its look, its stance and
''' priority, the units given to it (historical unit and sub-part) and its objective hexes.
''' unitCounter and objectiveCounter hold the last used index (-1 when empty).
''' </summary>
<Serializable()> Public Class SandAreaClass
    Public id As Integer
    Public name As String = "New Area"
    Public shortname As String = ""
    ' The HQ level (HistoricalUnitObj.Type) the area was made for.
    Public level As Integer
    ' 1 to 8 and 21 for areas up to level 5, 21 and 31 above.
    Public stance As Integer
    ' 50, 100 or 200 (0 counts as 100).
    Public priority As Integer
    Public red As Integer
    Public green As Integer
    Public blue As Integer
    ' For a sub-front: the area it belongs to and its number within it.
    Public subFrontForId As Integer
    Public subFrontNr As Integer

    Public unitCounter As Integer = -1
    Public unitListHisID() As Integer = New Integer(-1) {}
    Public unitListHisSubPart() As Integer = New Integer(-1) {}

    ' data1 = 1 marks an objective of a defensive line.
    Public objectiveCounter As Integer = -1
    Public objective() As Coordinate = New Coordinate(-1) {}

    Public Sub AddUnit(ByVal thisid As Integer, ByVal tsubpart As Integer)
        unitCounter += 1
        ReDim Preserve unitListHisID(unitCounter), unitListHisSubPart(unitCounter)
        unitListHisID(unitCounter) = thisid
        unitListHisSubPart(unitCounter) = tsubpart
    End Sub

    ''' <summary>Removes every entry of this historical unit and sub-part.</summary>
    Public Sub removeUnr(ByVal thisid As Integer, ByVal tsubpart As Integer)
        For i As Integer = unitCounter To 0 Step -1
            If unitListHisID(i) = thisid And unitListHisSubPart(i) = tsubpart Then
                For j As Integer = i To unitCounter - 1
                    unitListHisID(j) = unitListHisID(j + 1)
                    unitListHisSubPart(j) = unitListHisSubPart(j + 1)
                Next
                unitCounter -= 1
                ReDim Preserve unitListHisID(unitCounter), unitListHisSubPart(unitCounter)
            End If
        Next
    End Sub

    Public Sub AddObjective(ByVal tx As Integer, ByVal ty As Integer)
        Dim c As New Coordinate
        c.x = tx
        c.y = ty
        c.onmap = True
        AddObjective(c)
    End Sub

    Public Sub AddObjective(ByVal tcoord As Coordinate)
        objectiveCounter += 1
        ReDim Preserve objective(objectiveCounter)
        objective(objectiveCounter) = tcoord
    End Sub

    ''' <summary>Removes every objective at this hex.</summary>
    Public Sub removeObjective(ByVal tx As Integer, ByVal ty As Integer)
        For i As Integer = objectiveCounter To 0 Step -1
            If objective(i).x = tx And objective(i).y = ty Then
                For j As Integer = i To objectiveCounter - 1
                    objective(j) = objective(j + 1)
                Next
                objectiveCounter -= 1
                ReDim Preserve objective(objectiveCounter)
            End If
        Next
    End Sub
End Class
