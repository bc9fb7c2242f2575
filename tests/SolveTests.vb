''' <summary>
''' Builds a catalogue patch and images of it, and creates the shape database from it through the
''' main window's Create Database button.
''' </summary>
Public Class SkyFixture
  Public ReadOnly Folder As String = NewFolder()
  Public ReadOnly CatalogFolder As String = Path.Combine(Folder, "usno")
  Public ReadOnly Database As String
  Public ReadOnly DatabaseLog As String

  ''' <summary>
  ''' The constructor runs once for the whole SolveTests class through xUnit's IClassFixture, so the
  ''' catalogue, both images and the database are built once and shared by every test.
  ''' </summary>
  Public Sub New()
    Directory.CreateDirectory(CatalogFolder)
    Dim stars As List(Of Double()) = WriteCatalog(CatalogFolder)
    ' Both images use the same star list; the False argument gives the image that the theory case
    ' expects to fail for lacking XPIXSZ and YPIXSZ.
    WriteImage(Path.Combine(Folder, "sky.fit"), stars, 30, True)
    WriteImage(Path.Combine(Folder, "noxpixsz.fit"), stars, 30, False)

    ' Emptying the store first means the existence check below depends only on this run of Create
    ' Database.
    EmptyStore()
    RunMainWindow(AddressOf CreateDatabase)
    Database = Path.Combine(Folder, "ShapeIndex20_10.sdf")
    ' The copy is made only if the build produced the database, so a failed build leaves Database
    ' naming a missing file and CreateDatabaseWritesTheSortedShapeIndex reports it with the log as
    ' its message.
    If File.Exists(Path.Combine(StoreFolder, "ShapeIndex20_10.sdf")) Then File.Copy(Path.Combine(StoreFolder, "ShapeIndex20_10.sdf"), Database)
    DatabaseLog = File.ReadAllText(Path.Combine(StoreFolder, "logfile_20_10.txt"))
  End Sub

  ''' <summary>Create Database for a 20 arcmin field over Dec 19.9 to 20.1.</summary>
  Friend Sub CreateDatabase(ByVal form As frmMain)
    ' The values go into the text boxes the way a user would type them, and PerformClick then runs
    ' the button's own handler.
    form.TextRefFov.Text = "20"
    form.TextLowDec.Text = "19.9"
    form.TextHighDec.Text = "20.1"
    form.TextCatalogPath.Text = CatalogFolder
    form.ComboBoxCatalog.SelectedIndex = 1
    form.ButtonCreateDatabase.PerformClick()
  End Sub

  ''' <summary>A home folder whose store holds the settings and, if asked, the database.</summary>
  Public Function Home(ByVal withDatabase As Boolean) As String
    ' Each call gives a separate home whose config.ini points at the shared catalogue; passing
    ' False leaves out the database, which the "arcmins, aborting solve" case relies on.
    Dim homeFolder As String = NewFolder()
    Directory.CreateDirectory(Path.Combine(homeFolder, "SkySolve"))
    File.WriteAllText(Path.Combine(homeFolder, "SkySolve", "config.ini"), Config(CatalogFolder, 5))
    If withDatabase Then File.Copy(Database, Path.Combine(homeFolder, "SkySolve", "ShapeIndex20_10.sdf"))
    Return homeFolder
  End Function
End Class

