' Globals hold the solve settings, an abort flag, both form references and the file to solve, so
' the forms can share them. Main takes the file from the command line, hooks an
' unhandled-exception handler, creates both forms and runs the main form's message loop. The
' handler writes the exception to the event log; if that fails, it shows a message box and exits.
Option Strict Off
Option Explicit On

Module Module1

  Public timeLimit As Integer
  Public distanceThreshold As Single
  Public geometryTolerance As Single
  Public lastPath As String

  Public catalogPath As String
  Public lowDec As Single
  Public highDec As Single
  Public catalogType As Integer
  Public minTargetFov As Integer

  Public abortSolve As Boolean

  Public fMainForm As frmMain
  Public fLogForm As frmLog

  Public fileToSolve As String

  Private Sub CurrentDomain_UnhandledException( _
  ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
    Try
      Dim strErrorMessage As String
      Dim exceptionDetail As Exception = e.ExceptionObject
      strErrorMessage = _
      "An application error occurred. Please contact the adminstrator " _
      + "with the following information:" + ControlChars.Lf + ControlChars.Lf
      ' Create an EventLog instance and assign its source.
      If Not System.Diagnostics.EventLog.SourceExists("ThreadException") Then
        System.Diagnostics.EventLog.CreateEventSource("ThreadException", "Application")
      End If
      Dim myLog As New System.Diagnostics.EventLog()
      myLog.Source = "ThreadException"
      ' Write an informational entry to the event log.
      myLog.WriteEntry(strErrorMessage & exceptionDetail.Message & ControlChars.Lf & ControlChars.Lf & "Stack Trace:" & ControlChars.Lf & exceptionDetail.StackTrace)
    Catch exceptionObj As Exception
      Try
        MessageBox.Show("Fatal Non-UI Error. Could not write the error to the event log. Reason: " _
        + exceptionObj.Message, "Fatal Non-UI Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Finally
        ' Exit sits in Finally, so it runs even if showing the message box throws.
        Application.Exit()
      End Try
    End Try
  End Sub


  Sub Main(ByVal args() As String)

    fileToSolve = ""
    ' Only the last argument is kept; with no arguments the file stays empty.
    For Each arg As String In args
      fileToSolve = arg
    Next

    Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
    AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException

    fMainForm = New frmMain
    fLogForm = New frmLog
    ' Closing the main form ends the message loop and returns from Main.
    Application.Run(fMainForm)

  End Sub


End Module
