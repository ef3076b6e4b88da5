' Copies Map object data from a source table to a destination table in the current drawing, as a
' configurable script item. The source name, destination name and replace flag are set through the
' three browsable properties and stored in private fields, which executeFunction reads.
' executeFunction checks module activation and that both names are present, then locks the
' document. It looks up which tables already exist and copies first the table structure, then the
' content. Outcomes come back as a Boolean, and problems are reported through TORTERIOMessaging.
#Region "Imports"

Imports System.ComponentModel
Imports System.Xml.Serialization

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.CBoxToolsCAD.CBoxConstants
Imports TORTERIO.TORTERIOMapConn

#End Region


<Serializable>
Public Class AcScriptObjects_MapObjectdataCopy
  Inherits CBoxBase

#Region "Declarations"

  ''' <summary>
  ''' Both names start empty, so executeFunction refuses to run until both setters have been given
  ''' non-blank values.
  ''' </summary>
  Dim pSourceODTableName As String = ""
  Dim pDestODTableName As String = ""
  ''' <summary>
  ''' When False and the destination table already exists, executeFunction copies nothing but still
  ''' reports success.
  ''' </summary>
  Dim pDestODTableReplace As Boolean = False

#End Region


  Public Overrides ReadOnly Property AcScriptItemName() As String
    Get
      Return "Map-Objektdaten kopieren"
    End Get
  End Property

  Public Overrides ReadOnly Property AcScriptItemDescription() As String
    Get
      Return "Map-Objektdaten kopieren (damit Backup der Objektdaten an den Objekten existiert)"
    End Get
  End Property

  Public Overrides ReadOnly Property AcScriptItemGroupName() As String
    Get
      Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_GISDIV(LanguageCodeAsInt)
    End Get
  End Property

  Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
    Get
      Return True
    End Get
  End Property

  <Browsable(True)> _
  <[ReadOnly](False)> _
  <XmlIgnore()> _
  <Category("Global")> _
  Public Overrides ReadOnly Property missingBaseSoftwareName As String
    Get
      ' The default assumes the required host is missing; it is cleared only when the registry
      ' product name matches.
      Dim strMissingSoft As String = "AutoCAD Map 3D, Autodesk Civil 3D"
      Try
        ' Any failure reading the registry key or value is swallowed, leaving the default list as
        ' the result.
        Dim strKey As String = HostApplicationServices.Current.MachineRegistryProductRootKey
        Dim strProduct As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & strKey, "ProductName", "").ToString
        ' The comparison is case-insensitive because the product name is upper-cased first, so a
        ' name containing "Civil 3D" matches "CIVIL 3D".
        If strProduct.ToUpper.Contains("MAP 3D") = True OrElse strProduct.ToUpper.Contains("CIVIL 3D") Then
          strMissingSoft = ""
        End If
      Catch ex As Exception
      End Try
      Return strMissingSoft
    End Get
  End Property

  Public Overrides ReadOnly Property TORTERIORegAppName As String
    Get
      Return "CBox_Map3D_Basic"
    End Get
  End Property

  Public Overrides ReadOnly Property TORTERIORegAppID As String
    Get
      Return "5924"
    End Get
  End Property

  Public Overrides Function initAssembly(ByVal Path As String) As Boolean

    Dim RetVal As Boolean = False

    Try


      RetVal = True
    Catch ex As Exception
      Debug.Print("")
    End Try

    Return RetVal

  End Function

  Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean

    Dim RetVal As Boolean = False

    ' Without activation nothing is touched and the method returns False after a localized
    ' message.
    If IsActivated(System.Reflection.Assembly.GetExecutingAssembly()) = True Then

      Dim doc As Document = Nothing
      Dim docLock As DocumentLock = Nothing

      Dim blnSourceODTableExists As Boolean = False
      Dim blnDestODTableExists As Boolean = False

      ' Names are trimmed before the check, so a name of only spaces counts as missing.
      If pSourceODTableName.Trim.Length > 0 AndAlso _
          pDestODTableName.Trim.Length > 0 Then

        Try

          doc = AcadDocument_Current
          ' The lock is held across both lookup and copy and is released in Finally, even when an
          ' exception occurs.
          docLock = doc.LockDocument

          ' Table names are compared upper-cased, so "Parcels" and "PARCELS" are treated as the
          ' same table; the loop stops once both tables are found.
          Dim strODTables As ArrayList = TORTERIO.TORTERIOMapConn.getMapODTableNames
          For Each strODTable As String In strODTables
            If strODTable.ToUpper = pSourceODTableName.ToUpper Then blnSourceODTableExists = True
            If strODTable.ToUpper = pDestODTableName.ToUpper Then blnDestODTableExists = True
            If blnSourceODTableExists = True AndAlso blnDestODTableExists = True Then Exit For
          Next

          ' Example: if the destination exists and replace is False, the method skips copying and
          ' returns True; if the destination is absent, or replace is True, the structure is
          ' copied (replacing when the flag is set).
          If blnDestODTableExists = False Or pDestODTableReplace = True Then

            If TORTERIO.TORTERIOMapConn.copyTableStructure(pSourceODTableName, pDestODTableName, pDestODTableReplace) = True Then

              ' Content is copied only after the structure copy succeeds; a False from either call
              ' leaves RetVal False without a message.
              If TORTERIO.TORTERIOMapConn.copyTableContent(doc.Database, pSourceODTableName, pDestODTableName) = True Then
                RetVal = True
              End If
            End If
          Else
            RetVal = True
          End If

        Catch ex As Exception
          TORTERIOMessaging.MessageAdd2("Unknown Error occured / Unbekannter Fehler aufgetreten", ex)
          RetVal = False
        Finally
          If Not docLock Is Nothing Then
            docLock.Dispose()
            docLock = Nothing
          End If
        End Try

      Else
        TORTERIOMessaging.MessageAdd2("No ObjectDataTable defined / Kein Objektdaten-Tabellenname angegeben", Nothing)
        RetVal = False
      End If
    Else
      ' The message language follows the two-letter language code; anything not starting with "DE"
      ' gets English.
      If LanguageCodeShort.ToUpper.StartsWith("DE") Then
        TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
      Else
        TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
      End If
      RetVal = False
    End If

    Return RetVal

  End Function

