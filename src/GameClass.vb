Public Class DC5PlannedMove
	Public AIid As Integer
	Public Slot As Integer
	Public FromX As Integer
	Public FromY As Integer
	Public Destination As Coordinate
	Public Cost As Integer
	Public Priority As Double
	Public Path As List(Of Coordinate) = New List(Of Coordinate)
End Class

Public Class DC5ManeuverPlan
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
	Public SplitAIid As Integer = -1
	Public SplitMode As Integer
	Public SplitX As Integer
	Public SplitY As Integer
	Public SplitTargets As List(Of Coordinate) = New List(Of Coordinate)
End Class


Public Class GameClassSmall
	''' <summary>
	''' Taken from the application base directory, so it does not depend on the current working
	''' directory.
	''' </summary>
	Public AppPath As String = AppDomain.CurrentDomain.BaseDirectory
	Public Data As DataClass
	Public HandyFunctionsObj As HandyFunctionsclass

	Public Sub New()
		HandyFunctionsObj = New HandyFunctionsclass(Nothing)
	End Sub

End Class
