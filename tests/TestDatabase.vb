''' <summary>A SQLite file made from src/Schema.sql in a temp folder, served by the SQL Server stand-in
''' on a free port of 127.0.0.1.</summary>
Friend Class TestDatabase
  Implements IDisposable

  Friend ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
  Friend ReadOnly Builder As ConnectionStringBuilder
  Private ReadOnly _db As SqliteConnection
  Private ReadOnly _server As SqlServer.TdsListener

  Friend Sub New()
    Dim file As String = Path.Combine(Folder, "docs.sqlite")
    _db = New SqliteConnection("Data Source=" & file)
    _db.Open()
    Execute(IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql")))
    _server = New SqlServer.TdsListener(file, 0)
    Builder = New ConnectionStringBuilder("127.0.0.1," & _server.Port, "Docs")
  End Sub

  ''' <summary>Runs sql with values as the parameters @p0, @p1, ...</summary>
  Friend Sub Execute(ByVal sql As String, ParamArray values() As Object)
    Using com As New SqliteCommand(sql, _db)
      For i As Integer = 0 To values.Length - 1
        com.Parameters.AddWithValue("@p" & i, values(i))
      Next
      com.ExecuteNonQuery()
    End Using
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    _server.Dispose()
    _db.Dispose()
    Directory.Delete(Folder, True)
  End Sub
End Class
