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

''' <summary>
''' The game: its data, the interface state, the helpers and engines, the main form, and the
''' fonts, colours and sprite ids that the windows draw with.
''' </summary>
Public Class GameClass
    Public AppPath As String = AppDomain.CurrentDomain.BaseDirectory
    Public Data As DataClass
    Public EditObj As EditClass
    Public HandyFunctionsObj As HandyFunctionsclass
    Public FormRef As Form1
    Public ScreenWidth As Integer = 1920
    Public ScreenHeight As Integer = 1080
    Public RealScreenWidth As Integer = 1920
    Public RealScreenHeight As Integer = 1080
    Public ModOpeningSoundtrack As String = "opening.wav"

    ' Fonts
    Public introfont1b As Font = New Font(FontFamily.GenericSansSerif, 36, FontStyle.Bold, GraphicsUnit.Pixel)
    Public introfont2b As Font = New Font(FontFamily.GenericSansSerif, 54, FontStyle.Bold, GraphicsUnit.Pixel)
    Public introfont3 As Font = New Font(FontFamily.GenericSerif, 96, FontStyle.Bold, GraphicsUnit.Pixel)
    Public MarcFont3 As Font = New Font(FontFamily.GenericSansSerif, 16, FontStyle.Bold, GraphicsUnit.Pixel)
    Public MarcFont4 As Font = New Font(FontFamily.GenericSansSerif, 14, FontStyle.Regular, GraphicsUnit.Pixel)

    Public Sub New()
        TGame = Me
        EditObj = New EditClass(AppPath & "editobj.txt")
        HandyFunctionsObj = New HandyFunctionsclass(Me)
        Data = New DataClass(25, 25, False)
    End Sub
End Class
