''' <summary>
''' The editor dialog: edits the hex, unit or historical unit named by Initialize's mode.
''' </summary>
Public Class Form3
    Inherits System.Windows.Forms.Form

    Private formref As Form1

    Public Sub New(ByVal tformref As Form1)
        formref = tformref
    End Sub

    ''' <summary>Opens the dialog in mode (36 historical unit, 37 unit, 41, 47, 87 hex) for a (and b).</summary>
    Public Sub Initialize(ByVal data As DataClass, ByVal mode As Integer, ByVal a As Integer, Optional ByVal b As Integer = -1, Optional ByVal tGame As GameClass = Nothing)
        Throw New NotImplementedException() ' issue 13: Form3
    End Sub
End Class
