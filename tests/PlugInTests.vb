''' <summary>
''' Creates the plug-in as a host does and checks that DoModal leaves one main window showing,
''' filled from the stored config file.
''' </summary>
Public Class PlugInTests

  <Fact>
  Public Sub DoModalOpensTheSettingsWindowWithTheSavedSettings()
    ' A host that loads the plug-in has never run Module1.Main.
    fileToSolve = Nothing
    fLogForm = Nothing
    EmptyStore()
    Directory.CreateDirectory(StoreFolder)
    File.WriteAllText(Path.Combine(StoreFolder, "config.ini"), Config("/data/usno", 5))
    Dim plugIn As New PlugIn

    plugIn.DoModal(New MaxIm.Document)

    ' Single also fails the test if no frmMain, or more than one, is open.
    Dim form As frmMain = Application.OpenForms.OfType(Of frmMain).Single()
    Try
      Assert.Equal("SkySolve", plugIn.name)
      Assert.True(form.Visible)
      Assert.Equal("120|/data/usno|USNO A2.0", String.Join("|", form.TextTimeLimit.Text, form.TextCatalogPath.Text, form.ComboBoxCatalog.Text))
    Finally
      form.Close()
    End Try
  End Sub

End Class
