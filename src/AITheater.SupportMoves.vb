' Builds the per-turn move lists for a front's support units: engineers that build or blow
' bridges, organisational units, retreating units, a single protector unit and naval units. Each
' Set...Move method starts a fresh MoveList, looks up each front unit in the game by its AIid,
' scores cells of the theater matrices and records AIMove entries. Cells are matrix coordinates
' and become map hexes through GetRealX(x) and y + Top. MoveCostMove(i) and MoveFromMove(i) are
' indexed by the unit's position i in front.units. They must already hold that unit's path costs
' and back-pointers before these methods run.
Option Strict On
Imports System.Math
Partial Public Class AITheater


''' <summary>
''' Picks one bridge-work target for each engineer that has not moved or attacked, trying up to four
''' ways to find a cell. If a target is found, the engineer walks toward it within its action points
''' and may carry a BridgeToo or BlowToo order.
''' </summary>
Public Sub SetEngineerMove()
Dim bestI, bestX, bestY As Integer
' Delegation mode hands the whole job to SetEngineerMoveForDelegation and returns before MoveList
' is replaced.
If ai.doingDelegationAI Then
SetEngineerMoveForDelegation()
Exit Sub
End If
MoveList = New AIMoveList
Dim bestValue As Integer
Dim tFront As AIFront
Dim i, x, y, z As Integer
Dim bestIsDangerous As Boolean
Dim pathShortened As Boolean
Dim dangerous As Boolean

Dim movecostvalue, divide As Integer
Dim BestAttack As Integer
Dim bestC1 As Coordinate
Dim oneHasBridge As Boolean
Dim move As AIMove

' Both flag grids are shared by every engineer in this call, so marks set while scoring one unit
' also affect the bridge and blow choice of later units.
Dim hasEnemyNearby(Width + 1, Height + 1) As Boolean
Dim shouldNotPlaceBridge(Width + 1, Height + 1) As Boolean

For i = 0 To front.units.counter
Dim unr As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
If unr > -1 Then
If ai.game.Data.UnitObj(unr).DidMove = False And ai.game.Data.UnitObj(unr).DidAttack = False Then

' Pass one: the lowest score wins, so the search starts high.
bestValue = 99999
bestI = -1
bestIsDangerous = False
pathShortened = False

For x = 0 To Width
For y = 0 To Height
If MoveCostMove(i).Value(x, y) <= 9999 Then
' Only reachable cells are considered; they must lie in a numbered front area, belong to this
' front and hold a broken bridge.
If FrontArea.Value(x, y) > 0 And front.HasCoord(GetRealX(x), y + Top) Then
If ai.game.HandyFunctionsObj.HasHexBrokenBridge(GetRealX(x), Top + y, 0) Then
tFront = frontList.FindFront(FrontArea.Value(x, y))
dangerous = False
' Despite its name, dangerous is the candidate flag here. On cells where Owner is 2 it is set only
' when the front is offensive. On other cells it is set unless the stance is 1 or 4.
If Owner.Value(x, y) = 2 Then
If tFront.Stance = DC2Enumerations.FrontStance.Offensive Then dangerous = True
Else
dangerous = True
If tFront.Stance = 1 Then dangerous = False
If tFront.Stance = 4 Then dangerous = False
Dim hasNearbyEnemyBridge As Boolean = False
' On a defensive front, a river side without a bridge facing a cell outside every front area rules
' the cell out. That cell and its neighbour are also marked in hasEnemyNearby, which later stops a
' bridge there from being blown.
If tFront.Stance = DC2Enumerations.FrontStance.Defensive Then
For z = 1 To 6
Dim c1 As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(x, y, 0, z)
If c1.onmap And c1.x <= Width And c1.y <= Height Then
If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).RiverType(z - 1) > -1 Then
If Not ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Bridge(z - 1) Then
If FrontArea.Value(c1.x, c1.y) = 0 Then
hasNearbyEnemyBridge = True
hasEnemyNearby(x, y) = True
hasEnemyNearby(c1.x, c1.y) = True
End If
End If
End If
End If
Next
End If
If hasNearbyEnemyBridge Then dangerous = False
End If

If dangerous = True Then

movecostvalue = MoveCostMove(i).Value(x, y)
movecostvalue *= 100
divide = tFront.units.counter + 1
' Cost is scaled by 100 and split across the front's units plus one, so crowded fronts pull
' engineers more cheaply. A cost of 6 on a front with counter 1 gives 600 / 2 = 300. A counter of
' -1 makes divide 0, and the guard then keeps the unscaled 600.
If divide > 0 Then movecostvalue = CInt(movecostvalue / divide)
If movecostvalue < bestValue Then
bestValue = movecostvalue
bestI = x
bestY = y
End If
End If
End If
End If
End If
Next
Next

' Pass two runs only when pass one found nothing and the newer algorithm flag is below 1.
' Reachable own-front bridge hexes are seeded with 4 and spread outward, and the highest score
' wins.
If bestI = -1 And ai.VAR_DC5_ALGO_ALLOWED < 1 Then


Dim hasEnemyZOC As New AIMatrix(ai, Width, Height, Top, Left)

bestValue = -99999
bestI = -1


For x = 0 To Width
For y = 0 To Height
If MoveCostMove(i).Value(x, y) <= 9999 Then
If front.HasCoord(GetRealX(x), y + Top) Then
If ai.game.HandyFunctionsObj.HasHexBridge(GetRealX(x), Top + y, 0) Then
If front.HasCoord(GetRealX(x), Top + y) Then
hasEnemyZOC.Value(x, y) = 4
End If
End If
End If
End If
Next
Next
hasEnemyZOC.ExpandAndRemoveValueForAnyRegime(5, False)

For x = 0 To Width
For y = 0 To Height

If MoveCostMove(i).Value(x, y) < 999 Then
If hasEnemyZOC.Value(x, y) > 0 Then

tFront = frontList.FindFront(FrontArea.Value(x, y))
movecostvalue = 0
movecostvalue = movecostvalue - MoveCostMove(i).Value(x, y)
' Score is the seeded value times 25 minus the path cost. For example, cost 10 with value 4 gives
' 90. Enemy distance 2 on a stance-1 front subtracts 500, and a hex whose regime differs from the
' current turn loses a further 1600.
movecostvalue = movecostvalue + (hasEnemyZOC.Value(x, y) * 25)

' Cells with no front are never scored in this pass.
If IsNothing(tFront) = False Then
If tFront.Stance = 4 Or tFront.Stance = 1 Then
If enemyUnitDistance.Value(x, y) = 1 Then movecostvalue = movecostvalue - CInt((800))
If enemyUnitDistance.Value(x, y) = 2 Then movecostvalue = movecostvalue - CInt((500))
If enemyUnitDistance.Value(x, y) = 3 Then movecostvalue = movecostvalue - CInt((250))
If enemyUnitDistance.Value(x, y) = 4 Then movecostvalue = movecostvalue - CInt((100))
Else
If enemyUnitDistance.Value(x, y) = 1 Then movecostvalue = movecostvalue - CInt((400))
If enemyUnitDistance.Value(x, y) = 2 Then movecostvalue = movecostvalue - CInt((200))
If enemyUnitDistance.Value(x, y) = 3 Then movecostvalue = movecostvalue - CInt((100))
If enemyUnitDistance.Value(x, y) = 4 Then movecostvalue = movecostvalue - CInt((50))
End If

If ai.game.HandyFunctionsObj.GetRegime(map.HexObj(GetRealX(x), y + Top).Regime) <> ai.GetGameDataTurn Then
movecostvalue = movecostvalue - CInt((2000 * 0.8))
End If

If movecostvalue > bestValue Then
bestValue = movecostvalue
bestI = x
bestIsDangerous = True
bestY = y
End If

End If
End If

End If
Next
Next
End If

' stay in front type normal
If bestI = -1 And ai.VAR_DC5_ALGO_ALLOWED >= 1 Then


' Pass three runs for the newer algorithm instead of pass two. Seeds are 10 and spread 9, and the
' base of 50500 keeps scores positive. Cost 10 with value 10 gives 50500 - 250 + 25000 = 75250.
Dim hasEnemyZOC As New AIMatrix(ai, Width, Height, Top, Left)

bestValue = -99999
bestI = -1


For x = 0 To Width
For y = 0 To Height
If MoveCostMove(i).Value(x, y) <= 9999 Then
If front.HasCoord(GetRealX(x), y + Top) Then
If ai.game.HandyFunctionsObj.HasHexBridge(GetRealX(x), Top + y, 0) Then
If front.HasCoord(GetRealX(x), Top + y) Then
hasEnemyZOC.Value(x, y) = 10
End If
End If
End If
End If
Next
Next
hasEnemyZOC.ExpandAndRemoveValueForAnyRegime(9, False)

For x = 0 To Width
For y = 0 To Height

If MoveCostMove(i).Value(x, y) < 999 Then
If hasEnemyZOC.Value(x, y) > 0 Then

tFront = frontList.FindFront(FrontArea.Value(x, y))
movecostvalue = 50500
movecostvalue = movecostvalue - (MoveCostMove(i).Value(x, y) * 25)
movecostvalue = movecostvalue + (hasEnemyZOC.Value(x, y) * 2500)

If IsNothing(tFront) = False Then
' Enemy-distance penalties apply only where the spread value is below 19. Offensive fronts take
' the lighter set of penalties.
If hasEnemyZOC.Value(x, y) < 19 Then
If tFront.Stance = DC2Enumerations.FrontStance.Offensive Then
If enemyUnitDistance.Value(x, y) = 1 Then movecostvalue = movecostvalue - (CInt((4000)))
If enemyUnitDistance.Value(x, y) = 2 Then movecostvalue = movecostvalue - (CInt((1000)))
If enemyUnitDistance.Value(x, y) = 3 Then movecostvalue = movecostvalue - (CInt((500)))
If enemyUnitDistance.Value(x, y) = 4 Then movecostvalue = movecostvalue - (CInt((250)))
Else
If enemyUnitDistance.Value(x, y) = 1 Then movecostvalue = movecostvalue - (CInt((7000)))
If enemyUnitDistance.Value(x, y) = 2 Then movecostvalue = movecostvalue - (CInt((2000)))
If enemyUnitDistance.Value(x, y) = 3 Then movecostvalue = movecostvalue - (CInt((1000)))
If enemyUnitDistance.Value(x, y) = 4 Then movecostvalue = movecostvalue - (CInt((500)))
End If
End If
If ai.game.HandyFunctionsObj.GetRegime(map.HexObj(GetRealX(x), y + Top).Regime) <> ai.GetGameDataTurn Then movecostvalue = movecostvalue - (CInt((2000 * 0.8)))


Dim hasNearbyEnemyBridge As Boolean = False
' On defensive fronts, a bridged river side facing a cell outside every front area marks both
' cells in shouldNotPlaceBridge. The score is then multiplied by ten, so such cells outrank every
' unmarked one.
If tFront.Stance = DC2Enumerations.FrontStance.Defensive Then
For z = 1 To 6
Dim c1 As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(x, y, 0, z)
If c1.onmap And c1.x <= Width And c1.y <= Height Then
If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).RiverType(z - 1) > -1 Then
If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Bridge(z - 1) Then
If FrontArea.Value(c1.x, c1.y) = 0 Then
hasNearbyEnemyBridge = True
shouldNotPlaceBridge(x, y) = True
shouldNotPlaceBridge(c1.x, c1.y) = True
End If
End If
End If
End If
Next
End If
If hasNearbyEnemyBridge Then movecostvalue = movecostvalue * 10

If movecostvalue > bestValue Then
bestValue = movecostvalue
bestI = x
bestIsDangerous = True
bestY = y
End If



End If
End If

End If
Next
Next
End If


' Chooses the first of the six sides with a river and a road. A side without a bridge becomes the
' build side unless the cell is marked. A bridged side becomes the blow side only when the cell is
' marked and not flagged as having an enemy nearby.
If bestI > -1 Then

Dim bestBridge As Integer = -1
Dim bestBlow As Integer = -1

For z = 0 To 5
If ai.map.HexObj(GetRealX(bestI), bestY + Top).RiverType(z) > -1 And ai.map.HexObj(GetRealX(bestI), bestY + Top).RoadType(z) > -1 And ai.map.HexObj(GetRealX(bestI), bestY + Top).Bridge(z) = False Then
If shouldNotPlaceBridge(bestI, bestY) = True Then Continue For
bestBridge = z
Exit For
ElseIf ai.map.HexObj(GetRealX(bestI), bestY + Top).RiverType(z) > -1 And ai.map.HexObj(GetRealX(bestI), bestY + Top).RoadType(z) > -1 And ai.map.HexObj(GetRealX(bestI), bestY + Top).Bridge(z) = True Then
If shouldNotPlaceBridge(bestI, bestY) = True And hasEnemyNearby(bestI, bestY) = False Then
bestBlow = z
Exit For
End If
End If
Next

' If the engineer is not already on the target, its path is walked back through MoveFromMove. The
' walk stops at the first cell within its lowest action points and is capped at 99 steps.
If (ai.game.Data.UnitObj(unr).X <> GetRealX(bestI)) Or (ai.game.Data.UnitObj(unr).Y <> bestY + Top) Then
bestC1.onmap = True
bestC1.x = bestI
bestC1.y = bestY
x = 0
Do While bestC1.onmap = True And bestC1.x <= Width And bestC1.y <= Height And x < 99
x += 1

If MoveCostMove(i).Value(bestC1.x, bestC1.y) > ai.game.HandyFunctionsObj.GetLowestAp(unr, False) Then
bestC1 = MoveFromMove(i).Value(bestC1.x, bestC1.y)
pathShortened = True
Else

' For a target from pass two or three, a cell within enemy distance 1 to 2 or outside the own
' regime is backed off further. This happens only while the previous path cell has a smaller
' enemyUnitDistance value.
If bestIsDangerous = True And (enemyUnitDistance.Value(bestC1.x, bestC1.y) > 0 And enemyUnitDistance.Value(bestC1.x, bestC1.y) <= 2 Or ai.game.HandyFunctionsObj.GetRegime(map.HexObj(GetRealX(bestC1.x), bestC1.y + Top).Regime) <> ai.GetGameDataTurn) Then
Dim c2 As Coordinate = MoveFromMove(i).Value(bestC1.x, bestC1.y)
If c2.onmap = True Then
If enemyUnitDistance.Value(c2.x, c2.y) >= enemyUnitDistance.Value(bestC1.x, bestC1.y) Then
Exit Do
Else
bestC1 = MoveFromMove(i).Value(bestC1.x, bestC1.y)
pathShortened = True
End If
End If
Else
Exit Do
End If

End If
Loop

bestI = bestC1.x
bestY = bestC1.y


' If the walk left the matrix through an off-map back-pointer, no move is recorded.
If bestC1.onmap = True Then
move = New AIMove
move.UnitAIid = ai.game.Data.UnitObj(unr).AIid
move.MoveTo.x = GetRealX(bestI)
move.MoveTo.y = bestY + Top
move.MoveTo.onmap = True
move.BridgeToo = bestBridge
MoveList.AddMove(move)
End If
' An extra bridge-only order is queued when the full path fits and the target came from pass one.
If pathShortened = False And bestIsDangerous = False Then
move = New AIMove
move.UnitAIid = ai.game.Data.UnitObj(unr).AIid
move.BridgeToo = bestBridge
MoveList.AddMove(move)
End If
Else
' An engineer already on a pass-one target is given no movement. It is ordered to blow when a blow
' side exists, otherwise to build on bestBridge, which may be -1.
If bestIsDangerous = False Then
If bestBlow > -1 Then
move = New AIMove
move.UnitAIid = ai.game.Data.UnitObj(unr).AIid
move.BlowToo = bestBlow
MoveList.AddMove(move)
Else
move = New AIMove
move.UnitAIid = ai.game.Data.UnitObj(unr).AIid
move.BridgeToo = bestBridge
MoveList.AddMove(move)
End If
End If
End If
End If

End If
' Fallback when no target was found: the front's own hexes are seeded with 0 and expanded as a
' supply route over Owner. The engineer then moves to the reachable cell with the lowest resulting
' cost.
If bestI = -1 And ai.game.Data.UnitObj(unr).DidMove = False And ai.game.Data.UnitObj(unr).DidAttack = False Then

Dim costMatrix As New AIMatrix(ai, Width, Height, Top, Left)
costMatrix.SetAllValuesTo(9999)
For x = 0 To front.coordCount
costMatrix.Value(GetMatrixX(front.Coords(x).x), front.Coords(x).y - Top) = 0
Next

bestValue = 9999

costMatrix.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, Owner, 1, True, True, True, 0, False, 1.0!, 0, Nothing, -1, -1, -1, -1)

For x = 0 To Width
For y = 0 To Height
' Cells left at 9999 never win, because the comparison is strict against a start of 9999.
If MoveCostMove(i).Value(x, y) <= ai.game.HandyFunctionsObj.GetLowestAp(unr, False) Then
If costMatrix.Value(x, y) < bestValue Then
bestValue = costMatrix.Value(x, y)
bestI = x
bestIsDangerous = True
bestY = y
End If
End If
Next
Next

If bestI > -1 Then
move = New AIMove
move.UnitAIid = ai.game.Data.UnitObj(unr).AIid
move.MoveTo.x = GetRealX(bestI)
move.MoveTo.y = bestY + Top
move.MoveTo.onmap = True
MoveList.AddMove(move)
End If
End If
If bestI = -1 Then bestI = bestI
End If
Next
End Sub

''' <summary>
''' Sends each unmoved organisational unit to the best cell it can reach this turn. No path walk is
''' needed, because only cells within its lowest action points are scored.
''' </summary>
Public Sub SetOrgMove()

MoveList = New AIMoveList

Dim bestI, bestX, bestY As Integer
Dim bestValue As Integer
Dim i, x, y, z As Integer
Dim bestIsDangerous As Boolean
Dim dangerous As Boolean

Dim movecostvalue, divide As Integer
Dim BestAttack As Integer
Dim bestC1 As Coordinate
Dim oneHasBridge As Boolean
Dim move As AIMove
If front.FrontID = 4000 Then
i = i
End If
For i = 0 To front.orgUnits.counter
z = ai.game.HandyFunctionsObj.GetUnitByAIid(front.orgUnits.AIid(i))
If z > -1 Then
If ai.game.Data.UnitObj(z).DidMove = False And ai.game.Data.UnitObj(z).DidAttack = False Then


bestValue = -9999
bestI = -1

For x = 0 To Width
For y = 0 To Height
If MoveCostOrgMove(i).Value(x, y) <= ai.game.HandyFunctionsObj.GetLowestAp(z, False) Then

movecostvalue = 0

' Cells within 1 to 10 of an enemy lose 30 per step of closeness. Distance 3 costs 210, and a
' Location or VP hex adds back 50, for a score of -160. Ties keep the first cell scanned.
If enemyDistance.Value(x, y) >= 1 And enemyDistance.Value(x, y) <= 10 Then
movecostvalue = movecostvalue - (30 * (10 - enemyDistance.Value(x, y)))
End If


If ai.map.HexObj(GetRealX(x), y + Top).Location > -1 Or ai.map.HexObj(GetRealX(x), y + Top).VP > 0 Then
movecostvalue = movecostvalue + 50
End If

If movecostvalue > bestValue Then
bestValue = movecostvalue
bestI = x
bestY = y
End If

End If
Next
Next


If bestI > -1 Then
' A unit whose best cell is the hex it already stands on gets no order.
If (ai.game.Data.UnitObj(z).X = GetRealX(bestI)) And (ai.game.Data.UnitObj(z).Y = bestY + Top) Then
Else
bestC1.onmap = True
bestC1.x = bestI
bestC1.y = bestY

If bestC1.onmap = True Then
move = New AIMove
move.UnitAIid = ai.game.Data.UnitObj(z).AIid
move.MoveTo.x = GetRealX(bestI)
move.MoveTo.y = bestY + Top
move.MoveTo.onmap = True
MoveList.AddMove(move)
End If

End If
End If
End If
End If
Next
End Sub


Public Sub SetEscapeAttack()

End Sub

''' <summary>
''' Pulls front units, except temporary protectors, back toward supply, bottleneck positions and own
''' territory while spreading them out. A unit moves only when a reachable cell strictly beats the
''' score of the hex it is on.
''' </summary>
Public Sub SetEscapeMove()

