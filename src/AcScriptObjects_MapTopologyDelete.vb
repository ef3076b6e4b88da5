' Removes a named AutoCAD Map topology as a configurable script step. executeFunction checks
' activation, then asks TORTERIOMapConn whether the topology exists. If it does, it deletes it,
' optionally together with its geometry, and checks existence again to confirm the deletion. A
' topology that does not exist counts as success, so the step can run repeatedly.
#Region "Imports"
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Reflection
Imports System.Xml.Serialization

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Gis.Map.Constants
Imports Autodesk.Gis.Map.MapApplicationServices
Imports Autodesk.Gis.Map.ObjectData

Imports TORTERIO.CBox.Forms
Imports TORTERIO.TORTERIOTools

#End Region

<Serializable()> _
Public Class AcScriptObjects_MapTopologyDelete
  Inherits CBoxBase

#Region "Eigenschaften"

  Public Overrides ReadOnly Property AcScriptItemName() As String
    Get
        Return "Map-Topologie löschen"
    End Get
  End Property

  Public Overrides ReadOnly Property AcScriptItemDescription() As String
    Get
        Return "Map-Topologie löschen, löscht bestehende Topologiedaten in der aktuellen Zeichnung"
    End Get
  End Property

  Public Overrides ReadOnly Property AcScriptItemGroupName() As String
    Get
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
        ' Stays non-empty unless the registry product name contains one of the accepted
        ' substrings. Any exception keeps the default.
        Dim softName As String = "AutoCAD Map 3D, Autodesk Civil 3D"
        Try
          'Nur sinnvoll anzeigen, wenn auch installiert
          Dim productRootKey As String = HostApplicationServices.Current.MachineRegistryProductRootKey
          Dim productName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & productRootKey, "ProductName", "").ToString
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

              ' Nothing here can throw, so initialization always reports True.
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

          ' Without activation, no topology call is made and the step returns False after a
          ' localized message.
          If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then

              Try
                  ' An absent topology skips deletion and goes straight to success.
                  If TORTERIOMapConn.MapTopoExists(Me.pTopologyName) Then
                      'löschen
                      TORTERIOMapConn.MapTopoDelete(Me.pTopologyName, False, Me.pTopoGeomDelete)
                      ' Success is judged by re-querying existence rather than by a return value
                      ' from MapTopoDelete.
                      If TORTERIOMapConn.MapTopoExists(Me.pTopologyName) Then
                          TORTERIOMessaging.MessageAdd2("Topolgy can't be erased '" & Me.pTopologyName & "' / Topologie '" & Me.pTopologyName & "' kann nicht gelöscht werden, Topologiebildung abgebrochen", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                          RetBoolean = False
                      Else
                          RetBoolean = True 'erfolgreich gelöscht
                      End If
                  Else
                      'ist nicht da
                      RetBoolean = True
                  End If

              Catch ex As Exception
                  ' The exception itself is not attached. RetBoolean remains False, so the step
                  ' reports failure.
                  TORTERIOMessaging.MessageAdd2("Topology can't be erased '" & Me.pTopologyName & "' / Topologie '" & Me.pTopologyName & "' konnte nicht gelöscht werden", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
              End Try
          Else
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
      ''' Defaults to "TopoNameTemp", so an unconfigured step targets that name.
      ''' </summary>
      Private pTopologyName As String = "TopoNameTemp"
      <Browsable(True), _
       DefaultValue("TopoNameTemp"), _
       DisplayName("Topologiename"), _
       Description("Name der Topologie"), _
       CategoryAttribute("Funktion-Details")> _
      Public Property TopologyName() As String
          Get
              Return Me.pTopologyName
          End Get
          Set(ByVal value As String)
              ' Empty names only trigger a message box and leave the previous name in place.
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
      ''' Defaults to False, so only topology data is removed and the drawing objects stay.
      ''' </summary>
      Private pTopoGeomDelete As Boolean = False
      <Browsable(True), _
       DefaultValue(False), _
       DisplayName("Geometrie löschen"), _
       Description("Wenn aktiviert, dann wird auch die Geometrie der Topologie gelöscht"), _
       CategoryAttribute("Funktion-Details")> _
      Public Property TopoGeomDelete() As Boolean
          Get
              Return Me.pTopoGeomDelete
          End Get
          Set(ByVal value As Boolean)
              Me.pTopoGeomDelete = value
          End Set
      End Property

#End Region

  End Class  'AcScriptObjects_MapTopologyDelete