#Region "Properties"

  <Browsable(True)> _
  <DefaultValue("")> _
  <DisplayName("Quell-Objektdatentabelle Name")> _
  <Description("Name der zu kopierenden Objektdatentabelle")> _
  <Category("Funktion-Details")> _
  Public Property SourceODTableName() As String
    Get
      Return pSourceODTableName
    End Get
    Set(ByVal value As String)
      ' Blank input only shows a message box and keeps the previous value, so the field can never
      ' be set back to empty here.
      If value.Trim.Length > 0 Then
        pSourceODTableName = value.Trim
      Else
        MsgBox("'Quell-Objektdatentabelle Name' darf nicht leer sein")
      End If
    End Set
  End Property

  <Browsable(True)> _
  <DefaultValue("")> _
  <DisplayName("Ziel-Objektdatentabelle Name")> _
  <Description("Tabellenname der Kopie (darf nicht mit 'TPM' beginnen, 'TPM' ist Map-intern reserviert)")> _
  <Category("Funktion-Details")> _
  Public Property DestODTableName() As String
    Get
      Return pDestODTableName
    End Get
    Set(ByVal value As String)
      If value.Trim.Length > 0 Then
        ' The stored name is trimmed, which is the form executeFunction compares against the
        ' existing tables.
        pDestODTableName = value.Trim
      Else
        MsgBox("'Ziel-Objektdatentabelle Name' darf nicht leer sein")
      End If
    End Set
  End Property

  <Browsable(True)> _
  <DefaultValue(False)> _
  <DisplayName("Ziel-Objektdatentabelle ersetzen")> _
  <Description("Wenn eine Tabelle mit dem Ziel-Namen schon besteht, ob diese dann ersetzt werden soll; wenn die Tabelle schon existiert und hier 'false' eingestellt wird, dann wird keine Aktion durchgeführt")> _
  <Category("Funktion-Details")> _
  Public Property DestODTableReplace() As Boolean
    Get
      Return pDestODTableReplace
    End Get
    Set(ByVal value As Boolean)
      pDestODTableReplace = value
    End Set
  End Property

#End Region


End Class
