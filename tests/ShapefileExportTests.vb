Imports NetTopologySuite.IO.Esri

''' <summary>
''' Tests the shapefile export of topologies. Build wraps ActiveCreate with LABELS as the label
''' layer, so areas and the road pick up PARCELDATA records. The tests read the written files back
''' with NetTopologySuite's Esri reader and check geometry, shape type and attributes. They also
''' check that a missing topology or a blocked target path is reported as a failure.
''' </summary>
Public Class ShapefileExportTests

  ''' <summary>
  ''' Two adjacent rectangles: 10 by 10 closed, and 20 by 10 drawn open. Their labels at 5,5 and
  ''' 15,5 fall one in each area. The road's AREA_OFFICIAL is empty.
  ''' </summary>
  Private Const Drawing As String =
    "<ODTable name=""PARCELDATA""><Field name=""NUMBER"" type=""Integer""/><Field name=""AREA_OFFICIAL"" type=""Real""/><Field name=""OWNER"" type=""Character""/></ODTable>" &
    "<Entity type=""LWPOLYLINE"" layer=""PARCELS"" points=""0,0 10,0 10,10 0,10"" closed=""1""/>" &
    "<Entity type=""LWPOLYLINE"" layer=""PARCELS"" points=""10,0 30,0 30,10 10,10""/>" &
    "<Entity type=""POINT"" layer=""LABELS"" points=""5,5""><Record table=""PARCELDATA""><Value>1</Value><Value>100.5</Value><Value>Huber</Value></Record></Entity>" &
    "<Entity type=""POINT"" layer=""LABELS"" points=""15,5""><Record table=""PARCELDATA""><Value>2</Value><Value>199.5</Value><Value>Maier</Value></Record></Entity>" &
    "<Entity type=""LINE"" layer=""ROADS"" points=""0,20 30,20""><Record table=""PARCELDATA""><Value>3</Value><Value></Value><Value>Weg</Value></Record></Entity>"

  Private Shared Function Build(ByVal Doc As Document, ByVal Name As String, ByVal Type As String, ByVal Layers As String) As Boolean
    Return New ActiveCreate With {.TopologyName = Name, .TopologyType = Type, .LayerNamesGeometryStr = Layers, .LayerNamesLabelStr = "LABELS"}.executeFunction(Doc)
  End Function

  <Fact>
  Public Sub PolygonTopologyIsWrittenBesideTheDrawingWithItsAttributes()
    Dim doc As Document = Drawings.Open(Drawing)
    Assert.True(Build(doc, "Parcels", "Polygon/Fläche", "PARCELS"))
    Dim folder As String = IO.Path.GetDirectoryName(doc.Database.Filename)
    ' Stale files under the names the export is expected to use, placed in the drawing's folder
    ' before the export runs.
    IO.File.WriteAllText(IO.Path.Combine(folder, "test_Parcels.SHP"), "old")
    IO.File.WriteAllText(IO.Path.Combine(folder, "test_Parcels.prj"), "old")

    Assert.True(New ActiveExportShp With {.TopoName = "Parcels"}.executeFunction(doc))
    ' The export has to leave no .prj behind, so the old one must have been removed.
    Assert.False(IO.File.Exists(IO.Path.Combine(folder, "test_Parcels.prj")))
    Dim features = Shapefile.ReadAllFeatures(IO.Path.Combine(folder, "test_Parcels.SHP")).OrderBy(Function(f) f.Attributes("NUMBER")).ToList
    ' The open polyline still gives an area of 200, closed by the square's edge at x 10.
    Assert.Equal({100.0, 200.0}, features.Select(Function(f) f.Geometry.Area))
    ' dBase field names hold at most 10 characters, so AREA_OFFICIAL is read back as AREA_OFFIC.
    Assert.Equal({100.5, 199.5}, features.Select(Function(f) CDbl(f.Attributes("AREA_OFFIC"))))
    Assert.Equal({"Huber", "Maier"}, features.Select(Function(f) f.Attributes("OWNER")))
  End Sub

  <Fact>
  Public Sub NetworkTopologyIsWrittenAsPolylines()
    Dim doc As Document = Drawings.Open(Drawing)
    Assert.True(Build(doc, "Roads", "Netz/Linienzug", "ROADS"))
    Assert.True(New ActiveExportShp With {.TopoName = "Roads"}.executeFunction(doc))
    Dim road = Shapefile.ReadAllFeatures(IO.Path.Combine(IO.Path.GetDirectoryName(doc.Database.Filename), "test_Roads.SHP")).Single
    ' A network topology is written with the PolyLine shape type.
    Assert.Equal(ShapeType.PolyLine, Shapefile.GetShapeType(IO.Path.Combine(IO.Path.GetDirectoryName(doc.Database.Filename), "test_Roads.SHP")))
    ' Length 30 is the road from 0,20 to 30,20.
    Assert.Equal(30.0, road.Geometry.Length)
    Assert.Equal("Weg", road.Attributes("OWNER"))
  End Sub

  <Fact>
  Public Sub MissingTopologyOrAFailedWriteIsReported()
    Dim doc As Document = Drawings.Open(Drawing)
    Assert.False(New ActiveExportShp With {.TopoName = "Nothing"}.executeFunction(doc))
    ' The message is accepted in either language.
    Assert.True(HasMessage("Topology does not exist 'Nothing'") OrElse HasMessage("Topologie existiert nicht 'Nothing'"))

    Assert.True(Build(doc, "Parcels", "Polygon/Fläche", "PARCELS"))
    ' ChangeExtension with Nothing gives the drawing path without its extension. A plain file
    ' there stands where the target pattern below needs a folder, so the write must fail.
    IO.File.WriteAllText(IO.Path.ChangeExtension(doc.Database.Filename, Nothing), "a file where the export folder would be")
    Assert.False(New ActiveExportShp With {.TopoName = "Parcels", .ExportFileName = "<DWGNAME>/<TOPOLOGYNAME>.shp"}.executeFunction(doc))
    Assert.True(HasMessage("Could not write SHP-dataset"))
  End Sub

End Class
