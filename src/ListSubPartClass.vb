''' <summary>
''' A list of rows (ListClass) with a header row: trows rows of trowheight pixels below it, so the
''' part is twidth wide and (trows + 1) * trowheight high. Click returns the id of the row hit.
''' Painting is issue 5's; until then the part is blank.
''' </summary>
Public Class ListSubPartClass
    Inherits SubPartClass

    Public ListObj As ListClass
    Public ListSize As Integer
    Public Width As Integer
    Public Height As Integer
    ' Index of the selected row, -1 for none.
    Public SelectNr As Integer
    Public game As GameClass
    ' The meaning of arguments 6 to 9, 11, 13, 17, 20 and 21 is not known from the callers.
    Public Flag6 As Boolean
    Public Text7 As String
    Public Flag8 As Boolean
    Public Flag9 As Boolean
    ' Index of the first row shown (scroll position).
    Public TopItem As Integer
    Public Flag11 As Boolean
    ' Width of the name column; the value columns share the rest.
    Public ValueWidth As Integer
    Public Flag13 As Boolean
    Public BackBitmap As Bitmap
    Public BackX As Integer
    Public BackY As Integer
    Public Flag17 As Boolean
    Public OwnFont As Font
    Public RowHeight As Integer
    Public Flag20 As Boolean
    Public Flag21 As Boolean

    Public Sub New(ByVal tlist As ListClass, ByVal trows As Integer, ByVal twidth As Integer, Optional ByVal tselect As Integer = -1, Optional ByVal tgame As GameClass = Nothing, Optional ByVal tflag6 As Boolean = False, Optional ByVal ttext7 As String = "", Optional ByVal tflag8 As Boolean = False, Optional ByVal tflag9 As Boolean = False, Optional ByVal ttopitem As Integer = 0, Optional ByVal tflag11 As Boolean = False, Optional ByVal tvaluewidth As Integer = 50, Optional ByVal tflag13 As Boolean = False, Optional ByVal tbackbitmap As Bitmap = Nothing, Optional ByVal tbackx As Integer = 0, Optional ByVal tbacky As Integer = 0, Optional ByVal tflag17 As Boolean = True, Optional ByVal tfont As Font = Nothing, Optional ByVal trowheight As Integer = 16, Optional ByVal tflag20 As Boolean = False, Optional ByVal tflag21 As Boolean = False)
        ListObj = tlist
        ListSize = trows
        Width = twidth
        SelectNr = tselect
        game = tgame
        Flag6 = tflag6
        Text7 = ttext7
        Flag8 = tflag8
        Flag9 = tflag9
        TopItem = ttopitem
        Flag11 = tflag11
        ValueWidth = tvaluewidth
        Flag13 = tflag13
        BackBitmap = tbackbitmap
        BackX = tbackx
        BackY = tbacky
        Flag17 = tflag17
        OwnFont = tfont
        RowHeight = trowheight
        Flag20 = tflag20
        Flag21 = tflag21
        Height = (trows + 1) * trowheight
        MakeOwnBitmap(Width, Height)
    End Sub

    ''' <summary>The id (ListValue) of the row hit, -1 when no row was hit.</summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Throw New NotImplementedException() ' issue 5: list hit test (rows, scrolling)
    End Function
End Class
