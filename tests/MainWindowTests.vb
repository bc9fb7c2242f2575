''' <summary>
''' The window tests clear the store folder, write a config file there and start the program through
''' RunMainWindow; they check the fields shown, the files copied and the settings written on Close.
''' CalcAngle is tested on a bare frmMain.
''' </summary>
Public Class MainWindowTests

  <Fact>
  Public Sub FirstStartCopiesThePlugInAndShowsTheSavedSettings()
    EmptyStore()
    Directory.CreateDirectory(StoreFolder)
    File.WriteAllText(Path.Combine(StoreFolder, "config.ini"), Config("/data/usno", 5))
    Dim fields As String = Nothing

    RunMainWindow(Sub(form) fields = String.Join("|", form.TextTimeLimit.Text, form.TextDistanceThreshold.Text, form.TextGeometryTolerance.Text,
                                                 form.TextLowDec.Text, form.TextHighDec.Text, form.TextCatalogPath.Text, form.ComboBoxCatalog.Text))

    ' Catalogue type 5 from the file shows as USNO A2.0; the other fields copy their config lines.
    Assert.Equal("120|0.02|1.5|-10|30|/data/usno|USNO A2.0", fields)
    Assert.True(File.Exists(Path.Combine(StoreFolder, "skysolve_plugin.dll")))
    Assert.True(File.Exists(Path.Combine(StoreFolder, "plugin_v_1_2_present")))
  End Sub

  <Fact>
  Public Sub CloseWritesTheSettingsWithTheChosenCatalogue()
    EmptyStore()
    Directory.CreateDirectory(StoreFolder)
    File.WriteAllText(Path.Combine(StoreFolder, "config.ini"), Config("/data/gsc", 3))

    RunMainWindow(Sub(form)
                    ' Index 1 is saved as catalogue type 5, so the file should differ from the one
                    ' written above only in that line.
                    form.ComboBoxCatalog.SelectedIndex = 1
                    form.ButtonClose.PerformClick()
                  End Sub)

    Assert.Equal(Config("/data/gsc", 5), File.ReadAllText(Path.Combine(StoreFolder, "config.ini")).Replace(vbCrLf, vbLf))
  End Sub

  <Fact>
  Public Sub CalcAngleTurnsFromUpTowardsMinusX()
    Dim form As New frmMain
    Assert.Equal(45, form.CalcAngle(-1, 1), 3)
    Assert.Equal(180, form.CalcAngle(0, -1), 3)
    Assert.Equal(90, form.CalcAngle(-1, 0), 3)
    Assert.Equal(270, form.CalcAngle(1, 0), 3)
  End Sub

End Class
