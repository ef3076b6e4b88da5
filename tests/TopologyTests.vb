Imports System.ComponentModel
Imports Autodesk.Gis.Map.Topology

''' <summary>
''' Tests creating and deleting topologies through ActiveCreate and ActiveDelete. The shared drawing
''' has one closed square, plus four lines on PARCELS that form a second square and a dangling line;
''' labels sit on LABELS. Covered cases: area labels from existing points, generated points and
''' dynamic block inserts; network and point topologies; replacing or refusing an existing name; and
''' deleting with or without the topology's objects. The last test covers the TopologyType
''' converter. Several tests reopen the drawing to check what was saved.
''' </summary>
Public Class TopologyTests

  ''' <summary>Two areas side by side on PARCELS, a dangling line, a label point in the left one.</summary>
  Private Const Parcels As String =
    "<Layer name=""0"" color=""7""/><Layer name=""PARCELS"" color=""1""/>" &
    "<Entity type=""LWPOLYLINE"" layer=""PARCELS"" points=""0,0 10,0 10,10 0,10"" closed=""1""/>" &
    "<Entity type=""LINE"" layer=""PARCELS"" points=""10,0 20,0""/><Entity type=""LINE"" layer=""PARCELS"" points=""20,0 20,10""/>" &
    "<Entity type=""LINE"" layer=""PARCELS"" points=""20,10 10,10""/><Entity type=""LINE"" layer=""PARCELS"" points=""20,10 25,15""/>" &
    "<Entity id=""50"" type=""POINT"" layer=""LABELS"" points=""5,5""/>" &
    "<Entity id=""51"" type=""INSERT"" layer=""LABELS"" points=""15,5"" block=""*U12"" dynblock=""PARCEL_LABEL""/>"

  ''' <summary>
  ''' No TopologyType is set; the tests expect areas from it.
  ''' </summary>
  Private Shared Function CreatePolygons(ByVal Name As String) As ActiveCreate
    Return New ActiveCreate With {.TopologyName = Name, .LayerNamesGeometryStr = "PARCELS", .LayerNamesLabelStr = "LABELS"}
  End Function

  <Fact>
  Public Sub PolygonTopologyLabelsEveryAreaOnTheLabelLayer()
    Dim doc As Document = Drawings.Open(Parcels)
    ' Moving the insert at 15,5 off LABELS leaves the right area without a label, so creation has
    ' to generate one.
    Entities(doc).Single(Function(e) e.Id.Handle = 51).Layer = "OTHER"
    Assert.True(CreatePolygons("PARCELTOPO").executeFunction(doc))

    doc = Reopen(doc)
    Dim polygons = doc.Database.GetTopology("PARCELTOPO").MainElements.OrderBy(Function(e) e.Geometry.Centroid.X).ToList
    Assert.Equal({100.0, 100.0}, polygons.Select(Function(p) p.Geometry.Area))
    ' The left area keeps the existing point 50 as its entity.
    Assert.Equal(50L, polygons(0).EntityId.Handle)
    Dim generated As Entity = doc.Database.GetEntity(polygons(1).EntityId)
    ' The generated label is a POINT on LABELS lying inside its area.
    Assert.Equal({"POINT", "LABELS"}, {generated.Kind, generated.Layer})
    Assert.True(polygons(1).Geometry.Contains(generated.ToGeometry(New NetTopologySuite.Geometries.GeometryFactory())))
    ' LABELS is not declared in the drawing, yet it is expected with colour 7, and the current
    ' layer is still 0 afterwards.
    Assert.Equal(7S, doc.Database.GetLayer("LABELS").ColorIndex)
    Assert.Equal("0", doc.Database.GetLayer(doc.Database.Clayer).Name)
  End Sub

  <Fact>
  Public Sub PolygonLabelsCanBeDynamicBlocks()
    Dim doc As Document = Drawings.Open(Parcels)
    Dim create As ActiveCreate = CreatePolygons("PARCELTOPO")
    ' Naming PARCEL_LABEL lets the anonymous insert *U12 count as a label through its dynamic
    ' block name.
    create.BlockNamesLabelStr = "PARCEL_LABEL"
    Assert.True(create.executeFunction(doc))
    Dim labels = doc.Database.GetTopology("PARCELTOPO").MainElements.OrderBy(Function(e) e.Geometry.Centroid.X).Select(Function(e) e.EntityId.Handle).ToList
    ' Once block names are given, the plain point 50 is not taken, so the left area gets another
    ' label entity.
    Assert.NotEqual(50L, labels(0))
    Assert.Equal(51L, labels(1))
  End Sub

  <Fact>
  Public Sub NetworkAndPointTopologies()
    Dim doc As Document = Drawings.Open(
      "<Entity id=""1"" type=""LINE"" layer=""ROADS"" points=""0,0 10,0""/><Entity id=""2"" type=""ARC"" layer=""ROADS"" points=""10,10"" radius=""10"" start=""270"" end=""360""/>" &
      "<Entity id=""3"" type=""INSERT"" layer=""NODES"" points=""0,0"" block=""NODE""/><Entity id=""4"" type=""INSERT"" layer=""NODES"" points=""10,0"" block=""NODE""/>" &
      "<Entity id=""5"" type=""POINT"" layer=""NODES"" points=""20,10""/><Entity id=""6"" type=""TEXT"" layer=""TREES"" points=""3,3"" text=""Linde""/>" &
      "<Entity id=""7"" type=""POINT"" layer=""TREES"" points=""4,4""/><Entity id=""8"" type=""INSERT"" layer=""NODES"" points=""20,10"" block=""VALVE""/>")
    ' Nodes are taken from NODE inserts on NODES only. The point 5 and the VALVE insert 8 at 20,10
    ' are not used.
    Dim network As New ActiveCreate With {.TopologyName = "ROADNET", .TopologyType = "Netz/Linienzug", .LayerNamesGeometryStr = "ROADS",
                                          .LayerNamesNodesStr = "NODES", .BlockNamesNodesStr = "NODE"}
    Assert.True(network.executeFunction(doc))
    Dim roads As TopologyModel = doc.Database.GetTopology("ROADNET")
    Assert.Equal({1L, 2L}, roads.MainElements.Select(Function(e) e.EntityId.Handle))
    Dim nodes = roads.Elements.Where(Function(e) e.Geometry.Dimension = 0).ToList
    ' The arc with centre 10,10 and radius 10 runs from 270 to 360 degrees, that is from 10,0 to
    ' 20,10. Its free end at 20,10 gets a node with handle 0, although entities 5 and 8 lie there.
    Assert.Equal({3L, 4L, 0L}, nodes.Select(Function(e) e.EntityId.Handle))
    Assert.Equal(20, nodes(2).Geometry.Coordinate.X, 6)

    Dim points As New ActiveCreate With {.TopologyName = "TREES", .TopologyType = "Punkt", .LayerNamesGeometryStr = "TREES"}
    Assert.True(points.executeFunction(doc))
    ' A point topology takes both the text 6 and the point 7 on TREES.
    Assert.Equal({6L, 7L}, Reopen(doc).Database.GetTopology("TREES").MainElements.Select(Function(e) e.EntityId.Handle))
  End Sub

  <Fact>
  Public Sub ExistingTopologyIsReplacedOrRefused()
    Dim doc As Document = Drawings.Open(Parcels)
    Assert.True(CreatePolygons("PARCELTOPO").executeFunction(doc))
    ' The lower-case name matches the existing topology and replaces it, leaving one.
    Assert.True(CreatePolygons("parceltopo").executeFunction(doc))
    Assert.Single(doc.Database.Topologies)

    Dim refusing As ActiveCreate = CreatePolygons("PARCELTOPO")
    ' Replacing is turned off by setting the private field of the base type through reflection.
    GetType(AcScriptObjects_MapTopologyCreate).GetField("pReplaceExisting", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(refusing, False)
    Assert.False(refusing.executeFunction(doc))
    Assert.True(HasMessage("Topology already exists 'PARCELTOPO'"))

    ' A layer without entities gives no geometry, so creation fails.
    Assert.False(New ActiveCreate With {.TopologyName = "EMPTY", .LayerNamesGeometryStr = "NOTHING"}.executeFunction(doc))
    Assert.True(HasMessage("No geometry found"))
  End Sub

  <Fact>
  Public Sub DeleteRemovesTheTopologyAndOnRequestItsObjects()
    ' Moving the insert off LABELS makes creation generate one label point.
    Dim doc As Document = Drawings.Open(Parcels.Replace("layer=""LABELS"" points=""15,5""", "layer=""OTHER"" points=""15,5"""))
    Dim count As Integer = Entities(doc).Count
    Assert.True(CreatePolygons("KEEP").executeFunction(doc))
    Assert.True(New ActiveDelete With {.TopologyName = "KEEP"}.executeFunction(doc))
    Assert.Empty(doc.Database.Topologies)
    ' Deleting only the topology leaves the generated label point, one entity more than before.
    Assert.Equal(count + 1, Entities(doc).Count)

    doc = Drawings.Open(Parcels.Replace("layer=""LABELS"" points=""15,5""", "layer=""OTHER"" points=""15,5"""))
    Assert.True(CreatePolygons("DROP").executeFunction(doc))
    Assert.True(New ActiveDelete With {.TopologyName = "DROP", .TopoGeomDelete = True}.executeFunction(doc))
    ' With TopoGeomDelete the PARCELS geometry and the generated point go as well; only the label
    ' point 50 and the moved insert 51 remain.
    Assert.Equal({50L, 51L}, Reopen(doc).Database.ModelSpace.Select(Function(id) id.Handle))
    Assert.Empty(doc.Database.Topologies)

    ' Deleting a name that was never built still returns True.
    Assert.True(New ActiveDelete With {.TopologyName = "NEVERBUILT"}.executeFunction(doc))
  End Sub

  <Fact>
  Public Sub UnknownTopologyTypeTextBecomesPolygon()
    Dim converter As TypeConverter = TypeDescriptor.GetProperties(New AcScriptObjects_MapTopologyCreate)("TopologyType").Converter
    ' Text that is not a known type becomes the area type, while "Punkt" is kept.
    Assert.Equal("Polygon/Fläche", converter.ConvertFrom("Fläche"))
    Assert.Equal("Punkt", converter.ConvertFrom("Punkt"))
  End Sub

End Class