MoveList = New AIMoveList

Dim bestI, bestX, bestY As Integer
Dim bestValue As Integer
Dim i, x, y, z, lowestDistanceValue, nextDistanceValue, maxFriendPlus As Integer
Dim NewOwner As AIMatrix
Dim bestIsDangerous As Boolean
Dim dangerous As Boolean
Dim movecostvalue, divide As Integer
Dim BestAttack As Integer
Dim bestC1, supplySource As Coordinate
Dim oneHasBridge As Boolean
Dim move As AIMove

' Counts arrivals and departures planned in this call, +1 at each destination and -1 at each
' origin. Later units therefore see hexes that earlier units are about to fill.
Dim madeBlockade(Width, Height) As Integer

' NewOwner keeps only Owner cells of value 1 whose supply value is under the 25% range. These are
' then spread out to depth 8, so a spread value of 1 adds 175 and 7 adds 25.
NewOwner = Owner.Clone

For x = 0 To Owner.Width
For y = 0 To Owner.Height
If (ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top) < ai.VAR_SUPPLY_25PERCENT_RANGE) And Owner.Value(x, y) = 1 Then
Else
NewOwner.Value(x, y) = 0
End If
Next
Next

NewOwner.ExpandAndAddValueForAnyRegime(8, True, 9999, False)


