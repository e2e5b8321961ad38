''' <summary>
''' Program-wide values that the code reaches without a qualifier.
''' </summary>
Public Module Globals
    ''' <summary>The one random source shared by the whole program.</summary>
    Public RandyNumber As New Random()

    ' Result hand-off from the editor form's bridge and infrastructure dialogs (Form3) to the
    ' window that opened them: set the instruction flag, the dialog mode and the order result.
    Public form3_returnInstruction As Boolean
    Public form3_data1 As Integer
    Public form3_orderResult As OrderResult
End Module
