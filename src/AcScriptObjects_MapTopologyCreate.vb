' Builds an AutoCAD Map topology as a configurable script step, or refuses to do so. Property-grid
' parameters name the topology, pick its type and give layer and block filters. executeFunction
' first checks activation, then locks the document and deletes or rejects a topology with the same
' name. It then collects three object sets: geometry, nodes and labels. It can switch the current
' layer to a label layer, and passes the sets to TORTERIOMapConn.MapTopoCreate with a numeric type
' code. The Finally block restores the layer and releases the lock on every path that took it.
#Region "Imports"
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Xml.Serialization
Imports System.Reflection

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Gis.Map.ObjectData
Imports Autodesk.Gis.Map.MapApplicationServices
Imports Autodesk.Gis.Map.Constants

Imports TORTERIO.CBox.Forms
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

#End Region

''' <summary>
''' Serializable, so the configured parameter values can be stored with the script;
''' missingBaseSoftwareName is excluded from XML serialization by its XmlIgnore attribute.
''' </summary>
<Serializable()> _
Public Class AcScriptObjects_MapTopologyCreate
  Inherits CBoxBase

#Region "Eigenschaften"

  Public Overrides ReadOnly Property AcScriptItemName() As String
    Get
        Return "Map-Topologieerzeugung"
    End Get
  End Property

  Public Overrides ReadOnly Property AcScriptItemDescription() As String
    Get
        Return "Map-Topologieerzeugung, Erstellung von Punkt-, Linien- oder Flächentopologien"
    End Get
  End Property

  Public Overrides ReadOnly Property AcScriptItemGroupName() As String
    Get
      ' The group caption is looked up by the base class language index, so the same step is
      ' listed under a localized group name.
      Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_GISDIV(CBoxBase.LanguageCodeAsInt)
    End Get
  End Property

  Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
    Get
        Return True
    End Get
  End Property


#End Region

#Region "Funktionen"

  ''---------------------------------------------------
  ''Rechnermusterbasierte Eigenschaften

  <Browsable(True), _
         [ReadOnly](False), _
         XmlIgnore(), _
         CategoryAttribute("Global")> _
  Public Overrides ReadOnly Property missingBaseSoftwareName() As String
    Get
        ' Starts with the required-product text and clears it only when the host reports a
        ' matching product, so an empty result means nothing is missing.
        Dim softName As String = "AutoCAD Map 3D, Autodesk Civil 3D"
        Try
          'Nur sinnvoll anzeigen, wenn auch installiert
          Dim productRootKey As String = HostApplicationServices.Current.MachineRegistryProductRootKey
          ' The registry default of "" gives an empty string when the value is absent. Any
          ' exception, such as a missing root key, keeps the non-empty default text.
          Dim productName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & productRootKey, "ProductName", "").ToString
          ' ToUpper makes the substring test case-insensitive against the installed product name.
          If productName.ToUpper.Contains("MAP 3D") OrElse productName.ToUpper.Contains("CIVIL 3D") Then softName = ""
        Catch ex As Exception
        End Try
        Return softName
    End Get
  End Property

  Public Overrides ReadOnly Property TORTERIORegAppName() As String
    Get
        Return "CBox_Map3D_Basic"
    End Get
  End Property

  Public Overrides ReadOnly Property TORTERIORegAppID() As String
    Get
        Return "5924"
    End Get
  End Property

  ''' <summary>
  ''' Initialisierung eines Skript-Elements
  ''' </summary>
  ''' <param name="Path"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function initAssembly(ByVal Path As String) As Boolean

  Dim retValue As Boolean = False
  Try

    ' Nothing in the Try can fail, so initialization reports success unconditionally and Path is
    ' ignored.
    retValue = True

  Catch ex As Exception
    Debug.Print("")
  End Try

  Return retValue
End Function 'initAssembly

