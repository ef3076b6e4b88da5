''' <summary>
''' Tests the object-data copy and XML export steps on a small drawing built from the Tables XML.
''' Each test opens a fresh drawing through Drawings.Open, runs a step's executeFunction and checks
''' its Boolean result, the messages, and the tables, records or files it leaves. Export results are
''' read back through a DataSet and counted in the drawing's own folder.
''' </summary>
Public Class ObjectDataTests

  ''' <summary>
  ''' The first point holds PARCELS, PARKS and BACKUP records, the second only PARCELS, the line
  ''' only ROADS; each record's values follow its table's field order.
  ''' </summary>
  Private Const Tables As String =
    "<ODTable name=""PARCELS""><Field name=""NUMBER"" type=""Integer""/><Field name=""AREA"" type=""Real""/><Field name=""OWNER"" type=""Character""/></ODTable>" &
    "<ODTable name=""PARKS""><Field name=""NAME"" type=""Character""/></ODTable>" &
    "<ODTable name=""ROADS""><Field name=""WIDTH"" type=""Real""/></ODTable>" &
    "<ODTable name=""BACKUP""><Field name=""OLD"" type=""Character""/></ODTable>" &
    "<Entity type=""POINT"" points=""1,1""><Record table=""PARCELS""><Value>1</Value><Value>10.5</Value><Value>Huber</Value></Record>" &
    "<Record table=""PARKS""><Value>Stadtpark</Value></Record><Record table=""BACKUP""><Value>x</Value></Record></Entity>" &
    "<Entity type=""POINT"" points=""2,2""><Record table=""PARCELS""><Value>2</Value><Value>20.25</Value><Value>Maier</Value></Record></Entity>" &
    "<Entity type=""LINE"" points=""0,0 5,0""><Record table=""ROADS""><Value>6.5</Value></Record></Entity>"

  ''' <summary>
  ''' Always copies PARCELS; Replace decides what happens when Dest already exists.
  ''' </summary>
  Private Shared Function Copy(ByVal Dest As String, ByVal Replace As Boolean) As ActiveCopy
    Return New ActiveCopy With {.SourceODTableName = "PARCELS", .DestODTableName = Dest, .DestODTableReplace = Replace}
  End Function

  <Fact>
  Public Sub CopyGivesTheTableAndItsRecordsUnderTheNewName()
    Dim doc As Document = Drawings.Open(Tables)
    Assert.True(Copy("PARCELS_COPY", False).executeFunction(doc))

    ' Checking after Reopen shows that the copy survives a save.
    doc = Reopen(doc)
    Dim copied = doc.Database.GetODTable("PARCELS_COPY")
    Assert.Equal({"NUMBER", "AREA", "OWNER"}, copied.Fields.Select(Function(f) f.Name))
    Dim values = Entities(doc).SelectMany(Function(e) e.Records).Where(Function(r) r.TableName = "PARCELS_COPY").Select(Function(r) r.Values).ToList
    ' Values are compared as object arrays, so their types count: the Integer, Real and Character
    ' fields must come back as 1, 10.5 and "Huber".
    Assert.Equal({New Object() {1, 10.5, "Huber"}, New Object() {2, 20.25, "Maier"}}, values)
  End Sub

  <Fact>
  Public Sub CopyOntoAPresentTableKeepsItUnlessReplaceIsOn()
    Dim doc As Document = Drawings.Open(Tables)
    ' The lower-case name still finds the existing BACKUP table; with replace off the step
    ' succeeds but keeps its single OLD field.
    Assert.True(Copy("backup", False).executeFunction(doc))
    Assert.Equal("OLD", doc.Database.GetODTable("BACKUP").Fields.Single.Name)

    Assert.True(Copy("BACKUP", True).executeFunction(doc))
    Assert.Equal(3, doc.Database.GetODTable("BACKUP").Fields.Count)
    ' With replace on, only the two copied records remain, so index 2, the OWNER field, gives
    ' Huber and Maier; the old x record is gone.
    Dim backups = Entities(doc).SelectMany(Function(e) e.Records).Where(Function(r) r.TableName = "BACKUP").ToList
    Assert.Equal({"Huber", "Maier"}, backups.Select(Function(r) r.Values(2)))
  End Sub

  <Fact>
  Public Sub CopyOfAMissingTableFails()
    Dim doc As Document = Drawings.Open(Tables)
    Assert.False(New ActiveCopy With {.SourceODTableName = "NONE", .DestODTableName = "X"}.executeFunction(doc))
    Assert.True(HasMessage("nicht gefunden"))
    Assert.Null(doc.Database.GetODTable("X"))
  End Sub

  <Fact>
  Public Sub XmlExportWritesTheChosenTablesWithTheirSchema()
    Dim doc As Document = Drawings.Open(Tables)
    ' PAR* picks PARCELS and PARKS, roads matches ROADS despite its case, and BACKUP is left out.
    Dim export As New ActiveExport With {.ODTableNames = "PAR*, roads"}
    Assert.True(export.executeFunction(doc))

    Dim folder As String = IO.Path.GetDirectoryName(doc.Database.Filename)
    Dim read As New DataSet
    For Each table As String In {"PARCELS", "PARKS", "ROADS"}
      Dim file As String = doc.Database.Filename & "_" & table
      read.ReadXmlSchema(file & "_Schema.xml")
      read.ReadXml(file & ".xml")
    Next
    Assert.Equal({2, 1, 1}, read.Tables.Cast(Of DataTable).Select(Function(t) t.Rows.Count))
    Assert.Equal(20.25, read.Tables("PARCELS").Rows(1)("AREA"))
    ' Three tables with a schema file and a data file each, plus test.dwg.
    Assert.Equal(3 * 2 + 1, IO.Directory.GetFiles(folder).Length)
  End Sub

  <Fact>
  Public Sub XmlExportRefusesAnotherFileTypeAndReportsNoMatch()
    Dim doc As Document = Drawings.Open(Tables)
    Assert.False(New ActiveExport With {.ODTableNames = "PARCELS", .ExportFileName = "<DWGNAME>.csv"}.executeFunction(doc))
    Assert.True(HasMessage("No valid exporttype"))
    ' Only test.dwg is in the folder, so the refused export wrote nothing.
    Assert.Single(IO.Directory.GetFiles(IO.Path.GetDirectoryName(doc.Database.Filename)))

    Assert.False(New ActiveExport With {.ODTableNames = "STREETS*"}.executeFunction(doc))
    Assert.True(HasMessage("No ObjectData exported"))
  End Sub

End Class
