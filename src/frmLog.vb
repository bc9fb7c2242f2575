Friend Class frmLog
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' GenerateIndex reads abortSolve once per area, SolveImage in its star loop.
	''' </summary>
	Private Sub ButtonAbort_Click(ByVal sender As System.Object, _
						  ByVal e As System.EventArgs) Handles ButtonAbort.Click
		abortSolve = True
	End Sub
End Class
