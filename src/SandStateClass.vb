''' <summary>
''' The areas of a delegation state and the map of which hex belongs to which area
''' (sandAreaMatrix.Value(x, y) = area id, 0 = none); sandAreaMatrixOrig is the same map as it was
''' set up. sandAreaCounter holds the last used index of sandArea (-1 when empty).
''' </summary>
<Serializable()> Public Class SandStateClass
    Public sandAreaCounter As Integer = -1
    Public sandArea() As SandAreaClass = New SandAreaClass(-1) {}
    Public sandAreaMatrix As MapMatrix2
    Public sandAreaMatrixOrig As MapMatrix2
    ' 1 when areas are made for the higher HQs, 0 otherwise (copied from game.delegateHigherHQ).
    Public delegateHigherHQ As Integer

    ''' <summary>twidth and theight are the map's last column and row index.</summary>
    Public Sub New(Optional ByVal twidth As Integer = -1, Optional ByVal theight As Integer = -1)
        sandAreaMatrix = New MapMatrix2(twidth, theight)
        sandAreaMatrixOrig = New MapMatrix2(twidth, theight)
    End Sub

    ''' <summary>The area with this id, Nothing when there is none.</summary>
    Public Function FindArea(ByVal tid As Integer) As SandAreaClass
        For i As Integer = 0 To sandAreaCounter
            If sandArea(i).id = tid Then Return sandArea(i)
        Next
        Return Nothing
    End Function

    Public Sub AddArea(ByVal tarea As SandAreaClass)
        sandAreaCounter += 1
        ReDim Preserve sandArea(sandAreaCounter)
        sandArea(sandAreaCounter) = tarea
    End Sub

    ''' <summary>Removes the area with this id.</summary>
    Public Sub RemoveArea(ByVal tid As Integer)
        For i As Integer = sandAreaCounter To 0 Step -1
            If sandArea(i).id = tid Then
                For j As Integer = i To sandAreaCounter - 1
                    sandArea(j) = sandArea(j + 1)
                Next
                sandAreaCounter -= 1
                ReDim Preserve sandArea(sandAreaCounter)
            End If
        Next
    End Sub
End Class
