' Runs CompactDatabase.exe as the Task Scheduler does, in the folder where it and its stand-ins are built.
Public Class CompactDatabaseTests
  Public Sub New()
    Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
    For Each name In {"Ease.mdb", "Ease.bak", "Ease.mdN", "CompactDatabase.log"}
      File.Delete(name)
    Next
  End Sub

  Private Function Run(Optional ByVal Language As String = "C") As Integer
    Dim start As New ProcessStartInfo("mono", "CompactDatabase.exe") With {.UseShellExecute = False}
    ' MONO_IOMAP=all makes Mono ignore case and backslashes in file paths. LC_ALL sets the process
    ' locale to the given language.
    start.EnvironmentVariables("MONO_IOMAP") = "all"
    start.EnvironmentVariables("LC_ALL") = Language
    Using program = Process.Start(start)
      program.WaitForExit()
      Return program.ExitCode
    End Using
  End Function

  Private Function Query(ByVal Database As String, ByVal Sql As String) As Object
    ' This connection lacks FailIfMissing, so a missing file is created. That lets the tests build
    ' Ease.mdb from the Ease.sql script.
    Using db As New SqliteConnection("Data Source=" & Database), command As New SqliteCommand(Sql, db)
      db.Open()
      Return command.ExecuteScalar()
    End Using
  End Function

  <Theory, InlineData("C"), InlineData("fr_FR.UTF-8")>
  Public Sub CompactsBacksUpAndStampsRepairDate(ByVal Language As String)
    Query("Ease.mdb", File.ReadAllText("Ease.sql"))
    Dim before = File.ReadAllBytes("Ease.mdb")
    Assert.Equal(0, Run(Language))
    Assert.StartsWith("*** Compact Database completed successfully at ", File.ReadAllLines("CompactDatabase.log").Last())
    Assert.Equal(Date.Today, Query("Ease.mdb", "SELECT RepairDate FROM tblSystemDefaults"))
    ' The backup must match the database byte for byte as it was before the run.
    Assert.Equal(before, File.ReadAllBytes("Ease.bak"))
    Assert.False(File.Exists("Ease.mdN"))
    ' Compacting must keep every row, so each table's count in the backup must equal its count in
    ' the compacted database.
    For Each table In {"tblPrivate", "tblCorporate", "tblReceipt", "tblPledge"}
      Assert.Equal(Query("Ease.bak", "SELECT count(*) FROM " & table), Query("Ease.mdb", "SELECT count(*) FROM " & table))
    Next
  End Sub

  <Fact>
  Public Sub FailsWithoutDatabase()
    ' No database was created here, so the run must exit with 1 and log an error line.
    Assert.Equal(1, Run())
    Assert.Contains(File.ReadAllLines("CompactDatabase.log"), Function(line) line.StartsWith("ERROR:"))
  End Sub

  <Fact>
  Public Sub FailsAndKeepsDatabaseWhenCompactTargetIsThere()
    Query("Ease.mdb", File.ReadAllText("Ease.sql"))
    File.WriteAllText("Ease.mdN", "")
    Assert.Equal(1, Run())
    Assert.Contains(File.ReadAllLines("CompactDatabase.log"), Function(line) line.StartsWith("ERROR:") AndAlso line.Contains("Erl:12"))
    Assert.Equal(1L, Query("Ease.mdb", "SELECT count(*) FROM tblSystemDefaults"))
  End Sub
End Class
