''' <summary>The answer of HandyFunctionsclass.CanProduceItem.</summary>
Public Class CanProduceItemResult
    Public result As Boolean
End Class