For i = 0 To front.units.counter
z = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
If z > -1 Then
If ai.game.Data.UnitObj(z).TempProtector = False Then

x = GetMatrixX(ai.game.Data.UnitObj(z).X)
y = ai.game.Data.UnitObj(z).Y - Top
' The current hex is scored with the same formula as the candidates and becomes the baseline to
' beat.
maxFriendPlus = Max(FriendlyBottleneck.Value(x, y), Max(FriendlyBottleneckIdeal.Value(x, y), FriendlyBottleneckIdealOwnFrontOnly.Value(x, y))) * 3
maxFriendPlus = CInt(maxFriendPlus / 2)
' Supply tiers are tested in order and the first one the supply value does not exceed applies.
' Only the two outer tiers add or subtract a distance term. The last tier can only subtract, once
' the value passes the maximum range.
If ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top) <= ai.VAR_SUPPLY_75PERCENT_RANGE Then
maxFriendPlus += 2100
ElseIf ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top) <= ai.VAR_SUPPLY_50PERCENT_RANGE Then
maxFriendPlus += 1350
ElseIf ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top) <= ai.VAR_SUPPLY_25PERCENT_RANGE Then
maxFriendPlus += 750
maxFriendPlus += (ai.VAR_SUPPLY_MAXIMUM_RANGE - ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top))
ElseIf ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top) <= 998 Then
maxFriendPlus += 450
maxFriendPlus += Min(0, CInt(ai.VAR_SUPPLY_MAXIMUM_RANGE - ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top)))
End If
If NewOwner.Value(x, y) >= 1 And NewOwner.Value(x, y) < 8 Then maxFriendPlus += 25 * (8 - NewOwner.Value(x, y))
' Crowding is the unit count plus planned arrivals plus one, so an empty hex counts 0. Three units
' there plus one arrival gives 5, which is over 3, so a score of 1000 drops to 850.
lowestDistanceValue = ai.map.HexObj(GetRealX(x), y + Top).UnitCounter
lowestDistanceValue += madeBlockade(x, y)
lowestDistanceValue += 1
If lowestDistanceValue > 12 Then
maxFriendPlus = CInt(maxFriendPlus * 0.3)
ElseIf lowestDistanceValue > 9 Then
maxFriendPlus = CInt(maxFriendPlus * 0.5)
ElseIf lowestDistanceValue > 6 Then
maxFriendPlus = CInt(maxFriendPlus * 0.7)
ElseIf lowestDistanceValue > 3 Then
maxFriendPlus = CInt(maxFriendPlus * 0.85)
End If
bestValue = maxFriendPlus
bestI = -1
For x = 0 To Width
For y = 0 To Height

