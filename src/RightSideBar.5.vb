Partial Public Class RightSideBar
    Inherits WindowClass

    ''' <summary>
    ''' Draws the whole panel and creates every button and mouse region the click handler tests.
    ''' </summary>
    Public Sub dostuff()
        Throw New NotImplementedException() ' issue 6: right sidebar (RightSideBar.dostuff)
    End Sub
End Class
