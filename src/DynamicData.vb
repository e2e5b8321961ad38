''' <summary>
''' A message text (RegimeClass.MessString) split into its elements: text and the fields the
''' player answers (option fields). Elements are written as "[element]...[/element]" with the
''' kind in "[type]...[/type]", as DynamicArea markup is; a text without such markup has none.
''' </summary>
Public Class DynamicData
    ''' <summary>Last used index of element (-1 when empty).</summary>
    Public elementCounter As Integer = -1
    Public element() As DynamicElement = New DynamicElement(-1) {}

    Public Sub New(ByVal s As String)
        If IsNothing(s) Then Exit Sub
        Dim pos As Integer = s.IndexOf("[element]", StringComparison.OrdinalIgnoreCase)
        While pos > -1
            Dim closing As Integer = s.IndexOf("[/element]", pos, StringComparison.OrdinalIgnoreCase)
            If closing = -1 Then closing = s.Length
            Dim part As String = s.Substring(pos, closing - pos)
            elementCounter += 1
            ReDim Preserve element(elementCounter)
            element(elementCounter) = New DynamicElement()
            If String.Equals(GetTag(part, "type"), "optionfield", StringComparison.OrdinalIgnoreCase) Then
                element(elementCounter).type = DynamicType.OptionField
            End If
            pos = s.IndexOf("[element]", closing, StringComparison.OrdinalIgnoreCase)
        End While
    End Sub

    ''' <summary>The trimmed text between [tag] and [/tag] in s, "" when missing.</summary>
    Private Function GetTag(ByVal s As String, ByVal tag As String) As String
        Dim a As Integer = s.IndexOf("[" & tag & "]", StringComparison.OrdinalIgnoreCase)
        If a = -1 Then Return ""
        a += tag.Length + 2
        Dim b As Integer = s.IndexOf("[/" & tag & "]", a, StringComparison.OrdinalIgnoreCase)
        If b = -1 Then Return ""
        Return s.Substring(a, b - a).Trim()
    End Function
End Class
