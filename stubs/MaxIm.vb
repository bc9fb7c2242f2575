' Stand-in for the document type of the imaging program that loads the plug-in. PlugIn.DoModal
' takes one and uses none of its members.
Namespace MaxIm
  Public Class Document
  End Class
End Namespace
