Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Gis.Map.ObjectData
Imports Autodesk.Gis.Map.Topology
Imports NetTopologySuite.Geometries

Namespace Global.TORTERIO

  ''' <summary>Object data and topologies of the active drawing, through AutoCAD Map 3D.</summary>
  Public NotInheritable Class TORTERIOMapConn

    ''' <summary>
    ''' Read anew on each use, so every helper below without a Database argument works on the
    ''' document active at that moment; with none active the access throws NullReferenceException.
    ''' </summary>
    Private Shared ReadOnly Property currentDatabase As Database
      Get
        Return TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.Database
      End Get
    End Property

    '## Object data

    Public Shared Function getMapODTableNames() As ArrayList
      ' One name per object data table, in the drawing's table order.
      Return New ArrayList(currentDatabase.ODTables.Select(Function(t) t.Name).ToList)
    End Function

    ''' <summary>
    ''' Creates DestTable with SourceTable's fields. An existing DestTable is removed first, with
    ''' its records, when Replace is True; otherwise it is kept and the copy fails.
    ''' </summary>
    Public Shared Function copyTableStructure(ByVal SourceTable As String, ByVal DestTable As String, ByVal Replace As Boolean) As Boolean
      Dim db As Database = currentDatabase
      Dim source As ODTable = db.GetODTable(SourceTable)
      If source Is Nothing Then
        TORTERIOMessaging.MessageAdd2("ObjectDataTable not found '" & SourceTable & "' / Objektdatentabelle '" & SourceTable & "' nicht gefunden", Nothing, TORTERIOMessaging.MsgTypes.Err)
        Return False
      End If
      Dim dest As ODTable = db.GetODTable(DestTable)
      If dest IsNot Nothing Then
        If Not Replace Then
          TORTERIOMessaging.MessageAdd2("ObjectDataTable already exists '" & DestTable & "' / Objektdatentabelle '" & DestTable & "' existiert bereits", Nothing, TORTERIOMessaging.MsgTypes.Err)
          Return False
        End If
        ' Records of the old table are stripped from every model-space object before the table
        ' goes, so no record refers to a missing table; matching uses dest.Name, the stored
        ' spelling.
        For Each id As ObjectId In db.ModelSpace
          db.GetEntity(id).Records.RemoveAll(Function(r) r.TableName = dest.Name)
        Next
        db.ODTables.Remove(dest)
      End If
      ' The new table gets new field objects with the same name and type, so the two tables share
      ' no ODField instances and the destination starts without records.
      dest = New ODTable With {.Name = DestTable}
      dest.Fields.AddRange(source.Fields.Select(Function(f) New ODField With {.Name = f.Name, .Type = f.Type}))
      db.ODTables.Add(dest)
      Return True
    End Function

    ''' <summary>Every object with SourceTable records gets the same values as DestTable records.</summary>
    Public Shared Function copyTableContent(ByVal Db As Database, ByVal SourceTable As String, ByVal DestTable As String) As Boolean
      Dim source As ODTable = Db.GetODTable(SourceTable)
      Dim dest As ODTable = Db.GetODTable(DestTable)
      ' False only when a table is missing; True even when no object had source records.
      If source Is Nothing OrElse dest Is Nothing Then Return False
      For Each id As ObjectId In Db.ModelSpace
        Dim ent As Entity = Db.GetEntity(id)
        ' ToList takes a snapshot first, because adding to ent.Records while For Each walks it
        ' would throw InvalidOperationException.
        For Each rec As ODRecord In ent.Records.Where(Function(r) r.TableName = source.Name).ToList
          ' Clone gives the copy its own values array (a shallow copy), so changing one record's
          ' array leaves the other alone; calling this twice adds the records twice.
          ent.Records.Add(New ODRecord(dest.Name, CType(rec.Values.Clone, Object())))
        Next
      Next
      Return True
    End Function

    Private Shared Function columnType(ByVal Field As ODField) As Type
      ' Integer maps to Integer and Real to Double; every other field type, Character included,
      ' becomes a String column.
      Select Case Field.Type
        Case DataType.Integer : Return GetType(Integer)
        Case DataType.Real : Return GetType(Double)
        Case Else : Return GetType(String)
      End Select
    End Function

    ''' <summary>
    ''' A DataTable per object data table (all, or those whose names Filter holds) with records on
    ''' the objects of the block: a column per field, a row per record.
    ''' </summary>
    Public Shared Function getMapODRecords_asDataSet(ByVal Block As BlockTableRecord, ByVal Trans As Transaction, ByVal Filter As Collection) As DataSet
      Dim db As Database = currentDatabase
      Dim result As New DataSet
      ' Filter names are compared upper-case; Nothing keeps every table, an empty Collection keeps
      ' none.
      Dim wanted As List(Of String) = If(Filter Is Nothing, Nothing, Filter.Cast(Of Object).Select(Function(n) n.ToString.ToUpper).ToList)
      For Each id As ObjectId In Block
        For Each rec As ODRecord In db.GetEntity(id).Records
          If wanted IsNot Nothing AndAlso Not wanted.Contains(rec.TableName.ToUpper) Then Continue For
          ' A DataTable is made on the first record of its table met in the block, so tables
          ' without records there don't appear and tables come in order of first appearance.
          If Not result.Tables.Contains(rec.TableName) Then
            Dim table As DataTable = result.Tables.Add(rec.TableName)
            For Each field As ODField In db.GetODTable(rec.TableName).Fields
              table.Columns.Add(field.Name, columnType(field))
            Next
          End If
          ' Values fill the columns by position, in field order; Nothing becomes DBNull.Value, the
          ' DataRow form of a missing value.
          result.Tables(rec.TableName).Rows.Add(rec.Values.Select(Function(v) If(v, DBNull.Value)).ToArray)
        Next
      Next
      Return result
    End Function

    '## Topologies

    Public Shared Function MapTopoExists(ByVal TopologyName As String) As Boolean
      Return currentDatabase.GetTopology(TopologyName) IsNot Nothing
    End Function

    ''' <summary>Deletes the topology, with DeleteGeometry its objects too; WriteMessage reports it on the command line.</summary>
    Public Shared Function MapTopoDelete(ByVal TopologyName As String, ByVal WriteMessage As Boolean, ByVal DeleteGeometry As Boolean) As Boolean
      Dim db As Database = currentDatabase
      Dim topo As TopologyModel = db.GetTopology(TopologyName)
      ' An unknown topology gives False with no message.
      If topo Is Nothing Then Return False
      topo.Delete(db, DeleteGeometry)
      ' The command-line message is German only; the first True starts it on a new line.
      If WriteMessage Then TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Topologie '" & TopologyName & "' gelöscht", True, False, False)
      Return True
    End Function

    ''' <summary>
    ''' Builds a topology of the kind given (0 polygon, 1 network, 2 point) from the geometry,
    ''' node and label objects.
    ''' </summary>
    Public Shared Function MapTopoCreate(ByVal AcadDoc As Document, ByVal GeometryIds As ObjectIdCollection, ByVal NodeIds As ObjectIdCollection,
                                         ByVal LabelIds As ObjectIdCollection, ByVal TopologyName As String,
                                         ByVal IgnoreIncompleteAreas As Boolean, ByVal TopologyKind As Integer) As Boolean
      ' Any exception from Create is reported and turned into False; the created model itself is
      ' not returned.
      Try
        ' TopologyKind must be a TopologyType value: 0, 1 or 2.
        TopologyModel.Create(AcadDoc.Database, GeometryIds, NodeIds, LabelIds, TopologyName, IgnoreIncompleteAreas, CType(TopologyKind, TopologyType))
        Return True
      Catch ex As Exception
        TORTERIOMessaging.MessageAdd2("Topology can't be created '" & TopologyName & "' / Topologie '" & TopologyName & "' kann nicht erstellt werden", ex, TORTERIOMessaging.MsgTypes.Err)
        Return False
      End Try
    End Function

    ''' <summary>
    ''' A Polygon keeps its exterior ring first and then its holes, the order GisPolygon.Rings
    ''' expects; a LineString keeps its vertices; anything else becomes a GisPoint at its first
    ''' coordinate.
    ''' </summary>
    Private Shared Function toGis(ByVal Geom As Geometry) As TORTERIOGisGeom.GisGeomBase
      Dim coords = Function(g As Geometry) g.Coordinates.Select(Function(c) New Double() {c.X, c.Y}).ToList
      If TypeOf Geom Is Polygon Then
        Dim poly As Polygon = CType(Geom, Polygon)
        Dim result As New TORTERIOGisGeom.GisPolygon
        result.Rings.Add(coords(poly.ExteriorRing))
        result.Rings.AddRange(poly.InteriorRings.Select(Function(r) coords(r)))
        Return result
      ElseIf TypeOf Geom Is LineString Then
        Return New TORTERIOGisGeom.GisPolyline With {.Coordinates = coords(Geom)}
      Else
        Return New TORTERIOGisGeom.GisPoint With {.X = Geom.Coordinate.X, .Y = Geom.Coordinate.Y}
      End If
    End Function

    ''' <summary>
    ''' A geometry per element of the topology (polygons, links or nodes) and, in the same order, a
    ''' row per element: ID and the object data of the object that stands for it.
    ''' </summary>
    Public Shared Function getMapTopologyGeometry(ByVal Trans As Transaction, ByVal TopologyName As String,
                                                  ByVal Geometries As List(Of TORTERIOGisGeom.GisGeomBase), ByVal Table As DataTable) As Boolean
      Dim db As Database = currentDatabase
      Dim topo As TopologyModel = db.GetTopology(TopologyName)
      If topo Is Nothing Then Return False
      ' The ID column is added once; a Table that already has it keeps it.
      If Not Table.Columns.Contains("ID") Then Table.Columns.Add("ID", GetType(Integer))
      For Each element As TopologyElement In topo.MainElements
        Geometries.Add(toGis(element.Geometry))
        Dim row As DataRow = Table.NewRow
        ' ID is the list's count after the add, so it is 1-based and continues from what
        ' Geometries already held: an empty list gives IDs 1, 2, 3, a list of 5 gives 6, 7, 8.
        row("ID") = Geometries.Count
        Dim ent As Entity = db.GetEntity(element.EntityId)
        ' An element whose object is not found gets a row with only its ID.
        For Each rec As ODRecord In If(ent Is Nothing, New List(Of ODRecord), ent.Records)
          Dim fields As List(Of ODField) = db.GetODTable(rec.TableName).Fields
          For i As Integer = 0 To fields.Count - 1
            ' Columns are added when a field is first met, so earlier rows hold DBNull there; a
            ' field name used by two tables shares one column and the later record's value wins.
            If Not Table.Columns.Contains(fields(i).Name) Then Table.Columns.Add(fields(i).Name, columnType(fields(i)))
            row(fields(i).Name) = If(rec.Values(i), DBNull.Value)
          Next
        Next
        Table.Rows.Add(row)
      Next
      Return True
    End Function

    Private Shared Function overlay(ByVal AcadDoc As Document, ByVal TopologyName1 As String, ByVal TopologyName2 As String,
                                    ByVal TopologyNameResult As String, ByVal Kind As TopologyModel.OverlayKind) As Boolean
      Dim db As Database = AcadDoc.Database
      Try
        Dim topo1 As TopologyModel = db.GetTopology(TopologyName1)
        Dim topo2 As TopologyModel = db.GetTopology(TopologyName2)
        ' Names the first missing topology; throwing here routes it to the shared error message
        ' below.
        If topo1 Is Nothing OrElse topo2 Is Nothing Then Throw New ArgumentException("Topology not found / Topologie nicht gefunden: '" & If(topo1 Is Nothing, TopologyName1, TopologyName2) & "'")
        TopologyModel.Overlay(db, topo1, topo2, TopologyNameResult, Kind)
        Return True
      Catch ex As Exception
        TORTERIOMessaging.MessageAdd2("Topology overlay failed / Topologieverschneidung fehlgeschlagen", ex, TORTERIOMessaging.MsgTypes.Err)
        Return False
      End Try
    End Function

    ''' <summary>
    ''' The three public overlays differ only in the kind passed to overlay, which reports any
    ''' failure and returns False.
    ''' </summary>
    Public Shared Function MapTopoOverlayClip(ByVal AcadDoc As Document, ByVal TopologyName1 As String, ByVal TopologyName2 As String, ByVal TopologyNameResult As String) As Boolean
      Return overlay(AcadDoc, TopologyName1, TopologyName2, TopologyNameResult, TopologyModel.OverlayKind.Clip)
    End Function

    Public Shared Function MapTopoOverlayIdentity(ByVal AcadDoc As Document, ByVal TopologyName1 As String, ByVal TopologyName2 As String, ByVal TopologyNameResult As String) As Boolean
      Return overlay(AcadDoc, TopologyName1, TopologyName2, TopologyNameResult, TopologyModel.OverlayKind.Identity)
    End Function

    Public Shared Function MapTopoOverlayUnion(ByVal AcadDoc As Document, ByVal TopologyName1 As String, ByVal TopologyName2 As String, ByVal TopologyNameResult As String) As Boolean
      Return overlay(AcadDoc, TopologyName1, TopologyName2, TopologyNameResult, TopologyModel.OverlayKind.Union)
    End Function

  End Class

End Namespace
