''' <summary>
''' A regime's delegation: the computer moves the regime's troops by areas (sandState), each with
''' its units, objectives, stance and priority; subFrontState holds the sub-fronts of the areas
''' (Nothing until they are made). Held by RegimeClass.sandAI and saved with the game.
''' </summary>
<Serializable()> Public Class SandAIClass
    Public sandState As SandStateClass
    Public subFrontState As SandStateClass
    ' Read at the end of the turn: an active delegation that has not run is offered to the player.
    Public active As Boolean
    ' True once it has run this turn.
    Public didRun As Boolean
    ' The constructor's argument; its meaning is not known from the callers (both pass False).
    Public initFlag As Boolean

    Public Sub New(ByVal tflag As Boolean)
        initFlag = tflag
        Dim w As Integer = -1
        Dim h As Integer = -1
        If Not IsNothing(DrawMod.TGame) AndAlso Not IsNothing(DrawMod.TGame.Data) AndAlso Not IsNothing(DrawMod.TGame.Data.MapObj) Then
            w = DrawMod.TGame.Data.MapObj(0).MapWidth
            h = DrawMod.TGame.Data.MapObj(0).MapHeight
        End If
        sandState = New SandStateClass(w, h)
    End Sub

    Public Sub AutoSetup(ByVal tdepth As Integer, ByVal tflag As Boolean, ByVal tunr As Integer)
        Throw New NotImplementedException() ' issue 11: delegation auto setup
    End Sub

    ''' <summary>Like AutoSetup, for the selected unit tunr.</summary>
    Public Sub AutoSetupPartial(ByVal tdepth As Integer, ByVal tflag As Boolean, ByVal tunr As Integer)
        Throw New NotImplementedException() ' issue 11: delegation partial auto setup
    End Sub

    Public Sub ReSetup(ByVal tflag As Boolean)
        Throw New NotImplementedException() ' issue 11: delegation re-setup
    End Sub

    Public Sub PrepareExecuteDelegate(ByVal tflag As Boolean)
        Throw New NotImplementedException() ' issue 11: prepare the delegated orders
    End Sub

    ''' <summary>Splits tarea by the HQ unit thq.</summary>
    Public Sub SplitArea(ByVal tarea As SandAreaClass, ByVal thq As Integer)
        Throw New NotImplementedException() ' issue 11: split a delegation area
    End Sub

    Public Sub JoinArea(ByVal tarea As SandAreaClass, ByVal tarea2 As SandAreaClass)
        Throw New NotImplementedException() ' issue 11: join two delegation areas
    End Sub
End Class
