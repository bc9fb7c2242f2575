' Stand-in for SQL Server Compact (System.Data.SqlServerCe), which is Windows-only. It keeps each
' database in an SQLite file through Mono.Data.Sqlite, with only the members that frmMain calls.
Namespace System.Data.SqlServerCe

  Public Class SqlCeException
    Inherits Exception

    Public Sub New(ByVal message As String, ByVal inner As Exception)
      MyBase.New(message, inner)
    End Sub
  End Class

  ''' <summary>
  ''' Only Updatable is declared here; the SQL Server Compact enum also has None, Scrollable,
  ''' Sensitive and Insensitive.
  ''' </summary>
  Public Enum ResultSetOptions
    Updatable = 1
  End Enum

  Friend Module SqlCeShared

    ''' <summary>
    ''' The Data Source of a connection string, with backslashes turned into the separator that
    ''' System.IO maps them to under MONO_IOMAP=all. Max Database Size has no use in SQLite.
    ''' </summary>
    Function FilePath(ByVal connectionString As String) As String
      For Each part As String In connectionString.Split(";"c)
        Dim pair() As String = part.Split(New Char() {"="c}, 2)
        If pair(0).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then
          Return pair(1).Trim().Replace("\"c, IO.Path.DirectorySeparatorChar)
        End If
      Next
      Throw New SqlCeException("The connection string names no Data Source", Nothing)
    End Function

    ''' <summary>
    ''' Runs a call into SQLite; what the database reports reaches the caller as a SqlCeException.
    ''' </summary>
    Function Guard(Of T)(ByVal operation As Func(Of T)) As T
      Try
        Return operation()
      Catch ex As SqliteException
        Throw New SqlCeException(ex.Message, ex)
      End Try
    End Function
  End Module

  Public Class SqlCeEngine
    Private ReadOnly path As String

    Public Sub New(ByVal connectionString As String)
      path = FilePath(connectionString)
    End Sub

    Public Sub CreateDatabase()
      If IO.File.Exists(path) Then
        Throw New SqlCeException("The database file already exists: " & path, Nothing)
      End If
      SqliteConnection.CreateFile(path)
    End Sub
  End Class

  Public Class SqlCeConnection
    Friend ReadOnly Connection As SqliteConnection

    Public Sub New(ByVal connectionString As String)
      Connection = New SqliteConnection("Data Source=" & FilePath(connectionString))
    End Sub

    Public Sub Open()
      Guard(Function()
              Connection.Open()
              ' The callers insert row by row: no wait for the disk after each row.
              Using pragma As New SqliteCommand("PRAGMA synchronous=OFF; PRAGMA journal_mode=MEMORY", Connection)
                Return pragma.ExecuteNonQuery()
              End Using
            End Function)
    End Sub

    Public Sub Close()
      Connection.Close()
    End Sub
  End Class

  Public Class SqlCeCommand
    Private ReadOnly command As SqliteCommand

    Public Sub New(ByVal sql As String, ByVal connection As SqlCeConnection)
      command = New SqliteCommand(sql, connection.Connection)
    End Sub

    Public ReadOnly Property Parameters() As SqlCeParameterCollection
      Get
        Return New SqlCeParameterCollection(command.Parameters)
      End Get
    End Property

    Public Sub Prepare()
      Guard(Function()
              command.Prepare()
              Return True
            End Function)
    End Sub

    Public Function ExecuteNonQuery() As Integer
      Return Guard(AddressOf command.ExecuteNonQuery)
    End Function

    Public Function ExecuteReader() As SqlCeDataReader
      Return New SqlCeDataReader(Guard(Function() command.ExecuteReader()))
    End Function

    ''' <summary>
    ''' The options are ignored: this stub always returns a forward-only reader with no way to
    ''' change rows, unlike SQL Server Compact, where Updatable gives a result set that can update
    ''' the table.
    ''' </summary>
    Public Function ExecuteResultSet(ByVal options As ResultSetOptions) As SqlCeResultSet
      Return New SqlCeResultSet(Guard(Function() command.ExecuteReader()))
    End Function
  End Class

  Public Class SqlCeParameterCollection
    Private ReadOnly parameters As SqliteParameterCollection

    Friend Sub New(ByVal parameters As SqliteParameterCollection)
      Me.parameters = parameters
    End Sub

    ''' <summary>
    ''' Takes a DbType, where the Add of SQL Server Compact takes a SqlDbType.
    ''' </summary>
    Public Function Add(ByVal parameterName As String, ByVal type As DbType) As Common.DbParameter
      Return parameters.Add(parameterName, type)
    End Function

    Default Public ReadOnly Property Item(ByVal index As Integer) As Common.DbParameter
      Get
        Return parameters(index)
      End Get
    End Property
  End Class

  Public Class SqlCeDataReader
    Protected ReadOnly reader As SqliteDataReader

    Friend Sub New(ByVal reader As SqliteDataReader)
      Me.reader = reader
    End Sub

    Public Function Read() As Boolean
      Return Guard(AddressOf reader.Read)
    End Function

    Public Sub Close()
      reader.Close()
    End Sub

    Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
      Get
        Return reader(ordinal)
      End Get
    End Property
  End Class

  Public Class SqlCeResultSet
    Inherits SqlCeDataReader
    Implements IDisposable

    Friend Sub New(ByVal reader As SqliteDataReader)
      MyBase.New(reader)
    End Sub

    Public Function GetDouble(ByVal ordinal As Integer) As Double
      Return reader.GetDouble(ordinal)
    End Function

    Public Function GetFloat(ByVal ordinal As Integer) As Single
      Return CSng(reader.GetDouble(ordinal))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
      reader.Dispose()
    End Sub
  End Class

End Namespace
