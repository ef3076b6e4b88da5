Imports Autodesk.Gis.Map.Topology

''' <summary>
''' Tests the clip, identity and union overlays on polygon topologies built from two overlapping 10
''' by 10 squares, plus a network holding one road. Squares builds the shared input with
''' ActiveCreate. Pieces reopens the saved drawing and turns each main element of a result into
''' "record values:size", sorted. The tests therefore compare which pieces survive and which records
''' they inherit, regardless of element order. The last test checks refused inputs.
''' </summary>
Public Class OverlayTests

  ''' <summary>Two overlapping squares, T1 labelled A and T2 labelled B, and a road across T2.</summary>
  Private Shared Function Squares() As Document
    Dim doc As Document = Drawings.Open(
      "<ODTable name=""LAND""><Field name=""NAME"" type=""Character""/></ODTable>" &
      "<Entity type=""LWPOLYLINE"" layer=""A"" points=""0,0 10,0 10,10 0,10"" closed=""1""/>" &
      "<Entity type=""POINT"" layer=""LABA"" points=""2,2""><Record table=""LAND""><Value>A</Value></Record></Entity>" &
      "<Entity type=""LWPOLYLINE"" layer=""B"" points=""5,0 15,0 15,10 5,10"" closed=""1""/>" &
      "<Entity type=""POINT"" layer=""LABB"" points=""12,2""><Record table=""LAND""><Value>B</Value></Record></Entity>" &
      "<Entity type=""LINE"" layer=""ROAD"" points=""0,5 20,5""><Record table=""LAND""><Value>R</Value></Record></Entity>")
    ' No TopologyType is set, so T1 and T2 are built as areas; each area takes the LAND record of
    ' the label point on its label layer.
    Assert.True(New ActiveCreate With {.TopologyName = "T1", .LayerNamesGeometryStr = "A", .LayerNamesLabelStr = "LABA"}.executeFunction(doc))
    Assert.True(New ActiveCreate With {.TopologyName = "T2", .LayerNamesGeometryStr = "B", .LayerNamesLabelStr = "LABB"}.executeFunction(doc))
    ' The road runs from x 0 to 20 along y 5; its record R shows which road pieces also pick up B
    ' in the line-on-area overlay.
    Assert.True(New ActiveCreate With {.TopologyName = "NET", .TopologyType = "Netz/Linienzug", .LayerNamesGeometryStr = "ROAD"}.executeFunction(doc))
    Return doc
  End Function

  ''' <summary>The result's pieces, saved with the drawing, as "names of their records:size".</summary>
  Private Shared Function Pieces(ByVal Doc As Document, ByVal Name As String) As List(Of String)
    ' Reopening reads what was saved with the drawing, so the checks fail if a result exists only
    ' in memory.
    Doc = Reopen(Doc)
    Dim result As New List(Of String)
    For Each piece As TopologyElement In Doc.Database.GetTopology(Name).MainElements
      ' Dimension 2 marks an area piece and uses Area; line pieces use Length, so one string
      ' format serves area and network results.
      Dim size As Double = If(piece.Geometry.Dimension = 2, piece.Geometry.Area, piece.Geometry.Length)
      ' Record values are joined in record order, so a piece carrying A then B becomes "AB".
      ' Invariant culture keeps decimal sizes from picking up a local separator.
      result.Add(String.Join("", Doc.Database.GetEntity(piece.EntityId).Records.Select(Function(r) r.Values(0))) & ":" & size.ToString(Globalization.CultureInfo.InvariantCulture))
    Next
    ' Sorting makes the expected arrays independent of element order.
    result.Sort()
    Return result
  End Function

  <Fact>
  Public Sub ClipKeepsTheOverlap()
    Dim doc As Document = Squares()
    Assert.True(New ActiveClip With {.TopologyName1 = "T1", .TopologyName2 = "T2", .TopologyNameResult = "R"}.executeFunction(doc))
    ' The squares overlap from x 5 to 10, a 5 by 10 area of 50 that carries both records.
    Assert.Equal({"AB:50"}, Pieces(doc, "R"))
  End Sub

  <Fact>
  Public Sub IdentityKeepsAllOfTopologyOneSplitByTopologyTwo()
    Dim doc As Document = Squares()
    Assert.True(New ActiveIdentity With {.TopologyName1 = "T1", .TopologyName2 = "T2", .TopologyNameResult = "R"}.executeFunction(doc))
    ' T1 is cut at x 5 into its part outside T2 (A:50) and the overlap (AB:50); the part of T2
    ' outside T1 is not kept.
    Assert.Equal({"A:50", "AB:50"}, Pieces(doc, "R"))

    Assert.True(New ActiveIdentity With {.TopologyName1 = "NET", .TopologyName2 = "T2", .TopologyNameResult = "ROADS"}.executeFunction(doc))
    ' The road is split at T2's edges x 5 and x 15. The pieces 0 to 5 and 15 to 20 have length 5
    ' with only R. The piece 5 to 15 has length 10 and gains B.
    Assert.Equal({"R:5", "R:5", "RB:10"}, Pieces(doc, "ROADS"))
    Assert.Equal(TopologyType.Network, doc.Database.GetTopology("ROADS").Type)
  End Sub

  <Fact>
  Public Sub UnionSplitsBothTopologies()
    Dim doc As Document = Squares()
    Assert.True(New ActiveUnion With {.TopologyName1 = "T1", .TopologyName2 = "T2", .TopologyNameResult = "R"}.executeFunction(doc))
    ' Union also keeps T2's part from x 10 to 15 as B:50.
    Assert.Equal({"A:50", "AB:50", "B:50"}, Pieces(doc, "R"))
  End Sub

  <Fact>
  Public Sub OverlayRefusesAUsedNameAndWrongTypes()
    Dim doc As Document = Squares()
    Assert.False(New ActiveClip With {.TopologyName1 = "T1", .TopologyName2 = "T2", .TopologyNameResult = "T2"}.executeFunction(doc))
    Assert.True(HasMessage("Topology can't be created 'T2'"))
    ' Identity takes a network as its first topology (as for ROADS above) but not as its second;
    ' union takes no network at all.
    Assert.False(New ActiveIdentity With {.TopologyName1 = "T1", .TopologyName2 = "NET", .TopologyNameResult = "R"}.executeFunction(doc))
    Assert.False(New ActiveUnion With {.TopologyName1 = "NET", .TopologyName2 = "T2", .TopologyNameResult = "R"}.executeFunction(doc))
    Assert.False(New ActiveClip With {.TopologyName1 = "NONE", .TopologyName2 = "T2", .TopologyNameResult = "R"}.executeFunction(doc))
    ' Only the three topologies from Squares remain, so none of the refused calls left a result
    ' behind.
    Assert.Equal(3, doc.Database.Topologies.Count)
  End Sub

End Class
