Option Strict Off
Option Explicit On
Public Class PlugIn

  Private fMainForm As frmMain

  Sub DoModal(ByVal Doc As MaxIm.Document)
    ' Each call opens a new non-blocking form; the field keeps only the latest. Module1.Main
    ' never runs for a plug-in, so what the form needs from it is set here.
    fileToSolve = ""
    If fLogForm Is Nothing Then fLogForm = New frmLog
    fMainForm = New frmMain
    fMainForm.Show()
  End Sub

  ReadOnly Property name() As String
    Get
      name = "SkySolve"
    End Get
  End Property

End Class