Public Class SolveTests
  Implements IClassFixture(Of SkyFixture)

  Private ReadOnly sky As SkyFixture

  Public Sub New(ByVal fixture As SkyFixture)
    sky = fixture
  End Sub

  <Fact>
  Public Sub CreateDatabaseWritesTheSortedShapeIndex()
    ' The log is the failure message, so a missing database shows why Create Database failed.
    Assert.True(File.Exists(sky.Database), sky.DatabaseLog)
    Assert.Contains("Database sort and replace complete", sky.DatabaseLog)
    Assert.False(File.Exists(Path.Combine(StoreFolder, "Temp20_10.sdf")))
    ' If the "areas with N shapes" line is absent, the group value is empty and CInt throws, which
    ' fails the test.
    Dim shapes As Integer = CInt(Regex.Match(sky.DatabaseLog, "areas with (\d+) shapes").Groups(1).Value)
    Assert.InRange(shapes, 50, 2000)
  End Sub

  <Fact>
  Public Sub AbortInTheLogWindowStopsCreateDatabaseAndDeletesThePartialDatabase()
    ' This test rebuilds the database in a cleared store and does not use the fixture's copy.
    EmptyStore()

    RunMainWindow(Sub(form)
                    ' TextChanged fires on each log update, so Abort is clicked as soon as a
                    ' "Current Dec" line appears, partway through generation.
                    AddHandler fLogForm.TextLog.TextChanged, Sub(sender, e)
                                                               If fLogForm.TextLog.Text.Contains("Current Dec") Then fLogForm.ButtonAbort.PerformClick()
                                                             End Sub
                    sky.CreateDatabase(form)
                  End Sub)

    Assert.Contains("Database Generation aborted by user", File.ReadAllText(Path.Combine(StoreFolder, "logfile_20_10.txt")))
    Assert.False(File.Exists(Path.Combine(StoreFolder, "ShapeIndex20_10.sdf")))
  End Sub

  <Fact>
  Public Sub CreateDatabaseKeepsTheSourceWhenTheSortCannotReadIt()
    EmptyStore()
    Dim source As String = Path.Combine(StoreFolder, "ShapeIndex20_10.sdf")
    Dim damaged(4095) As Byte
    ' TextChanged keeps firing as the log grows, and this flag limits the overwrite to the first
    ' time "Creating temp database" appears.
    Dim damageDone As Boolean = False
    Dim messageBoxes As Integer = 0
    ' Closes the message box that reports the failure.
    Dim closeMessageBox As EventHandler = Sub(sender, e)
                                            For Each box As Form In Application.OpenForms.OfType(Of Form).Where(Function(f) Not TypeOf f Is frmMain AndAlso Not TypeOf f Is frmLog).ToList()
                                              messageBoxes += 1
                                              box.Close()
                                            Next
                                          End Sub
    ' Application.Idle runs whenever the message loop empties, which lets the handler find the
    ' message box; every open form other than the main and log windows counts as one.
    AddHandler Application.Idle, closeMessageBox

    RunMainWindow(Sub(form)
                    ' The source turns unreadable once the sort has logged that it starts.
                    AddHandler fLogForm.TextLog.TextChanged, Sub(sender, e)
                                                               If damageDone OrElse Not fLogForm.TextLog.Text.Contains("Creating temp database") Then Return
                                                               File.WriteAllBytes(source, damaged)
                                                               damageDone = True
                                                             End Sub
                    sky.CreateDatabase(form)
                  End Sub)
    RemoveHandler Application.Idle, closeMessageBox
    Dim kept() As Byte = File.ReadAllBytes(source)
    Dim log As String = File.ReadAllText(Path.Combine(StoreFolder, "logfile_20_10.txt"))
    ' The temp file the sort leaves would be taken for one that Create Database leaves.
    EmptyStore()

    ' One box means the failure was reported once, and kept matching the damaged bytes shows that
    ' the sort neither replaced nor deleted the source.
    Assert.Equal(1, messageBoxes)
    Assert.Equal(damaged, kept)
    Assert.DoesNotContain("Database sort and replace complete", log)
  End Sub

  <Fact>
  Public Sub UnattendedSolveFindsTheCentreAndWritesItIntoTheImage()
    ' The solve writes cards into the image, so it runs on a copy and leaves sky.fit unchanged for
    ' the other tests.
    Dim image As String = Path.Combine(sky.Folder, "solved.fit")
    File.Copy(Path.Combine(sky.Folder, "sky.fit"), image)

    Dim log As String = SolveUnattended(sky.Home(True), image)

    Assert.Contains("Test PinPoint solve succeeded", log)
    Dim cards As String = Header(image)
    Assert.Contains("SKYSOLVE= 'True    '", cards)
    Assert.Contains("HISTORY Image solved using SkySolve", cards)
    Dim ra As Match = Regex.Match(cards, "OBJCTRA = '(\d+) (\d+) ([\d.]+)")
    ' The Dec pattern accepts only a leading plus sign, matching the northern field built by the
    ' fixture.
    Dim dec As Match = Regex.Match(cards, "OBJCTDEC= '\+(\d+) (\d+) ([\d.]+)")
    Dim raHours As Double = CDbl(ra.Groups(1).Value) + CDbl(ra.Groups(2).Value) / 60 + CDbl(ra.Groups(3).Value) / 3600
    Dim decDegrees As Double = CDbl(dec.Groups(1).Value) + CDbl(dec.Groups(2).Value) / 60 + CDbl(dec.Groups(3).Value) / 3600
    ' Hours times 15 gives degrees and times 3600 gives arcseconds, and cos(Dec) turns that into
    ' sky distance; at Dec 20, an error of 0.0001 h is 0.0001*15*3600*0.94, about 5.1 arcsec,
    ' which fails the ±3 limit.
    Assert.InRange((raHours - CentreRA) * 15 * 3600 * Math.Cos(CentreDec * Math.PI / 180), -3, 3)
    Assert.InRange((decDegrees - CentreDec) * 3600, -3, 3)
  End Sub

  <Theory>
  <InlineData("missing.fit", True, "Specified image file '{0}' does not exist")>
  <InlineData("noxpixsz.fit", True, "Requires pixel size header keywords (XPIXSZ, YPIXSZ)")>
  <InlineData("sky.fit", False, "arcmins, aborting solve")>
  Public Sub UnattendedSolveReportsWhatStopsIt(ByVal imageName As String, ByVal withDatabase As Boolean, ByVal message As String)
    ' missing.fit is never written, and String.Format puts this full path into the expected
    ' message at {0}.
    Dim image As String = Path.Combine(sky.Folder, imageName)

    Dim log As String = SolveUnattended(sky.Home(withDatabase), image)

    Assert.Contains(String.Format(message, image), log)
    Assert.DoesNotContain("succeeded", log)
  End Sub

End Class
