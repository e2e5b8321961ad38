''' <summary>
''' What a window hands back to its screen: commands (kind, value) for the screen to carry out,
''' and whether the window took the input and must be redrawn.
''' </summary>
Public Class WindowReturnClass
    Public Counter As Integer = -1
    Public CommandType() As Integer = New Integer(-1) {}
    Public CommandData() As Integer = New Integer(-1) {}
    Public Flag As Boolean
    Public Overlay As Boolean
    Public NoMouseClickBelow As Boolean
    Public allowOtherMouseOverWindow As Boolean

    Public Sub AddCommand(ByVal kind As Integer, ByVal value As Integer)
        Counter += 1
        ReDim Preserve CommandType(Counter)
        ReDim Preserve CommandData(Counter)
        CommandType(Counter) = kind
        CommandData(Counter) = value
    End Sub

    Public Sub SetFlag(ByVal tflag As Boolean)
        Flag = tflag
    End Sub

    Public Sub SetOverlay(ByVal toverlay As Boolean)
        Overlay = toverlay
    End Sub
End Class
