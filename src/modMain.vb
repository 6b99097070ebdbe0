Imports System.Threading

Module modMain
  'PURPOSE: This Module repairs and compacts the database. It replaces the VBS file
  ' that used to be called from the Task Scheduler.
  'This will compact the database, it will then update the RepairDate in the
  ' systemdefaults table to today's date so that it will just repair and
  ' compact a database at least once per day.
  'CHECKS: This will use the JRO.JetEngine to compact the database and
  ' will check the DBCount from the database before and after the compact
  ' to ensure that compaction occurred without any loss of data.
  'Dates are written as "MMM d yyyy" (for example "Aug 18 2016") so that neither
  ' commas nor the time are shown.

  Public Const DATE_FORMAT_NO_COMMA As String = "MMM d yyyy"
  Public Declare Sub ExitProcess Lib "kernel32" (ByVal uExitCode As Integer)

  ''' <summary>
  ''' The counts are taken before the backup and compact, and again after, and the date is stamped
  ''' only when they match. The backup is written before compacting, so Ease.bak keeps the
  ''' uncompacted file.
  ''' </summary>
  Sub Main()
1:  On Error GoTo ErrorHandler:

2:  FileOpen(1, My.Application.Info.DirectoryPath & "\CompactDatabase.log", OpenMode.Append)
3:  PrintLine(1, "________________________________________________________")
4:  PrintLine(1, "*** CompactDatabase have started at " & Now())

    Dim objAdoConnection As Object
    Dim strSQLCount As String
    Dim objADORecordSet As Object
    Dim intRecordCountBeforeCompact As Integer
    Dim intRecordCountAfterCompact As Integer
6:
7:  objAdoConnection = CreateObject("Adodb.Connection")
8:  objAdoConnection.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;;Data Source=" & My.Application.Info.DirectoryPath & "\Ease.mdb;Jet OLEDB:Database Password=YOUR_DB_PASSWORD"
9:  objAdoConnection.Open()

    'Get the Total Number of records BEFORE compact.
10: strSQLCount = "SELECT SUM (CountOfRecords) AS TotalCountOfRecords " &
                  "FROM (" &
                  "Select count(*) AS CountOfRecords from tblPrivate " &
                  "UNION ALL " &
                  "Select count(*) from tblCorporate " &
                  "UNION ALL " &
                  "Select count(*) from tblReceipt " &
                  "UNION ALL " &
                  "Select count(*) from tblPledge" &
                  ")"

11: objADORecordSet = CreateObject("ADODB.Recordset")
12: objADORecordSet.Open(strSQLCount, objAdoConnection)
13:
14: intRecordCountBeforeCompact = objADORecordSet.Fields("TotalCountOfRecords").Value

    'close the database connection
15: objAdoConnection.Close()

56: FileCopy(My.Application.Info.DirectoryPath & "\Ease.mdb", My.Application.Info.DirectoryPath & "\Ease.bak")
5:  CompactDB(My.Application.Info.DirectoryPath & "\Ease.mdb")

    'Check Count of Records AFTER compact
16: objAdoConnection.Open()
17: objADORecordSet.Open(strSQLCount, objAdoConnection)
18: intRecordCountAfterCompact = objADORecordSet.Fields("TotalCountOfRecords").Value

19: If intRecordCountAfterCompact <> intRecordCountBeforeCompact Then
20:   PrintLine(1, "Repair and compact database failed. Record Count before compact: " & CStr(intRecordCountBeforeCompact) & ". Record Count after compact: " & CStr(intRecordCountAfterCompact) & ". Database cannot be repaired. Please do not use this database.")
21:
    Else
      'Update the RepairDate in the System Defaults Table to today's date.
      PrintLine(1, "*** Updated Database Compact Date to " & zdate(Now()))
36:   objAdoConnection.Execute("Update tblSystemDefaults Set RepairDate = " & zdate(Now))
      Thread.Sleep(2000)

26:   PrintLine(1, "*** Compact Database completed successfully at " & Now())

22:   FileClose(1)
23:   ExitProcess(0)
24:   Exit Sub
    End If

' A record count mismatch also falls through to here, so it too exits with code 1.
ErrorHandler:
25: PrintLine(1, "ERROR: " & Err.Description & " Erl:" & Erl() & "ErrNumber:" & Err.Number)
27: FileClose(1)
28: ExitProcess(1)
  End Sub

  ''' <summary>
  ''' Main must close its connection first, because the original file is deleted here. Log file
  ''' number 1 must already be open.
  ''' </summary>
  Private Sub CompactDB(ByRef DBName As String)
1:  On Error GoTo CompactErr:

2:  Dim JRO As Object
4:  Dim DBName_New As String
5:
    'Compact and Repair the database
6:
7:  JRO = CreateObject("JRO.JetEngine")
    ' The target name is the source with its last character changed to "N", so "...\Ease.mdb"
    ' becomes "...\Ease.mdN" in the same folder. The old file is then deleted and the new one
    ' renamed over it.
11: DBName_New = Left(DBName, Len(DBName) - 1) & "N"

12: JRO.CompactDatabase("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBName & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBName_New & ";Jet OLEDB:Engine Type=5;Jet OLEDB:Database Password=YOUR_DB_PASSWORD")

13: If Right(DBName_New, 1) = "N" Then
14:   Kill(DBName)
15:   Rename(DBName_New, DBName)
17:
    End If

18: Exit Sub
' Any error other than 32755 is logged and ends the process with code 1. Error 32755 returns to
' Main without logging, and Main goes on to the after-compact count.
CompactErr:
19: If Err.Number <> 32755 Then 'Done
20:   PrintLine(1, "ERROR: " & Err.Description & " Erl:" & Erl() & "ErrNumber:" & Err.Number)
      FileClose(1)
      ExitProcess(1)
21:
    End If
  End Sub

  ''' <summary>
  ''' The string is parsed with the current culture. A value that does not parse raises an error,
  ''' which the caller's On Error handler catches.
  ''' </summary>
  Public Function zdate(ByVal varValue As String) As String
    'This function is a conversion function that will convert the dates
    'to the standard Access .mdb file format for the where statement
    ' such as WHERE Variable = #12/12/2006#

    varValue = DateTime.Parse(varValue).ToString(DATE_FORMAT_NO_COMMA, Globalization.CultureInfo.InvariantCulture)

    ' Access date literals are delimited by "#", for example "#Aug 18 2016#".
    zdate = "#" & varValue & "#"
  End Function

End Module
