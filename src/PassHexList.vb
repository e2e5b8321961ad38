''' <summary>
''' Keeps a growable list of hex coordinates, each with a move type and an optional data1 value, in
''' two parallel arrays indexed 0 to counter, where counter is -1 when empty. AddCoord appends an
''' entry and Exists searches linearly for one. Every method first calls WaitAndBlock, which loops
''' with 1 ms sleeps until it claims the blocked flag, and each exit path clears the flag before
''' returning.
''' </summary>
Public Class PassHexList
#Region "Variables"
    Public counter As Integer
    Public coord() As Coordinate
    Public moveType() As Integer
    Public maxcounter As Integer
    Private blocked As Boolean = False
    Private ReadOnly blockLock As New Object()
#End Region

	Public Sub New()
        ' Starts with room for 100 entries, indices 0 to 99, matching maxcounter.
        ReDim coord(99)
        ReDim moveType(99)
		counter = - 1
        maxcounter = 99
	End Sub

    Private Sub WaitAndBlock()
        Do
            SyncLock blockLock
                If Not blocked Then
                    blocked = True
                    Return
                End If
            End SyncLock
            System.Threading.Thread.Sleep(1)
        Loop
    End Sub

    Public Sub AddCoord(ByVal x As Integer, ByVal y As Integer, ByVal tMoveType As Integer)
		WaitAndBlock()
		
        counter += 1
        ' Grows both arrays by 100 together so they stay the same length. The 101st entry (counter
        ' 100) resizes them to indices 0 to 199.
        If counter > maxcounter Then
            maxcounter += 100
            ReDim Preserve coord(maxcounter)
            ReDim Preserve moveType(maxcounter)
        End If
        coord(counter).x = x
        coord(counter).y = y
        coord(counter).map = 0
        coord(counter).onmap = True
        moveType(counter) = tMoveType
        blocked = False
    End Sub

    Public Sub AddCoord(ByVal x As Integer, ByVal y As Integer, ByVal tMoveType As Integer, ByVal data1 As Integer)
        WaitAndBlock()

        counter += 1
        If counter > maxcounter Then
            maxcounter += 100
            ReDim Preserve coord(maxcounter)
            ReDim Preserve moveType(maxcounter)
        End If
        coord(counter).x = x
        coord(counter).y = y
        coord(counter).map = 0
        coord(counter).onmap = True
        coord(counter).data1 = data1
        moveType(counter) = tMoveType
        blocked = False
    End Sub

	Public Function Exists(ByVal x As Integer, ByVal y As Integer, ByVal tMoveType As Integer) As Boolean
		WaitAndBlock()
		
		If counter = - 1 Then
			blocked = False
			Exists = False
			Exit Function
		End If
		
		Dim a, c As Integer
        c = counter

        For a = 0 To c
            ' A match needs x, y and move type all equal; the four-argument overload also requires
            ' data1 to match.
            If coord(a).x = x And coord(a).y = y And moveType(a) = tMoveType Then
                blocked = False
                Return True
            End If
        Next
		blocked = False
		Exists = False
	End Function

    Public Function Exists(ByVal x As Integer, ByVal y As Integer, ByVal tMoveType As Integer, ByVal data1 As Integer) As Boolean
        WaitAndBlock()

        If counter = -1 Then
            blocked = False
            Exists = False
            Exit Function
        End If

        Dim a, c As Integer
        c = counter

        For a = 0 To c
            If coord(a).x = x And coord(a).y = y And moveType(a) = tMoveType And coord(a).data1 = data1 Then
                blocked = False
                Return True
            End If
        Next
        blocked = False
        Exists = False
    End Function
End Class
