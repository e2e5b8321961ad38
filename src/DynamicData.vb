''' <summary>
''' A message text (RegimeClass.MessString) split into its elements: text and the fields the
''' player answers (option fields).
''' </summary>
Public Class DynamicData
    ''' <summary>Last used index of element (-1 when empty).</summary>
    Public elementCounter As Integer = -1
    Public element() As DynamicElement = New DynamicElement(-1) {}

    Public Sub New(ByVal s As String)
        Throw New NotImplementedException() ' issue 5: parse a message text into elements
    End Sub
End Class
