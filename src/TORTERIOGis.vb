Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers

Namespace Global.TORTERIO.TORTERIOGisGeom

  ''' <summary>A GIS geometry of a dataset record.</summary>
  Public MustInherit Class GisGeomBase
    ''' <summary>
    ''' Turns the stored coordinates into a NetTopologySuite geometry; saveDatasetToSHP calls it
    ''' once per record with one shared factory.
    ''' </summary>
    Friend MustOverride Function toGeometry(ByVal Factory As GeometryFactory) As Geometry

    ''' <summary>
    ''' Only the first two values of each array are read, as x and y; an array with fewer than two
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Friend Shared Function toCoordinates(ByVal Points As List(Of Double())) As Coordinate()
      Return Points.Select(Function(p) New Coordinate(p(0), p(1))).ToArray
    End Function
  End Class

  Public Class GisPoint
    Inherits GisGeomBase
    Public Property X As Double
    Public Property Y As Double
    Friend Overrides Function toGeometry(ByVal Factory As GeometryFactory) As Geometry
      Return Factory.CreatePoint(New Coordinate(X, Y))
    End Function
  End Class

  Public Class GisPolyline
    Inherits GisGeomBase
    ''' <summary>The vertices, each {x, y}.</summary>
    Public Property Coordinates As New List(Of Double())
    ''' <summary>
    ''' NetTopologySuite accepts a line with zero or at least two vertices and throws for exactly
    ''' one.
    ''' </summary>
    Friend Overrides Function toGeometry(ByVal Factory As GeometryFactory) As Geometry
      Return Factory.CreateLineString(toCoordinates(Coordinates))
    End Function
  End Class

  Public Class GisPolygon
    Inherits GisGeomBase
    ''' <summary>The closed rings: the outer one first, then the holes.</summary>
    Public Property Rings As New List(Of List(Of Double()))
    ''' <summary>
    ''' Rings(0) must exist and is the shell; each ring must be closed and hold at least four
    ''' points, or CreateLinearRing throws.
    ''' </summary>
    Friend Overrides Function toGeometry(ByVal Factory As GeometryFactory) As Geometry
      Return Factory.CreatePolygon(Factory.CreateLinearRing(toCoordinates(Rings(0))),
                                   Rings.Skip(1).Select(Function(r) Factory.CreateLinearRing(toCoordinates(r))).ToArray)
    End Function
  End Class

End Namespace

Namespace Global.TORTERIO

  ''' <summary>A GIS dataset of one geometry type: geometries with their attribute rows.</summary>
  Public Class TORTERIOGisDataset

    Public Enum GisType
      Point
      Line
      Polygon
    End Enum

    Public Enum GisSubType
      None
    End Enum

    Private ReadOnly Type As GisType
    ''' <summary>
    ''' Parallel lists: addRecord appends to both, so record i is geometries(i) with rows(i).
    ''' </summary>
    Private ReadOnly geometries As New List(Of TORTERIOGisGeom.GisGeomBase)
    Private ReadOnly rows As New List(Of DataRow)

    Public Sub New(ByVal Name As String, ByVal Type As GisType, ByVal SubType As GisSubType)
      Me.Type = Type
    End Sub

    Public Sub addRecord(ByVal Geometry As TORTERIOGisGeom.GisGeomBase, ByVal Row As DataRow)
      geometries.Add(Geometry)
      rows.Add(Row)
    End Sub

    ''' <summary>
    ''' Writes the dataset as .shp, .shx and .dbf. CreateDirectory creates a missing folder;
    ''' Overwrite False leaves an existing file alone and fails; WriteMessages reports the result;
    ''' ReduceFieldNamesTo10 cuts field names to 10 characters and keeps them apart; CodePage names
    ''' the .dbf's encoding ("" for the default).
    ''' </summary>
    Public Function saveDatasetToSHP(ByVal FileName As String, ByVal CreateDirectory As Boolean, ByVal Overwrite As Boolean,
                                     ByVal WriteMessages As Boolean, ByVal ReduceFieldNamesTo10 As Boolean, ByVal CodePage As String) As Boolean
      Try
        ' The check runs before anything is written; the exception goes to the Catch below, so the
        ' call reports it and returns False.
        If Not Overwrite AndAlso IO.File.Exists(FileName) Then Throw New IO.IOException("File exists: " & FileName)
        ' GetFullPath first, because GetDirectoryName of a bare name like "a.shp" is empty, which
        ' CreateDirectory rejects; with the full path the current folder is used.
        If CreateDirectory Then IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(FileName)))
        ' Indexed by the enum value, so it relies on the order Point, Line, Polygon: Line (1)
        ' gives PolyLine.
        Dim shapeType As ShapeType = {ShapeType.Point, ShapeType.PolyLine, ShapeType.Polygon}(Type)
        Dim options As New ShapefileWriterOptions(shapeType)
        If CodePage <> "" Then options.Encoding = Text.Encoding.GetEncoding(CodePage)
        ' All rows are expected to come from one table, whose columns become the fields; with no
        ' rows the column set is empty.
        Dim columns As DataColumnCollection = If(rows.Count > 0, rows(0).Table.Columns, New DataTable().Columns)
        Dim fieldNames As New List(Of String)
        For Each column As DataColumn In columns
          Dim fieldName As String = column.ColumnName
          ' Only names longer than 10 characters are cut, and clashes are checked upper-case
          ' against names already taken. Example: "Description1" and "Description2" both cut to
          ' "Descriptio"; the second clashes and becomes "Descripti1", then "Descripti2" if that
          ' is taken, and from 10 on "Descript10", keeping 10 characters.
          If ReduceFieldNamesTo10 AndAlso fieldName.Length > 10 Then
            fieldName = fieldName.Substring(0, 10)
            Dim number As Integer = 1
            While fieldNames.Contains(fieldName.ToUpper)
              fieldName = column.ColumnName.Substring(0, 10 - number.ToString.Length) & number.ToString
              number += 1
            End While
          End If
          fieldNames.Add(fieldName.ToUpper)
          ' Fields are added in column order, which lets writer.Fields(c) below line up with
          ' column c.
          options.AddField(fieldName, column.DataType)
        Next
        Dim factory As New GeometryFactory()
        ' Using closes the writer, and with it the files, also when a record throws.
        Using writer As ShapefileWriter = Shapefile.OpenWrite(FileName, options)
          For i As Integer = 0 To geometries.Count - 1
            writer.Geometry = geometries(i).toGeometry(factory)
            For c As Integer = 0 To columns.Count - 1
              ' DBNull from the DataRow is passed to the writer as Nothing.
              writer.Fields(c).Value = If(IsDBNull(rows(i)(c)), Nothing, rows(i)(c))
            Next
            writer.Write()
          Next
        End Using
        If WriteMessages Then TORTERIOMessaging.MessageAdd2("SHP-dataset written '" & FileName & "'.", Nothing, TORTERIOMessaging.MsgTypes.Success)
        Return True
      Catch ex As Exception
        If WriteMessages Then TORTERIOMessaging.MessageAdd2("Could not write SHP-dataset '" & FileName & "'.", ex, TORTERIOMessaging.MsgTypes.Err)
        Return False
      End Try
    End Function

  End Class

End Namespace