' Candidates may cost up to 100 more than the lowest action points.
If MoveCostMove(i).Value(x, y) <= ai.game.HandyFunctionsObj.GetLowestAp(z, False) + 100 Then


' Skips any cell whose path back to the unit passes an Owner-2 cell holding units. The walk
' follows MoveFromMove until a back-pointer is off the map.
Dim hasSuppliedUnit As Boolean = False
supplySource.onmap = True
supplySource.x = x
supplySource.y = y
Do While supplySource.onmap = True And supplySource.x <= Width And supplySource.y <= Height
If Owner.Value(supplySource.x, supplySource.y) = 2 Then
If ai.game.Data.MapObj(0).HexObj(supplySource.x + Left, supplySource.y + Top).UnitCounter > -1 Then
hasSuppliedUnit = True
End If
End If
supplySource = MoveFromMove(i).Value(supplySource.x, supplySource.y)
Loop
If hasSuppliedUnit Then Continue For

maxFriendPlus = Max(FriendlyBottleneck.Value(x, y), Max(FriendlyBottleneckIdeal.Value(x, y), FriendlyBottleneckIdealOwnFrontOnly.Value(x, y))) * 3
maxFriendPlus = CInt(maxFriendPlus / 2)
If maxFriendPlus > 150 Then
maxFriendPlus = maxFriendPlus
End If
If ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top) <= ai.VAR_SUPPLY_75PERCENT_RANGE Then
maxFriendPlus += 2100
ElseIf ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top) <= ai.VAR_SUPPLY_50PERCENT_RANGE Then
maxFriendPlus += 1350
ElseIf ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top) <= ai.VAR_SUPPLY_25PERCENT_RANGE Then
maxFriendPlus += 750
maxFriendPlus += (ai.VAR_SUPPLY_MAXIMUM_RANGE - ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top))
ElseIf ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top) <= 998 Then
maxFriendPlus += 450
maxFriendPlus += Min(0, CInt(ai.VAR_SUPPLY_MAXIMUM_RANGE - ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top)))
End If
If NewOwner.Value(x, y) >= 1 And NewOwner.Value(x, y) < 8 Then maxFriendPlus += 25 * (8 - NewOwner.Value(x, y))
lowestDistanceValue = ai.map.HexObj(GetRealX(x), y + Top).UnitCounter
lowestDistanceValue += madeBlockade(x, y)
lowestDistanceValue += 1
If lowestDistanceValue > 12 Then
maxFriendPlus = CInt(maxFriendPlus * 0.3)
ElseIf lowestDistanceValue > 9 Then
maxFriendPlus = CInt(maxFriendPlus * 0.5)
ElseIf lowestDistanceValue > 6 Then
maxFriendPlus = CInt(maxFriendPlus * 0.7)
ElseIf lowestDistanceValue > 3 Then
maxFriendPlus = CInt(maxFriendPlus * 0.85)
End If
If maxFriendPlus > bestValue Then
bestValue = maxFriendPlus
bestI = x
bestY = y
End If

