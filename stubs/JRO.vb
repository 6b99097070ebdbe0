' Stand-in for JRO's JetEngine: compacts a SQLite database with VACUUM INTO, through Mono.Data.Sqlite.
Namespace JRO
  Public Class JetEngine
    Public Sub CompactDatabase(ByVal SourceConnection As String, ByVal DestConnection As String)
      ' Only Data Source is read, while JRO also honours keys such as Jet OLEDB:Engine Type.
      Dim destination = ADODB.Connection.DataSource(DestConnection)
      If IO.File.Exists(destination) Then Throw New IO.IOException("Database already exists: " & destination)
      Dim source As New ADODB.Connection With {.ConnectionString = SourceConnection}
      source.Open()
      Using command As New SqliteCommand("VACUUM INTO @file", source.Db)
        command.Parameters.AddWithValue("@file", destination)
        command.ExecuteNonQuery()
      End Using
      source.Close()
    End Sub
  End Class
End Namespace
