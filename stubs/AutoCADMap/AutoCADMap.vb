' Stand-in for AutoCAD Map 3D, the host CAD system that the CBox steps run in. It is not the real
' program: a drawing is one XML file that this library loads and saves, with layers, model-space
' entities, object data tables with their records and topologies. It keeps the Autodesk names that
' the steps call; everything else is the smallest call that the TORTERIO code needs. Building and
' overlaying topologies hand on to NetTopologySuite.
Imports System.Globalization
Imports System.Xml.Linq
Imports NetTopologySuite.Geometries
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.Gis.Map.ObjectData
Imports Autodesk.Gis.Map.Topology

Namespace Autodesk.AutoCAD.Runtime

  <AttributeUsage(AttributeTargets.Method)>
  Public Class CommandMethodAttribute
    Inherits Attribute
    Public ReadOnly Property GlobalName As String
    Public Sub New(globalName As String)
      Me.GlobalName = globalName
    End Sub
  End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

  ''' <summary>
  ''' In the AutoCAD .NET API the active document comes from
  ''' Application.DocumentManager.MdiActiveDocument; here it is a plain static property that stays
  ''' Nothing until code sets it.
  ''' </summary>
  Public NotInheritable Class Application
    ''' <summary>The document the user works on; the host sets it when it opens a drawing.</summary>
    Public Shared Property ActiveDocument As Document
  End Class

  Public Class Document
    Public ReadOnly Property Database As Database
    Public ReadOnly Property Editor As Editor
    Public ReadOnly Property TransactionManager As TransactionManager

    ''' <summary>
    ''' AutoCAD documents have no public constructor and are opened through the DocumentManager;
    ''' this one reads the drawing file itself.
    ''' </summary>
    Public Sub New(fileName As String)
      Database = Database.Load(fileName)
      Editor = New Editor(Me)
      TransactionManager = New TransactionManager()
    End Sub

    ''' <summary>
    ''' The returned lock does nothing: in AutoCAD a document lock keeps other access from changing
    ''' the document until it is disposed, while here Dispose has an empty body.
    ''' </summary>
    Public Function LockDocument() As DocumentLock
      Return New DocumentLock()
    End Function
  End Class

  Public Class DocumentLock
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

  Public Class Editor
    Public ReadOnly Property Document As ApplicationServices.Document
    Public Sub New(doc As ApplicationServices.Document)
      Document = doc
    End Sub
    ''' <summary>The command line: standard output.</summary>
    Public Sub WriteMessage(message As String)
      Console.Write(message)
    End Sub
  End Class

  Public Class SelectionSet
    Private ReadOnly ids As ObjectId()
    Public Sub New(ids As IEnumerable(Of ObjectId))
      Me.ids = ids.ToArray
    End Sub
    Public ReadOnly Property Count As Integer
      Get
        Return ids.Length
      End Get
    End Property
    Public Function GetObjectIds() As ObjectId()
      Return ids
    End Function
  End Class

End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices

  Public Structure ObjectId
    Public ReadOnly Property Handle As Long
    Public Shared ReadOnly Null As New ObjectId(0)
    Public Sub New(handle As Long)
      Me.Handle = handle
    End Sub
    Public ReadOnly Property IsValid As Boolean
      Get
        Return Handle <> 0
      End Get
    End Property
    Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
      Return a.Handle = b.Handle
    End Operator
    Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
      Return a.Handle <> b.Handle
    End Operator
  End Structure

  Public Class ObjectIdCollection
    Inherits List(Of ObjectId)
    Public Sub New()
    End Sub
    Public Sub New(ids As IEnumerable(Of ObjectId))
      MyBase.New(ids)
    End Sub
  End Class

  Public Enum OpenMode
    ForRead = 0
    ForWrite = 1
  End Enum

  Public Class HostApplicationServices
    Public Shared ReadOnly Property Current As New HostApplicationServices
    ''' <summary>
    ''' A fixed string here; in AutoCAD this gives the registry root key of the product that is
    ''' running.
    ''' </summary>
    Public ReadOnly Property MachineRegistryProductRootKey As String = "SOFTWARE\Autodesk\AutoCAD\R24.2\ACAD-7100:409"
  End Class

  Public Class TransactionManager
    Public Function StartTransaction() As Transaction
      Return New Transaction()
    End Function
  End Class

  ''' <summary>Changes go straight into the drawing; a transaction only marks the steps' scope.</summary>
  Public Class Transaction
    Implements IDisposable
    ''' <summary>
    ''' AutoCAD aborts a transaction disposed without Commit and rolls its changes back; this
    ''' Dispose does nothing, and there is no Commit or rollback.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  Public Class LayerTableRecord
    Public Property Id As ObjectId
    Public Property Name As String
    Public Property ColorIndex As Short
  End Class

  ''' <summary>A model-space object. Kind is its DXF name: LINE, LWPOLYLINE, ARC, CIRCLE, POINT, TEXT or INSERT.</summary>
  Public Class Entity
    Public Property Id As ObjectId
    Public Property Kind As String
    Public Property Layer As String = "0"
    Public Property Points As New List(Of Coordinate)
    Public Property Closed As Boolean
    Public Property Radius As Double
    Public Property StartAngle As Double
    Public Property EndAngle As Double = 360
    Public Property BlockName As String = ""
    Public Property DynamicBlockName As String = ""
    Public Property Text As String = ""
    Public ReadOnly Property Records As New List(Of ODRecord)

    ''' <summary>Linework as a LineString (arcs and circles as chords of at most 5 degrees), anything else as a Point.</summary>
    Public Function ToGeometry(factory As GeometryFactory) As Geometry
      Select Case Kind
        Case "LINE", "LWPOLYLINE"
          Dim coords As New List(Of Coordinate)(Points)
          If Closed AndAlso Not coords(0).Equals2D(coords(coords.Count - 1)) Then coords.Add(coords(0).Copy)
          Return factory.CreateLineString(coords.ToArray)
        Case "ARC", "CIRCLE"
          Dim sweep As Double = If(Kind = "CIRCLE", 360, ((EndAngle - StartAngle) Mod 360 + 360) Mod 360)
          If sweep = 0 Then sweep = 360
          Dim steps As Integer = CInt(Math.Ceiling(sweep / 5))
          Dim coords As New List(Of Coordinate)
          For i As Integer = 0 To steps
            Dim a As Double = (StartAngle + sweep * i / steps) * Math.PI / 180
            coords.Add(New Coordinate(Points(0).X + Radius * Math.Cos(a), Points(0).Y + Radius * Math.Sin(a)))
          Next
          If sweep = 360 Then coords(coords.Count - 1) = coords(0).Copy
          Return factory.CreateLineString(coords.ToArray)
        Case Else
          Return factory.CreatePoint(Points(0))
      End Select
    End Function
  End Class

  ''' <summary>The model space: the drawing's entities.</summary>
  Public Class BlockTableRecord
    Implements IEnumerable(Of ObjectId)
    Friend ReadOnly Entities As New List(Of Entity)
    Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
      Return Entities.Select(Function(e) e.Id).ToList.GetEnumerator
    End Function
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function
  End Class

  Public Class Database
    Public Property Filename As String
    Public Property Clayer As ObjectId
    Public ReadOnly Property Layers As New List(Of LayerTableRecord)
    Public ReadOnly Property ModelSpace As New BlockTableRecord
    Public ReadOnly Property ODTables As New List(Of ODTable)
    Public ReadOnly Property Topologies As New List(Of TopologyModel)
    Private lastHandle As Long = 0

    Friend Function NewId() As ObjectId
      lastHandle += 1
      Return New ObjectId(lastHandle)
    End Function

    Public Function GetEntity(id As ObjectId) As Entity
      Return ModelSpace.Entities.FirstOrDefault(Function(e) e.Id = id)
    End Function

    Public Function AddEntity(ent As Entity) As ObjectId
      If Not ent.Id.IsValid Then ent.Id = NewId()
      ModelSpace.Entities.Add(ent)
      Return ent.Id
    End Function

    Public Sub EraseEntity(id As ObjectId)
      ModelSpace.Entities.RemoveAll(Function(e) e.Id = id)
    End Sub

    Public Function GetLayer(id As ObjectId) As LayerTableRecord
      Return Layers.FirstOrDefault(Function(l) l.Id = id)
    End Function

    Public Function GetLayer(name As String) As LayerTableRecord
      Return Layers.FirstOrDefault(Function(l) l.Name.ToUpper = name.ToUpper)
    End Function

    Public Function AddLayer(name As String, colorIndex As Short) As ObjectId
      Dim layer As New LayerTableRecord With {.Id = NewId(), .Name = name, .ColorIndex = colorIndex}
      Layers.Add(layer)
      Return layer.Id
    End Function

    Public Function GetODTable(name As String) As ODTable
      Return ODTables.FirstOrDefault(Function(t) t.Name.ToUpper = name.ToUpper)
    End Function

    Public Function GetTopology(name As String) As TopologyModel
      Return Topologies.FirstOrDefault(Function(t) t.Name.ToUpper = name.ToUpper)
    End Function

    Private Shared Function ParsePoints(text As String) As List(Of Coordinate)
      Dim result As New List(Of Coordinate)
      For Each pair As String In text.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim xy As String() = pair.Split(","c)
        result.Add(New Coordinate(Double.Parse(xy(0), CultureInfo.InvariantCulture), Double.Parse(xy(1), CultureInfo.InvariantCulture)))
      Next
      Return result
    End Function

    Private Shared Function Num(value As String) As Double
      Return If(String.IsNullOrEmpty(value), 0, Double.Parse(value, CultureInfo.InvariantCulture))
    End Function

    ''' <summary>Reads a drawing file; a layer "0" is always there, and it is current unless the file names another.</summary>
    Public Shared Function Load(fileName As String) As Database
      Dim db As New Database With {.Filename = IO.Path.GetFullPath(fileName)}
      Dim root As XElement = XDocument.Load(fileName).Root
      For Each e As XElement In root.Descendants()
        If e.@id IsNot Nothing Then db.lastHandle = Math.Max(db.lastHandle, Long.Parse(e.@id))
      Next
      For Each l As XElement In root.Elements("Layer")
        db.Layers.Add(New LayerTableRecord With {.Id = If(l.@id Is Nothing, db.NewId(), New ObjectId(Long.Parse(l.@id))),
                                                 .Name = l.@name, .ColorIndex = CShort(Num(l.@color))})
      Next
      If db.GetLayer("0") Is Nothing Then db.AddLayer("0", 7)
      db.Clayer = db.GetLayer(If(root.@clayer, "0")).Id
      For Each t As XElement In root.Elements("ODTable")
        Dim table As New ODTable With {.Name = t.@name}
        For Each f As XElement In t.Elements("Field")
          table.Fields.Add(New ODField With {.Name = f.@name, .Type = CType([Enum].Parse(GetType(DataType), f.@type, True), DataType)})
        Next
        db.ODTables.Add(table)
      Next
      For Each x As XElement In root.Elements("Entity")
        Dim ent As New Entity With {
          .Id = If(x.@id Is Nothing, db.NewId(), New ObjectId(Long.Parse(x.@id))),
          .Kind = x.@type.ToUpper, .Layer = If(x.@layer, "0"), .Points = ParsePoints(If(x.@points, "0,0")),
          .Closed = x.@closed = "1", .Radius = Num(x.@radius), .StartAngle = Num(x.@start),
          .EndAngle = If(x.@end Is Nothing, 360, Num(x.@end)), .BlockName = If(x.@block, ""),
          .DynamicBlockName = If(x.@dynblock, ""), .Text = If(x.@text, "")}
        For Each r As XElement In x.Elements("Record")
          Dim table As ODTable = db.GetODTable(r.@table)
          Dim values As New List(Of Object)
          For Each v As XElement In r.Elements("Value")
            values.Add(table.Fields(values.Count).Parse(v.Value))
          Next
          ent.Records.Add(New ODRecord(table.Name, values.ToArray))
        Next
        db.ModelSpace.Entities.Add(ent)
      Next
      Dim reader As New NetTopologySuite.IO.WKTReader()
      For Each t As XElement In root.Elements("Topology")
        Dim topo As New TopologyModel With {.Name = t.@name, .Type = CType(CInt(Num(t.@type)), TopologyType)}
        For Each o As String In If(t.@objects, "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
          topo.Objects.Add(New ObjectId(Long.Parse(o)))
        Next
        For Each el As XElement In t.Elements("Element")
          topo.Elements.Add(New TopologyElement(reader.Read(el.@wkt), New ObjectId(CLng(Num(el.@entity)))))
        Next
        db.Topologies.Add(topo)
      Next
      Return db
    End Function

    Private Shared Function Text(value As Double) As String
      Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Writes the drawing back to its file.</summary>
    Public Sub Save()
      Dim root As New XElement("Drawing", New XAttribute("clayer", GetLayer(Clayer).Name))
      For Each l As LayerTableRecord In Layers
        root.Add(<Layer id=<%= l.Id.Handle %> name=<%= l.Name %> color=<%= l.ColorIndex %>/>)
      Next
      For Each t As ODTable In ODTables
        root.Add(<ODTable name=<%= t.Name %>><%= From f In t.Fields Select <Field name=<%= f.Name %> type=<%= f.Type.ToString %>/> %></ODTable>)
      Next
      For Each ent As Entity In ModelSpace.Entities
        Dim x = <Entity id=<%= ent.Id.Handle %> type=<%= ent.Kind %> layer=<%= ent.Layer %>
                  points=<%= String.Join(" ", ent.Points.Select(Function(c) Text(c.X) & "," & Text(c.Y))) %>/>
        If ent.Closed Then x.@closed = "1"
        If ent.Kind = "ARC" OrElse ent.Kind = "CIRCLE" Then x.@radius = Text(ent.Radius)
        If ent.Kind = "ARC" Then x.@start = Text(ent.StartAngle) : x.@end = Text(ent.EndAngle)
        If ent.BlockName <> "" Then x.@block = ent.BlockName
        If ent.DynamicBlockName <> "" Then x.@dynblock = ent.DynamicBlockName
        If ent.Text <> "" Then x.@text = ent.Text
        For Each r As ODRecord In ent.Records
          x.Add(<Record table=<%= r.TableName %>><%= From v In r.Values Select <Value><%= If(TypeOf v Is Double, Text(CDbl(v)), If(v, "").ToString) %></Value> %></Record>)
        Next
        root.Add(x)
      Next
      Dim writer As New NetTopologySuite.IO.WKTWriter()
      For Each topo As TopologyModel In Topologies
        root.Add(<Topology name=<%= topo.Name %> type=<%= CInt(topo.Type) %> objects=<%= String.Join(" ", topo.Objects.Select(Function(o) o.Handle)) %>>
                   <%= From el In topo.Elements Select <Element entity=<%= el.EntityId.Handle %> wkt=<%= writer.Write(el.Geometry) %>/> %>
                 </Topology>)
      Next
      root.Save(Filename)
    End Sub
  End Class

End Namespace

Namespace Autodesk.Gis.Map.ObjectData

  Public Enum DataType
    [Integer]
    Real
    Character
  End Enum

  Public Class ODField
    Public Property Name As String
    Public Property Type As DataType
    ''' <summary>A stored value of this field; an empty Integer or Real is Nothing.</summary>
    Public Function Parse(text As String) As Object
      Select Case Type
        Case DataType.Integer
          Return If(text = "", Nothing, CObj(Integer.Parse(text, CultureInfo.InvariantCulture)))
        Case DataType.Real
          Return If(text = "", Nothing, CObj(Double.Parse(text, CultureInfo.InvariantCulture)))
        Case Else
          Return text
      End Select
    End Function
  End Class

  Public Class ODTable
    Public Property Name As String
    Public ReadOnly Property Fields As New List(Of ODField)
  End Class

  ''' <summary>One record of an object data table attached to an entity: a value per field.</summary>
  Public Class ODRecord
    Public ReadOnly Property TableName As String
    Public ReadOnly Property Values As Object()
    Public Sub New(tableName As String, values As Object())
      Me.TableName = tableName
      Me.Values = values
    End Sub
  End Class

End Namespace

Namespace Autodesk.Gis.Map.Topology

  Public Enum TopologyType
    Polygon = 0
    Network = 1
    Point = 2
  End Enum

  ''' <summary>A polygon, link or node of a topology and the object that stands for it (label, link object, node object).</summary>
  Public Class TopologyElement
    Public ReadOnly Property Geometry As Geometry
    Public ReadOnly Property EntityId As ObjectId
    Public Sub New(geometry As Geometry, entityId As ObjectId)
      Me.Geometry = geometry
      Me.EntityId = entityId
    End Sub
  End Class

  Public Class TopologyModel
    Public Property Name As String
    Public Property Type As TopologyType
    Public ReadOnly Property Elements As New List(Of TopologyElement)
    ''' <summary>The objects that belong to the topology: linework, nodes and generated labels.</summary>
    Public ReadOnly Property Objects As New List(Of ObjectId)

    Private Shared ReadOnly Factory As New GeometryFactory()

    ''' <summary>The elements that make up a topology of this type: polygons, links or nodes.</summary>
    Public ReadOnly Property MainElements As List(Of TopologyElement)
      Get
        Dim dimension As Integer = If(Type = TopologyType.Polygon, 2, If(Type = TopologyType.Network, 1, 0))
        Return Elements.Where(Function(e) e.Geometry.Dimension = dimension).ToList
      End Get
    End Property

    Private Shared Function AddPoint(db As Database, c As Coordinate, records As IEnumerable(Of ODRecord)) As ObjectId
      Dim ent As New Entity With {.Kind = "POINT", .Layer = db.GetLayer(db.Clayer).Name}
      ent.Points.Add(c)
      ent.Records.AddRange(records)
      Return db.AddEntity(ent)
    End Function

    ''' <summary>
    ''' Builds a topology. Polygon: the linework is noded and polygonized, each polygon takes the
    ''' label inside it or gets a new point on the current layer. Network: a link per geometry
    ''' object, nodes from the node objects and at link ends. Point: a node per object.
    ''' </summary>
    Public Shared Function Create(db As Database, geometryIds As IEnumerable(Of ObjectId), nodeIds As IEnumerable(Of ObjectId),
                                  labelIds As IEnumerable(Of ObjectId), name As String, ignoreIncompleteAreas As Boolean,
                                  type As TopologyType) As TopologyModel
      If db.GetTopology(name) IsNot Nothing Then Throw New InvalidOperationException("Topology '" & name & "' exists")
      Dim topo As New TopologyModel With {.Name = name, .Type = type}
      Dim geoms = If(geometryIds, {}).Select(Function(id) db.GetEntity(id)).ToList
      Dim nodes = If(nodeIds, {}).Select(Function(id) db.GetEntity(id)).ToList
      topo.Objects.AddRange(geoms.Select(Function(e) e.Id))
      topo.Objects.AddRange(nodes.Select(Function(e) e.Id))
      Select Case type
        Case TopologyType.Polygon
          Dim lines As Geometry = Factory.BuildGeometry(geoms.Select(Function(e) e.ToGeometry(Factory)).ToList).Union()
          Dim polygonizer As New NetTopologySuite.Operation.Polygonize.Polygonizer()
          polygonizer.Add(lines)
          If Not ignoreIncompleteAreas AndAlso (polygonizer.GetDangles.Count > 0 OrElse polygonizer.GetCutEdges.Count > 0) Then
            Throw New InvalidOperationException("Linework holds incomplete areas")
          End If
          Dim labels = If(labelIds, {}).Select(Function(id) db.GetEntity(id)).ToList
          For Each poly As Geometry In polygonizer.GetPolygons()
            Dim label As Entity = labels.FirstOrDefault(Function(l) poly.Contains(Factory.CreatePoint(l.Points(0))))
            Dim labelId As ObjectId
            If label Is Nothing Then
              labelId = AddPoint(db, poly.InteriorPoint.Coordinate, {})
              topo.Objects.Add(labelId)
            Else
              labelId = label.Id
            End If
            topo.Elements.Add(New TopologyElement(poly, labelId))
          Next
        Case TopologyType.Network
          For Each node As Entity In nodes
            topo.Elements.Add(New TopologyElement(Factory.CreatePoint(node.Points(0)), node.Id))
          Next
          For Each link As Entity In geoms
            Dim line As LineString = CType(link.ToGeometry(Factory), LineString)
            topo.Elements.Add(New TopologyElement(line, link.Id))
            For Each endPoint As Point In {line.StartPoint, line.EndPoint}
              If Not topo.Elements.Any(Function(e) e.Geometry.Dimension = 0 AndAlso e.Geometry.Coordinate.Equals2D(endPoint.Coordinate, 0.000001)) Then
                topo.Elements.Add(New TopologyElement(endPoint, ObjectId.Null))
              End If
            Next
          Next
        Case Else
          For Each node As Entity In nodes
            topo.Elements.Add(New TopologyElement(Factory.CreatePoint(node.Points(0)), node.Id))
          Next
      End Select
      db.Topologies.Add(topo)
      Return topo
    End Function

    ''' <summary>Removes the topology; with deleteObjects its objects too.</summary>
    Public Sub Delete(db As Database, deleteObjects As Boolean)
      If deleteObjects Then Objects.ForEach(Sub(id) db.EraseEntity(id))
      db.Topologies.Remove(Me)
    End Sub

    Private Shared Function Parts(g As Geometry, dimension As Integer) As IEnumerable(Of Geometry)
      Return Enumerable.Range(0, g.NumGeometries).Select(Function(i) g.GetGeometryN(i)) _
        .Where(Function(p) p.Dimension = dimension AndAlso Not p.IsEmpty)
    End Function

    Private Shared Function RecordsOf(db As Database, id As ObjectId) As IEnumerable(Of ODRecord)
      Dim ent As Entity = db.GetEntity(id)
      Return If(ent Is Nothing, New List(Of ODRecord), ent.Records)
    End Function

    Public Enum OverlayKind
      Clip
      Identity
      Union
    End Enum

    ''' <summary>
    ''' Overlays topology 1 with the polygon topology 2 into a new topology of topology 1's type.
    ''' Clip: the parts of topology 1 inside topology 2; Identity: all of topology 1, split by
    ''' topology 2; Union (both polygon topologies): besides, the parts of topology 2 outside
    ''' topology 1. Each piece gets a new object (a point for polygons and nodes, a polyline for
    ''' links) on the current layer that carries the records of the elements it came from.
    ''' </summary>
    Public Shared Function Overlay(db As Database, topo1 As TopologyModel, topo2 As TopologyModel, resultName As String,
                                   kind As OverlayKind) As TopologyModel
      If topo2.Type <> TopologyType.Polygon OrElse (kind = OverlayKind.Union AndAlso topo1.Type <> TopologyType.Polygon) Then
        Throw New InvalidOperationException("Wrong topology type for overlay")
      End If
      If db.GetTopology(resultName) IsNot Nothing Then Throw New InvalidOperationException("Topology '" & resultName & "' exists")
      Dim result As New TopologyModel With {.Name = resultName, .Type = topo1.Type}
      Dim dimension As Integer = topo1.MainElements.Select(Function(e) e.Geometry.Dimension).DefaultIfEmpty(2).First
      Dim add = Sub(piece As Geometry, records As IEnumerable(Of ODRecord))
                  For Each part As Geometry In Parts(piece, dimension)
                    Dim id As ObjectId
                    If dimension = 1 Then
                      Dim ent As New Entity With {.Kind = "LWPOLYLINE", .Layer = db.GetLayer(db.Clayer).Name, .Points = part.Coordinates.ToList}
                      ent.Records.AddRange(records)
                      id = db.AddEntity(ent)
                    Else
                      id = AddPoint(db, part.InteriorPoint.Coordinate, records)
                    End If
                    result.Objects.Add(id)
                    result.Elements.Add(New TopologyElement(part, id))
                  Next
                End Sub
      Dim cover2 As Geometry = Factory.BuildGeometry(topo2.MainElements.Select(Function(e) e.Geometry).ToList).Union()
      For Each e1 As TopologyElement In topo1.MainElements
        For Each e2 As TopologyElement In topo2.MainElements
          add(e1.Geometry.Intersection(e2.Geometry), RecordsOf(db, e1.EntityId).Concat(RecordsOf(db, e2.EntityId)).ToList)
        Next
        If kind <> OverlayKind.Clip Then add(e1.Geometry.Difference(cover2), RecordsOf(db, e1.EntityId).ToList)
      Next
      If kind = OverlayKind.Union Then
        Dim cover1 As Geometry = Factory.BuildGeometry(topo1.MainElements.Select(Function(e) e.Geometry).ToList).Union()
        For Each e2 As TopologyElement In topo2.MainElements
          add(e2.Geometry.Difference(cover1), RecordsOf(db, e2.EntityId).ToList)
        Next
      End If
      db.Topologies.Add(result)
      Return result
    End Function
  End Class

End Namespace
