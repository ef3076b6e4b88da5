Imports MySqlConnector

''' <summary>
''' Tests the OLE DB object-data export against a live database. Query strips the provider prefix
''' from the shared connection string and reads results through MySqlConnector into a DataTable. The
''' first test drops the target tables and runs the export twice on the same document. It then
''' checks that only one run's rows remain and that empty values arrive as DBNull. The second test
''' covers two failures: a table pattern that matches nothing, and a server that cannot be reached.
''' </summary>
Public Class OleDbExportTests

  ''' <summary>The local MariaDB that .ci/run starts; the OLE DB stand-in drops the Provider part.</summary>
  Private Shared ReadOnly ConnStr As String =
    If(Environment.GetEnvironmentVariable("CBOX_OLEDB_TEST_CONNSTR"), "Provider=SQLOLEDB;Server=localhost;Database=cbox;User ID=cbox;Password=cbox")

  ''' <summary>
  ''' Two object-data tables and two point entities. The second PARCELS record has an empty AREA
  ''' value, which the first test expects back as DBNull. Only the first entity carries a NOTES
  ''' record.
  ''' </summary>
  Private Const Tables As String =
    "<ODTable name=""PARCELS""><Field name=""NUMBER"" type=""Integer""/><Field name=""AREA"" type=""Real""/><Field name=""TEXT"" type=""Character""/></ODTable>" &
    "<ODTable name=""NOTES""><Field name=""NOTE"" type=""Character""/></ODTable>" &
    "<Entity type=""POINT"" points=""1,1""><Record table=""PARCELS""><Value>1</Value><Value>10.5</Value><Value>Huber</Value></Record>" &
    "<Record table=""NOTES""><Value>first</Value></Record></Entity>" &
    "<Entity type=""POINT"" points=""2,2""><Record table=""PARCELS""><Value>2</Value><Value></Value><Value>Maier</Value></Record></Entity>"

  ''' <summary>
  ''' Opens a new connection per call and loads the whole reader before the Using block closes the
  ''' connection. It also runs statements such as DROP that return no rows, giving an empty table.
  ''' </summary>
  Private Shared Function Query(ByVal Sql As String) As DataTable
    Using conn As New MySqlConnection(ConnStr.Replace("Provider=SQLOLEDB;", ""))
      conn.Open()
      Dim result As New DataTable
      result.Load(New MySqlCommand(Sql, conn).ExecuteReader())
      Return result
    End Using
  End Function

  <Fact>
  Public Sub ExportCreatesTheTablesAndRefillsThemOnTheNextRun()
    ' Starts without the target tables, so the first export has to create them.
    Query("DROP TABLE IF EXISTS PARCELS, NOTES")
    Dim doc As Document = Drawings.Open(Tables)
    ' The pattern mixes a wildcard with a lower-case name, so both tables are matched only if
    ' matching accepts the wildcard and ignores case.
    Dim export As New ActiveExportOleDb With {.ODTableNames = "PARC*; notes", .OleDbConnStr = ConnStr}
    Assert.True(export.executeFunction(doc))
    ' The second run over the same data must refill the tables rather than append to them;
    ' otherwise the row count checked below would be 4 instead of 2.
    Assert.True(export.executeFunction(doc))

    Dim parcels As DataTable = Query("SELECT NUMBER, AREA, TEXTX FROM PARCELS ORDER BY NUMBER")
    Assert.Equal(2, parcels.Rows.Count)
    ' Flattens the rows in NUMBER order into one sequence, where the DBNull AREA of row 2 becomes
    ' an empty string through ToString.
    Assert.Equal({"1", "10.5", "Huber", "2", "", "Maier"}, parcels.Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray).Select(Function(v) v.ToString))
    Assert.Equal(DBNull.Value, parcels.Rows(1)("AREA"))
    Assert.Equal("first", Query("SELECT NOTE FROM NOTES").Rows.Cast(Of DataRow).Single()(0))
    Assert.True(HasMessage("Export object-data done / Export von Objekdaten 'NOTES' erfolgt, 1 Datenzeilen exportiert"))
  End Sub

  <Fact>
  Public Sub ExportFailsWithoutAMatchingTableOrAReachableServer()
    Dim doc As Document = Drawings.Open(Tables)
    Assert.False(New ActiveExportOleDb With {.ODTableNames = "ROADS*", .OleDbConnStr = ConnStr}.executeFunction(doc))
    Assert.True(HasMessage("No (valid) ObjectDataTable(s) ('ROADS*') found"))

    ' Port 1 makes the connection fail, so the export has to report the database error and return
    ' False instead of throwing.
    Assert.False(New ActiveExportOleDb With {.ODTableNames = "PARCELS", .OleDbConnStr = "Provider=SQLOLEDB;Server=localhost;Port=1;Database=cbox;User ID=cbox"}.executeFunction(doc))
    Assert.True(HasMessage("Error accessing OLEDB database"))
  End Sub

End Class
