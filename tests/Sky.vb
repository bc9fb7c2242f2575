<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: a seeded catalogue patch, FITS images rendered from it, and the program run as
''' Module1.Main runs it, in this process or as its own.
''' </summary>
Friend Module Sky
  Public Const CentreRA As Double = 10.06
  Public Const CentreDec As Double = 20.0
  ' Arcseconds per pixel: 206.265 * XPIXSZ / FOCALLEN
  Private Const Scale As Double = 1.2
  Private Const Size As Integer = 1000

  Public ReadOnly Property StoreFolder() As String
    Get
      Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SkySolve")
    End Get
  End Property

  Public Function NewFolder() As String
    Dim folder As String = Path.Combine(Path.GetTempPath(), "skysolve-" & Guid.NewGuid().ToString("N"))
    Directory.CreateDirectory(folder)
    Return folder
  End Function

  Public Sub EmptyStore()
    If Directory.Exists(StoreFolder) Then Directory.Delete(StoreFolder, True)
  End Sub

  Public Function Config(ByVal catalogPath As String, ByVal catalogType As Integer) As String
    Return "timeLimit,120" & vbLf & "distanceThreshold,0.02" & vbLf & "geometryTolerance,1.5" & vbLf & "lastPath,/tmp" & vbLf &
           "catalogPath," & catalogPath & vbLf & "lowDec,-10" & vbLf & "highDec,30" & vbLf & "catalogType," & catalogType & vbLf
  End Function

  ''' <summary>
  ''' Starts the program as Module1.Main does; once the main window shows, act runs on it and the
  ''' window is closed.
  ''' </summary>
  Public Sub RunMainWindow(ByVal act As Action(Of frmMain))
    Dim failure As Exception = Nothing
    Dim handler As EventHandler = Nothing
    handler = Sub(sender, e)
                If fMainForm Is Nothing OrElse Not fMainForm.Visible Then Return
                RemoveHandler Application.Idle, handler
                Try
                  act(fMainForm)
                Catch ex As Exception
                  failure = ex
                End Try
                If Not fMainForm.IsDisposed Then fMainForm.Close()
              End Sub
    AddHandler Application.Idle, handler
    Module1.Main(New String() {})
    If failure IsNot Nothing Then Throw New Exception("In the main window", failure)
  End Sub

  ''' <summary>
  ''' Runs the program with the image path as its only argument, with home as the user's home
  ''' folder, and returns the log it wrote.
  ''' </summary>
  Public Function SolveUnattended(ByVal home As String, ByVal imagePath As String) As String
    Dim start As New ProcessStartInfo("mono", """" & GetType(frmMain).Assembly.Location & """ """ & imagePath & """")
    start.UseShellExecute = False
    start.EnvironmentVariables("HOME") = home
    start.EnvironmentVariables("MONO_IOMAP") = "all"
    Using program As Process = Process.Start(start)
      If Not program.WaitForExit(300000) Then
        program.Kill()
        Throw New TimeoutException("The unattended solve did not end")
      End If
    End Using
    Return File.ReadAllText(Path.Combine(home, "SkySolve", "logfile.txt"))
  End Function

  ''' <summary>
  ''' A seeded patch of 3000 stars, RA 10h00m to 10h09m and Dec 19 to 21, written as stars.csv
  ''' with the zone0900.acc that marks a USNO A2.0 folder. Each star is RA hours, Dec, magnitude.
  ''' </summary>
  Public Function WriteCatalog(ByVal folder As String) As List(Of Double())
    Dim random As New Random(7)
    Dim stars As New List(Of Double())
    Dim lines As New List(Of String)
    For n As Integer = 1 To 3000
      Dim star() As Double = {10 + 0.15 * random.NextDouble(), 19 + 2 * random.NextDouble(), 11 + 5 * Math.Sqrt(random.NextDouble())}
      stars.Add(star)
      lines.Add(String.Join(",", Array.ConvertAll(star, Function(v) v.ToString("R", CultureInfo.InvariantCulture))))
    Next
    File.WriteAllLines(Path.Combine(folder, "stars.csv"), lines)
    File.WriteAllText(Path.Combine(folder, "zone0900.acc"), "")
    Return stars
  End Function

  ''' <summary>
  ''' Renders the stars about the known centre, turned by rotation degrees, into a 1000 by 1000
  ''' 16-bit FITS image at 1.2 arcseconds per pixel, with Gaussian stars and seeded noise.
  ''' </summary>
  Public Sub WriteImage(ByVal imagePath As String, ByVal stars As List(Of Double()), ByVal rotation As Double, ByVal withXPixelSize As Boolean)
    Dim radian As Double = Math.PI / 180
    Dim random As New Random(11)
    Dim image(Size - 1, Size - 1) As Double
    For r As Integer = 0 To Size - 1
      For c As Integer = 0 To Size - 1
        image(r, c) = 1000 + 10 * Math.Sqrt(-2 * Math.Log(1 - random.NextDouble())) * Math.Cos(2 * Math.PI * random.NextDouble())
      Next
    Next
    Dim d0 As Double = CentreDec * radian
    For Each star As Double() In stars
      ' Tangent-plane coordinates in arcseconds, east and north
      Dim d As Double = star(1) * radian
      Dim da As Double = (star(0) - CentreRA) * 15 * radian
      Dim cosc As Double = Math.Sin(d0) * Math.Sin(d) + Math.Cos(d0) * Math.Cos(d) * Math.Cos(da)
      Dim xi As Double = Math.Cos(d) * Math.Sin(da) / cosc / radian * 3600
      Dim eta As Double = (Math.Cos(d0) * Math.Sin(d) - Math.Sin(d0) * Math.Cos(d) * Math.Cos(da)) / cosc / radian * 3600
      Dim x As Double = (Size - 1) / 2 + (xi * Math.Cos(rotation * radian) - eta * Math.Sin(rotation * radian)) / Scale
      Dim y As Double = (Size - 1) / 2 + (xi * Math.Sin(rotation * radian) + eta * Math.Cos(rotation * radian)) / Scale
      Dim peak As Double = 20000 * Math.Pow(10, -0.4 * (star(2) - 11))
      For r As Integer = Math.Max(0, CInt(y) - 6) To Math.Min(Size - 1, CInt(y) + 6)
        For c As Integer = Math.Max(0, CInt(x) - 6) To Math.Min(Size - 1, CInt(x) + 6)
          image(r, c) += peak * Math.Exp(-((c - x) ^ 2 + (r - y) ^ 2) / (2 * 1.3 ^ 2))
        Next
      Next
    Next

    Dim cards As New List(Of String) From {"SIMPLE  =                    T", "BITPIX  =                   16", "NAXIS   =                    2",
      "NAXIS1  =                 1000", "NAXIS2  =                 1000", "BZERO   =                32768", "BSCALE  =                    1",
      "YPIXSZ  =                   12", "FOCALLEN=              2062.65"}
    If withXPixelSize Then cards.Add("XPIXSZ  =                   12")
    cards.Add("END")
    Dim header As String = String.Concat(cards.ConvertAll(Function(card) card.PadRight(80)))
    Using output As New BinaryWriter(File.Create(imagePath))
      output.Write(Text.Encoding.ASCII.GetBytes(header.PadRight(2880)))
      For r As Integer = 0 To Size - 1
        For c As Integer = 0 To Size - 1
          Dim raw As Integer = CInt(Math.Min(65535, Math.Max(0, image(r, c)))) - 32768
          output.Write(CByte((raw >> 8) And 255))
          output.Write(CByte(raw And 255))
        Next
      Next
    End Using
  End Sub

  ''' <summary>The header cards of a FITS file as one string.</summary>
  Public Function Header(ByVal imagePath As String) As String
    Dim cards As String = Text.Encoding.ASCII.GetString(File.ReadAllBytes(imagePath), 0, 2880 * 2)
    Return cards.Substring(0, cards.IndexOf("END     "))
  End Function
End Module
