' Stand-in for the COM class Scripting.FileSystemObject, over System.IO, with the members that
' frmMain calls. CreateObject finds it by its full name.
Namespace Scripting

  Public Class FileSystemObject

    ''' <summary>
    ''' A missing file raises an error, as the original does.
    ''' </summary>
    Public Function GetFile(ByVal path As String) As File
      If Not IO.File.Exists(path) Then Throw New IO.FileNotFoundException("File not found", path)
      Return New File(path)
    End Function

    Public Function CreateTextFile(ByVal path As String) As IO.StreamWriter
      Return IO.File.CreateText(path)
    End Function

    Public Function GetFolder(ByVal path As String) As Folder
      Return New Folder(path)
    End Function
  End Class

  Public Class File
    Private ReadOnly path As String

    Friend Sub New(ByVal path As String)
      Me.path = path
    End Sub

    Public ReadOnly Property Name() As String
      Get
        Return IO.Path.GetFileName(path)
      End Get
    End Property

    Public Sub Copy(ByVal destination As String)
      IO.File.Copy(path, destination, True)
    End Sub

    Public Sub Delete()
      IO.File.Delete(path)
    End Sub

    Public Sub Move(ByVal destination As String)
      IO.File.Move(path, destination)
    End Sub
  End Class

  Public Class Folder
    Private ReadOnly path As String

    Friend Sub New(ByVal path As String)
      Me.path = path
    End Sub

    Public ReadOnly Property Files() As List(Of File)
      Get
        Dim found As New List(Of File)
        For Each info As IO.FileInfo In New IO.DirectoryInfo(path).GetFiles()
          found.Add(New File(info.FullName))
        Next
        Return found
      End Get
    End Property
  End Class

End Namespace