End If
Next
Next
If bestI > -1 Then
If (ai.game.Data.UnitObj(z).X = GetRealX(bestI)) And (ai.game.Data.UnitObj(z).Y = (bestY + Top)) Then
Else
bestC1.onmap = True
bestC1.x = bestI
bestC1.y = bestY
If bestC1.onmap = True Then
move = New AIMove
move.UnitAIid = ai.game.Data.UnitObj(z).AIid
move.MoveTo.x = GetRealX(bestI)
move.MoveTo.y = bestY + Top
' Records the planned move in madeBlockade so the crowding factor of later units reflects it.
madeBlockade(bestI, bestY) += 1
madeBlockade(GetMatrixX(ai.game.Data.UnitObj(z).X), ai.game.Data.UnitObj(z).Y - Top) -= 1
move.MoveTo.onmap = True
MoveList.AddMove(move)
End If
End If
End If
End If
End If
Next

End Sub

''' <summary>
''' Replaces MoveList with at most one move for unit unr toward the matrix cell bestx, besty, using
''' the path data of front slot besti. A bestx of -1 or a unit already on the target yields an empty
''' list.
''' </summary>
Public Sub SetProtectorMove(ByVal unr As Integer, ByVal besti As Integer, ByVal bestx As Integer, ByVal besty As Integer)
MoveList = New AIMoveList
Dim x As Integer
Dim move As AIMove
Dim madeBlockade(Width, Height) As Integer
Dim bestC1 As Coordinate
If bestx > -1 Then
If (ai.game.Data.UnitObj(unr).X = GetRealX(bestx)) And (ai.game.Data.UnitObj(unr).Y = besty + Top) Then
Else
bestC1.onmap = True
bestC1.x = bestx
bestC1.y = besty
x = 0
' The walk back along MoveFromMove stops at the first cell within the unit's lowest action points,
' at a step off the matrix, or after 99 steps.
Do While bestC1.onmap = True And bestC1.x > -1 And bestC1.y > -1 And bestC1.x <= Width And bestC1.y <= Height And x < 99
x += 1

If MoveCostMove(besti).Value(bestC1.x, bestC1.y) <= ai.game.HandyFunctionsObj.GetLowestAp(unr, False) Then
Exit Do
Else
bestC1 = MoveFromMove(besti).Value(bestC1.x, bestC1.y)
End If
Loop

bestx = bestC1.x
besty = bestC1.y


If bestC1.onmap = True Then
move = New AIMove
move.UnitAIid = ai.game.Data.UnitObj(unr).AIid
move.MoveTo.x = GetRealX(bestx)
move.MoveTo.y = besty + Top
madeBlockade(bestx, besty) += 1
madeBlockade(GetMatrixX(ai.game.Data.UnitObj(unr).X), ai.game.Data.UnitObj(unr).Y - Top) -= 1
move.MoveTo.onmap = True
MoveList.AddMove(move)
End If
End If
End If
End Sub


''' <summary>
''' Moves or attacks with each naval unit toward front.targetX, targetY, which are used here as map
''' coordinates. MoveList is replaced even when there is no target.
''' </summary>
Public Sub SetNavyMove()

MoveList = New AIMoveList
If front.targetX = -1 Then Exit Sub

Dim bestI, bestY As Integer
Dim bestValue As Integer
Dim i, x, y, z As Integer
Dim bestIsDangerous As Boolean
Dim dangerous As Boolean

Dim dist As Integer
Dim BestAttack As Integer
Dim bestC1 As Coordinate
Dim oneHasBridge As Boolean
Dim move As AIMove

For i = 0 To front.units.counter
z = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
If z > -1 Then


bestValue = 99999
bestI = -1
oneHasBridge = False
' On a hex with no regime, an empty target or one whose first unit belongs to another regime sends
' the search to the neighbours. The last neighbour holding a foreign first unit becomes the target
' for this unit and all later ones, and the unit is marked as not moved.
If ai.map.HexObj(front.targetX, front.targetY).Regime = -1 Then
' conquer
Dim hasOwnPower As Boolean = True
If ai.map.HexObj(front.targetX, front.targetY).UnitCounter > -1 Then
If ai.game.Data.UnitObj(ai.map.HexObj(front.targetX, front.targetY).UnitList(0)).Regime = ai.game.Data.Turn Then
hasOwnPower = False
End If
Else
hasOwnPower = False
End If
If hasOwnPower = False Then
Dim c2 As Coordinate
For x = 1 To 6
c2 = ai.game.HandyFunctionsObj.HexNeighbour(front.targetX, front.targetY, 0, x)
If c2.onmap And c2.x <= Width And c2.y <= Height Then
If ai.map.HexObj(c2.x, c2.y).UnitCounter > -1 Then
If ai.game.Data.UnitObj(ai.map.HexObj(c2.x, c2.y).UnitList(0)).Regime <> ai.game.Data.Turn Then
front.targetX = c2.x
front.targetY = c2.y
ai.game.Data.UnitObj(z).DidMove = False
End If
End If
End If
Next
End If
End If


If ai.game.Data.UnitObj(z).DidMove = False Then
For x = 0 To 5
' The six attack path sets are tried in order and the first that reaches the target within action
' points is used. The move carries AttackOn only when a naval unit is there, and its MoveTo comes
' from that set's back-pointer.
If MoveCostAttack(i, x).Value(front.targetX, front.targetY) <= ai.game.HandyFunctionsObj.GetLowestAp(z, False) Then


move = New AIMove
move.UnitAIid = ai.game.Data.UnitObj(z).AIid

If ai.game.HandyFunctionsObj.HasHexNavyUnit(front.targetX, front.targetY) = True Then
move.AttackOn.x = front.targetX
move.AttackOn.y = front.targetY
move.AttackOn.onmap = True
Else
move.AttackOn.onmap = False
End If
MoveList.AddMove(move)

bestC1 = MoveFromAttack(i, x).Value(front.targetX, front.targetY)
If bestC1.onmap = True Then
move.MoveTo.x = bestC1.x
move.MoveTo.y = bestC1.y
move.MoveTo.onmap = True
End If
oneHasBridge = True
Exit For
End If
Next
' With no attack reach, the unit goes to the reachable hex nearest the target. Hexes whose first
' unit belongs to another regime are skipped, and ties keep the first scanned.
If oneHasBridge = False Then
For x = 0 To Width
For y = 0 To Height
If MoveCostMove(i).Value(x, y) <= ai.game.HandyFunctionsObj.GetLowestAp(z, False) Then
dist = ai.game.HandyFunctionsObj.Distance(x, y, 0, front.targetX, front.targetY, 0, 99)
Dim freePlace As Boolean = True
If map.HexObj(x, y).UnitCounter > -1 Then
If ai.game.Data.UnitObj(map.HexObj(x, y).UnitList(0)).Regime <> ai.game.Data.Turn Then freePlace = False
End If
If freePlace Then
If dist < bestValue Then
bestValue = dist
bestI = x
bestY = y
End If
End If
End If
Next
Next

If bestI > -1 Then
If (ai.game.Data.UnitObj(z).X = bestI) And (ai.game.Data.UnitObj(z).Y = bestY) Then
Else
bestC1.onmap = True
bestC1.x = bestI
bestC1.y = bestY

If bestC1.onmap = True Then
move = New AIMove
move.UnitAIid = ai.game.Data.UnitObj(z).AIid
move.MoveTo.x = GetRealX(bestI)
move.MoveTo.y = bestY + Top
move.MoveTo.onmap = True
MoveList.AddMove(move)
End If
End If

End If
End If
End If
End If
Next


End Sub

End Class