''' <summary>
''' Ausführen des Skript-Elementes
''' </summary>
''' <param name="AcadDoc">Aktuelles AutoCAD-Dokument, in dem die Funktion ausgeführt werden soll</param>
''' <returns></returns>
''' <remarks></remarks>
Public Overloads Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
  Dim RetBoolean As Boolean = False

  Dim acDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
  Dim acLayerId As ObjectId
  acLayerId = ObjectId.Null

  ' Activation is checked against the executing assembly before any drawing access. When it fails,
  ' only a localized message is queued and False is returned.
  If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then
    Try
      ' The lock is taken once and held for the whole run. It is released only in the Finally
      ' block below.
      acDocLock = AcadDoc.LockDocument 'hier kommen wir einmalig herein!

      'vorab - Checks und ggf. Tasks
      Dim toProcced As Boolean = True

      'vorhanden??
      If TORTERIOMapConn.MapTopoExists(Me.pTopologyName) Then
        ' With replacement enabled, the old topology is deleted without its geometry; the third
        ' argument is False. Its continued existence is then treated as a hard stop.
        If Me.pReplaceExisting Then
          'löschen
          TORTERIOMapConn.MapTopoDelete(Me.pTopologyName, False, False)
          If TORTERIOMapConn.MapTopoExists(Me.pTopologyName) Then
            TORTERIOMessaging.MessageAdd2("Topology can't be erased '" & Me.pTopologyName & "' / Topologie '" & Me.pTopologyName & "' kann nicht gelöscht werden, Topologiebildung abgebrochen", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            toProcced = False
          End If
        Else
          TORTERIOMessaging.MessageAdd2("Topology already exists '" & Me.pTopologyName & "' / Topologie '" & Me.pTopologyName & "' existiert bereits, Topologiebildung abgebrochen", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
          toProcced = False
        End If
      End If

      If toProcced Then
        'Selektionsset für Geometrie
        Dim ss1 As Autodesk.AutoCAD.EditorInput.SelectionSet = Nothing
        Dim objids1 As ObjectIdCollection = Nothing

        ' Type strings must match the converter entries exactly. An unknown type selects nothing
        ' here, which leads to the "no geometry" message further down. "*LINE*" matches any entity
        ' type name containing LINE.
        Select Case Me.pTopologyType
          Case "Polygon/Fläche", "Netz/Linienzug"
            ss1 = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "*LINE*,ARC,CIRCLE", Me.pLayerNamesGeometry, True, False, "")
          Case "Punkt"
            ss1 = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "INSERT,TEXT,POINT", Me.pLayerNamesGeometry, True, False, "")
        End Select
        ' objids1 stays Nothing when the selection is empty. MapTopoCreate is reached only when
        ' ss1 holds objects anyway.
        If Not ss1 Is Nothing Then
          If ss1.Count > 0 Then objids1 = TORTERIOAcTools.SelectionSet_to_ObjectIDCollection(ss1)
        End If

        'Selektionsset für Knoten
        Dim ss2 As Autodesk.AutoCAD.EditorInput.SelectionSet = Nothing
        Dim objids2 As ObjectIdCollection = Nothing
        ' Only the network type collects nodes. Polygon and point topologies leave objids2 as
        ' Nothing.
        Select Case Me.pTopologyType
          Case "Polygon/Fläche"
            'NIX
          Case "Netz/Linienzug"
            ' When block names are set, nodes are limited to block references of those names
            ' on the node layers. Otherwise point, text and block objects on those layers are
            ' taken. With both settings empty, no nodes are selected.
            If pBlockNamesNodes <> "" Then
              'Blöcke (direkt)
              objids2 = TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, Nothing, _
                                                            Me.pBlockNamesNodes, _
                                                            Me.pLayerNamesNodes, True, False, "")

            ElseIf pLayerNamesNodes <> "" Then
              'Punktartige Elemente
              ss2 = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, _
                                                            "INSERT,TEXT,POINT", _
                                                            Me.pLayerNamesNodes, True, False, "")
            End If

            If Not ss2 Is Nothing Then
              If ss2.Count > 0 Then objids2 = TORTERIOAcTools.SelectionSet_to_ObjectIDCollection(ss2)
            End If

          Case "Punkt"
            'keine Knoten notwendig
        End Select

        'Selektionsset für Label
        Dim ss3 As Autodesk.AutoCAD.EditorInput.SelectionSet = Nothing
        Dim objids3 As ObjectIdCollection = Nothing
        ' Labels need a layer filter in every case. Block names alone select nothing. With layers
        ' and no block names, point, text and block objects on those layers are taken; with both
        ' given, matching block references are taken. The labels are collected for every type but
        ' passed only to polygon and network creation.
        If pBlockNamesLabel = "" AndAlso pLayerNamesLabel <> "" Then
          'Punktartige Elemente (per Name)
          ss3 = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "INSERT,TEXT,POINT", Me.pLayerNamesLabel, True, False, "")
          If Not ss3 Is Nothing Then
            If ss3.Count > 0 Then objids3 = TORTERIOAcTools.SelectionSet_to_ObjectIDCollection(ss3)
          End If
        ElseIf pLayerNamesLabel <> "" Then
          'beliebige Elemente (per dynamischen Block Eigenschaften)
          objids3 = TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, Nothing, Me.pBlockNamesLabel, Me.pLayerNamesLabel, True, False, "")
        End If

        Dim acLayerIdNew As ObjectId = ObjectId.Null

        '--------------------------------------------------------------------------------------------------------------
        'Label Layer erstellen (für die Generierung von Punkten bei der Flächentopologie)
        Select Case Me.pTopologyType
          Case "Polygon/Fläche"
            'vorher Layer anlegen, falls nicht vorhanden
            If Me.pLayerNamesLabel.Trim.Length > 0 Then
              ' Commas become semicolons, so both separators are accepted. For "Lab*,LabA;LabB",
              ' Lab* is skipped as a wildcard, LabA is created or found, and the loop stops there,
              ' so LabB is never touched.
              Dim LabelLayerNames() As String = Me.pLayerNamesLabel.Replace(",", ";").Split(";"c)
              For Each labLayer As String In LabelLayerNames
                'Wildcards in Layernamen sind hier nicht zulässig
                If labLayer.Contains("*") OrElse labLayer.Contains("?") Then Continue For

                ' A failing createLayer for one name is swallowed so the next name can still be
                ' tried.
                Try
                  acLayerIdNew = TORTERIOAcTools.createLayer(Nothing, AcadDoc.Database, labLayer, 7S, -1, 0.0, "", True, False, 0S)
                  If acLayerIdNew.IsValid Then
                    Exit For
                  End If
                Catch ex As Exception
                End Try
              Next
            End If
        End Select
        ' The previous current layer is remembered only when a label layer was obtained. The
        ' Finally block uses acLayerId.IsValid to decide whether to switch back.
        If acLayerIdNew.IsValid Then
          acLayerId = AcadDoc.Database.Clayer
          AcadDoc.Database.Clayer = acLayerIdNew
        End If


        '--------------------------------------------------------------------------------------------------------------
        If Not ss1 Is Nothing AndAlso ss1.Count > 0 Then
            Select Case Me.pTopologyType
              Case "Polygon/Fläche"
                ' The return value of MapTopoCreate becomes the step result. When no geometry is
                ' found, the result stays False.
                RetBoolean = TORTERIOMapConn.MapTopoCreate(AcadDoc, objids1, Nothing, objids3, Me.pTopologyName, Me.pIgnoreIncompleteAreas, 0)
              Case "Netz/Linienzug"
                RetBoolean = TORTERIOMapConn.MapTopoCreate(AcadDoc, objids1, objids2, objids3, Me.pTopologyName, Me.pIgnoreIncompleteAreas, 1)
              Case "Punkt"
                RetBoolean = TORTERIOMapConn.MapTopoCreate(AcadDoc, Nothing, objids1, Nothing, Me.pTopologyName, Me.pIgnoreIncompleteAreas, 2)
            End Select

        Else
          TORTERIOMessaging.MessageAdd2("No geometry found to create a topology / Keine Geometrie für Topologiebildung vorhanden", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If

      End If

    Catch ex As Exception
      ' The exception object is attached to the message. The method still returns the current
      ' RetBoolean, normally False.
      TORTERIOMessaging.MessageAdd2("Unknown Error occured / Unbekannter Fehler aufgetreten", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
    Finally
      'wieder auf vorherigen Layer stellen
      If acLayerId.IsValid Then AcadDoc.Database.Clayer = acLayerId

      ' Disposing the DocumentLock unlocks the document. Setting the variable to Nothing guards
      ' against a second Dispose.
      If Not acDocLock Is Nothing Then
        acDocLock.Dispose() 'hier wird das Dokument wieder freigegeben
        acDocLock = Nothing
      End If
    End Try
  Else
    ' The language prefix chooses between the German and the English text, and both name the
    ' registration app and assembly.
    If Me.LanguageCodeShort.ToUpper.StartsWith("DE") Then
      TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
    Else
      TORTERIOMessaging.MessageAdd2("Module not activated (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
    End If

    RetBoolean = False
  End If

  Return RetBoolean
End Function 'executeFunction

#End Region

#Region "Parameter"

  ''' <summary>
  ''' Starts empty, and the setter rejects empty names, so an unset name reaches MapTopoExists and
  ''' MapTopoCreate as "".
  ''' </summary>
  Private pTopologyName As String = ""
<Browsable(True), _
 DisplayName("Topologiename"), _
 Description("Name der Topologie"), _
 CategoryAttribute("Funktion-Details")> _
Public Property TopologyName() As String
  Get
    Return Me.pTopologyName
  End Get
  Set(ByVal value As String)
    ' Invalid input only shows a message box and keeps the previous value; no exception reaches
    ' the property grid.
    If value.Trim.Length = 0 Then
      MsgBox("Topologiename darf nicht leer sein")
    ElseIf value.IndexOfAny({" "c, ","c, ";"c, ":"c, "["c, "]"c, "{"c, "}"c}) >= 0 Then
      MsgBox("Topologiename darf keine Sonderzeichen beinhalten")
    Else
      Me.pTopologyName = value.Trim
    End If
  End Set
  End Property

  ''' <summary>
  ''' Must be one of the three converter strings for the Select Case branches in executeFunction to
  ''' match.
  ''' </summary>
  Private pTopologyType As String = "Polygon/Fläche"
<Browsable(True), _
 DefaultValue("Polygon/Fläche"), _
 TypeConverter(GetType(TopologyTypeConverter)), _
 DisplayName("TopologieTyp"), _
 Description("Typ der Topologie (Polygon/Fläche, Netz/Linienzug, Punkt)"), _
 CategoryAttribute("Funktion-Details")> _
Public Property TopologyType() As String
  Get
    Return Me.pTopologyType
  End Get
  Set(ByVal value As String)
    ' Stored without validation; the converter's ConvertFrom is what maps grid input onto a known
    ' value.
    Me.pTopologyType = value
  End Set
  End Property
  Private pLayerNamesGeometry As String = "*"
  <Browsable(True), _
    DefaultValue("*"), _
    DisplayName("Geometrie: Layernamen"), _
    Description("Layernamen, deren Objekte als Geometrie für die Topologiebildung herangezogen werden sollen (Wildchar erlaubt, Mehrfachangaben durch ',' getrennt)"), _
    CategoryAttribute("Funktion-Details")> _
  Public Property LayerNamesGeometryStr() As String
      Get
          Return Me.pLayerNamesGeometry
      End Get
      Set(ByVal value As String)
          ' An empty geometry filter is refused, so selection always has at least one layer
          ' pattern. The default "*" takes all layers.
          If value.Trim.Length = 0 Then
              MsgBox("Angabe der Layernamen (Geometrie) darf nicht leer sein")
          Else
              Me.pLayerNamesGeometry = value.Trim
          End If
      End Set
  End Property

  Private pLayerNamesNodes As String = ""
  <Browsable(True), _
    DefaultValue(""), _
    DisplayName("Geometrie-Knoten: Layernamen"), _
    Description("Nur für Linientopologie: Layernamen, deren Objekte als Knoten für die Topologiebildung herangezogen werden sollen (Wildchar erlaubt, Mehrfachangaben durch ',' getrennt)" & vbCrLf & _
          "Bleibt dieser Wert leer, werden keine Knoten-Elemente selektiert"), _
    CategoryAttribute("Funktion-Details")> _
  Public Property LayerNamesNodesStr() As String
      Get
          Return Me.pLayerNamesNodes
      End Get
      Set(ByVal value As String)
          ' Empty is allowed here and means no node selection by layer.
          Me.pLayerNamesNodes = value.Trim
      End Set
  End Property

  Private pBlockNamesNodes As String = ""
  <Browsable(True), _
   DefaultValue(""), _
   DisplayName("Geometrie-Knoten: Blocknamen"), _
   Description("Nur für Linientopologie: Namen der Blöcke, die als Knoten für die Topologiebildung herangezogen werden sollen (Wildchar erlaubt, Mehrfachangaben durch ',' getrennt)" & vbCrLf & _
               "Bleibt diese Eingabe leer, werden alle punktartigen Elemente (Punkt, Text, Block) selektiert"), _
   CategoryAttribute("Funktion-Details")> _
  Public Property BlockNamesNodesStr() As String
    Get
        Return Me.pBlockNamesNodes
    End Get
    Set(ByVal value As String)
        ' A non-empty value takes precedence over plain node-layer selection in executeFunction.
        Me.pBlockNamesNodes = value.Trim
    End Set
  End Property

  Private pLayerNamesLabel As String = ""
<Browsable(True), _
 DefaultValue(""), _
 DisplayName("Label: Layernamen"), _
 Description("Nur für Flächentopologie: Layernamen, deren Objekte als Lables für die Topologiebildung herangezogen werden sollen (Wildchar erlaubt, Mehrfachangaben durch ',' getrennt)" & vbCrLf & _
 "Ist dieser Wert leer, bedeutet dies, dass keine bestehenden Labels selektiert werden, im Falle einer Flächentopologie werden dann Punktobjekte generiert"), _
 CategoryAttribute("Funktion-Details")> _
Public Property LayerNamesLabelStr() As String
  Get
    Return Me.pLayerNamesLabel
  End Get
  Set(ByVal value As String)
    ' Besides filtering label selection, this value supplies the layer that is created and made
    ' current for polygon topologies.
    Me.pLayerNamesLabel = value.Trim
  End Set
  End Property

  Private pBlockNamesLabel As String = ""
<Browsable(True), _
 DefaultValue(""), _
 DisplayName("Label: Blocknamen"), _
 Description("Nur für Flächentopologie: Namen der Blöcke, die als Lables für die Topologiebildung herangezogen werden sollen (Wildchar erlaubt (nur wenn nicht dynamische Blöcke!), Mehrfachangaben durch ',' getrennt)" & vbCrLf & _
 "Ist dieser Wert leer, werden alle punktartigen Elemente als Label herangezogen (Punkt, Text, Block)"), _
 CategoryAttribute("Funktion-Details")> _
Public Property BlockNamesLabelStr() As String
  Get
    Return Me.pBlockNamesLabel
  End Get
  Set(ByVal value As String)
    ' Switches label selection from point-like objects to block references of these names on the
    ' label layers.
    Me.pBlockNamesLabel = value.Trim
  End Set
End Property

Private pCreateLabels As Boolean = False

''' <summary>
''' Passed unchanged to MapTopoCreate for every topology type.
''' </summary>
Private pIgnoreIncompleteAreas As Boolean = True

#End Region

#Region "Subklassen"
  ''' <summary>
  ''' Offers a fixed drop-down of the three topology type strings in the property grid.
  ''' </summary>
  Friend Class TopologyTypeConverter
      Inherits StringConverter

      ''' <summary>
      ''' pID holds stored values and pArr holds displayed texts. Both are identical, so the
      ''' conversions return the same string.
      ''' </summary>
      Private pID As String() = {"Polygon/Fläche", "Netz/Linienzug", "Punkt"}
      Private pArr As String() = {"Polygon/Fläche", "Netz/Linienzug", "Punkt"}

      Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
          Return True
      End Function

      Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
          Return New StandardValuesCollection(pArr)
      End Function

      ''' <summary>
      ''' Unknown input falls back to the first entry, so typing "Linie" stores "Polygon/Fläche"
      ''' instead of an unusable type.
      ''' </summary>
      Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
          Dim back As String = pID(0)

          For i As Integer = pID.GetLowerBound(0) To pID.GetUpperBound(0)
              If pArr(i) = CStr(value) Then
                  back = pID(i)
                  Exit For
              End If
          Next
          Return back

      End Function

      Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
          Dim back As String = ""
          Dim found As Boolean = False

          For i As Integer = pID.GetLowerBound(0) To pID.GetUpperBound(0)
              If pID(i) = CStr(value) Then
                  back = pArr(i)
                  found = True
                  Exit For
              End If
          Next

    ' Values outside the list are converted by the base StringConverter instead of being replaced.
    If Not found Then back = CStr(MyBase.ConvertTo(context, culture, value, destinationType))

    Return back
  End Function
End Class
#End Region

''' <summary>
''' Read before creation; with the default True, an existing topology of the same name is deleted
''' instead of aborting.
''' </summary>
Private pReplaceExisting As Boolean = True

End Class  'AcScriptObjects_MapTopologyCreate
