' Example host: does the part of the imaging program that loads the plug-in, and no more. It loads
' skysolve_plugin.dll from beside this program, creates its PlugIn class, prints its name, opens
' its window with a document and keeps the message loop running until the window closes.
Module PlugInHost

  Sub Main()
    Dim plugInAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "skysolve_plugin.dll"))
    Dim plugIn As Object = plugInAssembly.CreateInstance("SkySolve.PlugIn")

    Console.WriteLine(plugIn.name)
    plugIn.DoModal(New MaxIm.Document)

    Do While Application.OpenForms.Cast(Of Form).Any(Function(window) window.Visible)
      Application.DoEvents()
      Threading.Thread.Sleep(20)
    Loop
  End Sub

End Module
