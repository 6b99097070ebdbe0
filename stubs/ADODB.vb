' Stand-in for ADO (ADODB.Connection, ADODB.Recordset): hands on to SQLite through Mono.Data.Sqlite.
Namespace ADODB
  Public Class Connection
    Public ConnectionString As String
    Friend Db As SqliteConnection

    Friend Shared Function DataSource(ByVal ConnectionString As String) As String
      Dim builder As New Data.Common.DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
      Return CStr(builder("Data Source")).Replace("\"c, IO.Path.DirectorySeparatorChar)
    End Function

    Public Sub Open()
      Db = New SqliteConnection("Data Source=" & DataSource(ConnectionString) & ";FailIfMissing=True")
      Db.Open()
    End Sub

    Public Sub Close()
      Db.Close()
    End Sub

    ' Jet's date literals, such as #Dec 15 2026#, become parameters.
    Public Sub Execute(ByVal CommandText As String)
      Using command = Db.CreateCommand()
        command.CommandText = Text.RegularExpressions.Regex.Replace(CommandText, "#([^#]+)#",
          Function(m)
            Dim name = "@d" & command.Parameters.Count
            command.Parameters.AddWithValue(name, Date.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture))
            Return name
          End Function)
        command.ExecuteNonQuery()
      End Using
    End Sub
  End Class

  Public Class Recordset
    Private row As Data.DataRow

    Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Connection)
      Dim table As New Data.DataTable
      Using adapter As New SqliteDataAdapter(Source, ActiveConnection.Db)
        adapter.Fill(table)
      End Using
      ' An empty result throws here, unlike ADO, which opens an empty Recordset with EOF set; only
      ' the first row is kept.
      row = table.Rows(0)
    End Sub

    Public Function Fields(ByVal Name As String) As Field
      Return New Field With {.Value = row(Name)}
    End Function
  End Class

  Public Class Field
    Public Value As Object
  End Class
End Namespace
