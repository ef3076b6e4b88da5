Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Global.TORTERIO.TORTERIOAcadConn

  Public NotInheritable Class TORTERIOAcConn

    Public Shared ReadOnly Property AcadDocument_Current As Document
      Get
        Return Application.ActiveDocument
      End Get
    End Property

    ''' <summary>
    ''' Writes a message to the command line of the active document: on a new line, followed by
    ''' a line break, and with the prompt shown again afterwards, as asked.
    ''' </summary>
    Public Shared Sub AcSendMessage(ByVal Message As String, ByVal NewLineBefore As Boolean,
                                    ByVal NewLineAfter As Boolean, ByVal ShowPrompt As Boolean)
      Dim doc As Document = AcadDocument_Current
      If doc Is Nothing Then Return
      doc.Editor.WriteMessage(If(NewLineBefore, vbLf, "") & Message & If(NewLineAfter, vbLf, "") & If(ShowPrompt, vbLf & "Command: ", ""))
    End Sub

  End Class

  Public NotInheritable Class TORTERIOAcTools

    Public Shared Function getModelSpace(ByVal Trans As Transaction, ByVal Db As Database, ByVal Mode As OpenMode) As BlockTableRecord
      Return Db.ModelSpace
    End Function

    ''' <summary>True when the name matches one of the comma- or semicolon-separated patterns (wildcards * and ?).</summary>
    Private Shared Function matchesAny(ByVal Name As String, ByVal Patterns As String, ByVal IgnoreCase As Boolean) As Boolean
      For Each pattern As String In Patterns.Replace(",", ";").Split(";"c)
        If pattern.Trim.Length = 0 Then Continue For
        If IgnoreCase Then
          If Name.ToUpper Like pattern.Trim.ToUpper Then Return True
        ElseIf Name Like pattern.Trim Then
          Return True
        End If
      Next
      Return False
    End Function

    Private Shared Function selectEntities(ByVal Ed As Editor, ByVal Filter As Func(Of Entity, Boolean),
                                           ByVal WriteCount As Boolean, ByVal CountPrefix As String) As SelectionSet
      Dim db As Database = Ed.Document.Database
      Dim ids = db.ModelSpace.Where(Function(id) Filter(db.GetEntity(id))).ToList
      If WriteCount Then Ed.WriteMessage(vbLf & CountPrefix & ids.Count.ToString)
      Return New SelectionSet(ids)
    End Function

    ''' <summary>
    ''' The model-space objects whose type (LINE, LWPOLYLINE, ARC, CIRCLE, POINT, TEXT, INSERT) and
    ''' layer match the comma-separated names, wildcards allowed. WriteCount writes the number
    ''' found to the command line after CountPrefix.
    ''' </summary>
    Public Shared Function getSelectionSet_ByObjectType(ByVal Ed As Editor, ByVal ObjectTypes As String, ByVal LayerNames As String,
                                                        ByVal IgnoreCase As Boolean, ByVal WriteCount As Boolean,
                                                        ByVal CountPrefix As String) As SelectionSet
      Return selectEntities(Ed, Function(e) matchesAny(e.Kind, ObjectTypes, IgnoreCase) AndAlso matchesAny(e.Layer, LayerNames, IgnoreCase),
                            WriteCount, CountPrefix)
    End Function

    Public Shared Function SelectionSet_to_ObjectIDCollection(ByVal SelSet As SelectionSet) As ObjectIdCollection
      Return New ObjectIdCollection(SelSet.GetObjectIds)
    End Function

    ''' <summary>The block references on the layers whose block name or dynamic block name matches.</summary>
    Public Shared Function getSelectionSet_ByDynamicBlockNames(ByVal Ed As Editor, ByVal Trans As Transaction, ByVal BlockNames As String,
                                                               ByVal LayerNames As String, ByVal IgnoreCase As Boolean,
                                                               ByVal WriteCount As Boolean, ByVal CountPrefix As String) As ObjectIdCollection
      Return SelectionSet_to_ObjectIDCollection(selectEntities(Ed,
        Function(e) e.Kind = "INSERT" AndAlso matchesAny(e.Layer, LayerNames, IgnoreCase) AndAlso
          (matchesAny(e.BlockName, BlockNames, IgnoreCase) OrElse matchesAny(e.DynamicBlockName, BlockNames, IgnoreCase)),
        WriteCount, CountPrefix))
    End Function

    ''' <summary>
    ''' The layer of that name, created with the colour given when it is missing. The stand-in
    ''' holds a layer's name and colour; the other settings are for the host.
    ''' </summary>
    Public Shared Function createLayer(ByVal Trans As Transaction, ByVal Db As Database, ByVal LayerName As String,
                                       ByVal ColorIndex As Short, ByVal LineWeight As Integer, ByVal Transparency As Double,
                                       ByVal Description As String, ByVal IsPlottable As Boolean, ByVal IsFrozen As Boolean,
                                       ByVal PlotStyle As Short) As ObjectId
      Dim layer As LayerTableRecord = Db.GetLayer(LayerName)
      If layer IsNot Nothing Then Return layer.Id
      Return Db.AddLayer(LayerName, ColorIndex)
    End Function

  End Class

End Namespace
