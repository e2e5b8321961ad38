''' <summary>
''' Small wrapper around worker threads.
''' </summary>
Public NotInheritable Class DC5ScoreConcurrency
	''' <summary>
	''' Each thread keeps its own depth, so nesting counts only Enter and Leave calls made on the
	''' current thread.
	''' </summary>
	<ThreadStatic>
	Private Shared _candidateWorkerDepth As Integer

	Private Sub New()
	End Sub

	Public Shared ReadOnly Property InCandidateWorker() As Boolean
		Get
			Return _candidateWorkerDepth > 0
		End Get
	End Property

	Friend Shared Sub EnterCandidateWorker()
		_candidateWorkerDepth += 1
	End Sub

	Friend Shared Sub LeaveCandidateWorker()
		_candidateWorkerDepth -= 1
	End Sub

	Public Shared Sub Invoke(ParamArray actions() As Action)
		' Inside a candidate worker, or with one processor, the actions run in order on the
		' calling thread.
		If InCandidateWorker OrElse Environment.ProcessorCount <= 1 Then
			For Each action As Action In actions
				action()
			Next
		Else
			Parallel.Invoke(actions)
		End If
	End Sub
End Class
