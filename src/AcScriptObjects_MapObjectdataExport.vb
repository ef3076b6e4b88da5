Imports TORTERIO.TORTERIOTools

''' <summary>
''' Exports the object-data tables given by name or wildcard to one XML file each, with a separate
''' schema file.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_MapObjectdataExport
	Inherits CBoxBase

	'#############################################################################################################################
	'## General part
	Public Sub New()
		' The constructor sets the fields directly, which bypasses the non-blank check in the
		' ODTableNames setter, so a new instance starts with an empty table list. executeFunction
		' handles that case with its own message.
		Me.pODTableNames = ""
		' This is the default naming pattern, and executeFunction fills in its placeholders
		' separately for each exported table.
		Me.pFileName = "<DWGNAME>_<ODTABLENAME>.xml"
	End Sub

	Public Overrides ReadOnly Property AcScriptItemName As String
		Get
			Return "Map-Objektdaten Tabelle exportieren (XML)"
		End Get
	End Property

	Public Overrides ReadOnly Property AcScriptItemDescription As String
		Get
			Return "Map-Objektdaten Tabelle exportieren in externe Datei (XML)"
		End Get
	End Property

	Public Overrides ReadOnly Property AcScriptItemGroupName As String
		Get
			' The group name is looked up by the current language code, so the item's group label
			' follows the UI language.
			Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_GISDIV(LanguageCodeAsInt)
		End Get
	End Property

	Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
		Get
			Return True
		End Get
	End Property


	<ComponentModel.Browsable(True)>
	<ComponentModel.ReadOnly(False)>
	<Xml.Serialization.XmlIgnore()>
	<ComponentModel.Category("Global")>
	Public Overrides ReadOnly Property missingBaseSoftwareName As String
		Get
			' These names are returned whenever the running host cannot be confirmed as one of
			' them, including when any registry or host call below throws.
			Dim BaseSoftware As String = "AutoCAD Map 3D, Autodesk Civil 3D"

			Try
				Dim strMachineRegistryProductRootKey As String _
					= Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.MachineRegistryProductRootKey
				' The value is read from the registry key the host reports as its product root. If
				' the value is missing, the empty default applies. If the key itself is missing,
				' GetValue returns Nothing, ToString throws, and the Catch keeps the default
				' names.
				Dim _ProductName As String _
					= My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & strMachineRegistryProductRootKey,
					"ProductName",
					"").ToString

				' The comparison is a case-insensitive substring match. An empty string signals
				' that no base software is missing.
				If _ProductName.ToUpper.Contains("MAP 3D") = True _
					OrElse _ProductName.ToUpper.Contains("CIVIL 3D") = True Then
					BaseSoftware = ""
				End If
			Catch ex As Exception
			End Try
			Return BaseSoftware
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
		Dim rc As Boolean = False
		Try
			' The method returns True whatever Path holds.
			rc = True
		Catch ex As Exception
			Debug.Print("")
		End Try
		Return rc
	End Function


	'#############################################################################################################################
	'## Attributes Values part
	Private pODTableNames As String
	Private pFileName As String

	''' <summary>
	''' Entries may be separated by commas or semicolons. Entries containing ? or * are matched as
	''' Visual Basic Like patterns against the drawing's table names.
	''' </summary>
	<ComponentModel.Browsable(True)>
	<ComponentModel.DefaultValue("")>
	<ComponentModel.DisplayNameAttribute("Objektdatentabelle-Name(n)")>
	<ComponentModel.Description("Name(n) der zu exportierenden Objektdatentabelle (Mehrfachangaben durch Beistriche getrennt, WildChar erlaubt)")>
	<ComponentModel.Category("Funktion-Details")>
	Public Property ODTableNames() As String
		Get
			Return pODTableNames
		End Get
		Set(ByVal value As String)
			' Blank input only shows a message and keeps the previous value; accepted values are
			' stored trimmed.
			If value.Trim.Length > 0 Then
				pODTableNames = value.Trim()
			Else
				MsgBox("Name der Objektdatentabelle darf nicht leer sein")
			End If
		End Set
	End Property

	''' <summary>
	''' Only names ending in .XML are exported by executeFunction. Any other extension produces a
	''' message at run time instead of files.
	''' </summary>
	<ComponentModel.Browsable(True)>
	<ComponentModel.DefaultValue("<DWGNAME>_<ODTABLENAME>.xml")>
	<ComponentModel.DisplayNameAttribute("ExportDateiName")>
	<ComponentModel.Description("Name der zu erstellenden Datei." & ControlChars.CrLf &
		"VORSICHT: bestehende Daten werden überschrieben" & ControlChars.CrLf &
		"Die Extension der Dateiangabe muss .XML oder .MDB sein!" & ControlChars.CrLf &
		"Im Falle XML sinnvoll: Soll die Datei aus DWG-Name und Objektdatentabellenname zusammengesetzt werden, kann in spitzen Klammern der Ersatzname angegeben werden, dieser Teil wird dann durch DWGName bzw. Objektdaten-Tabellenname ersetzt: '<DWGNAME>' bzw. '<ODTABLENAME>')")>
	<ComponentModel.Category("Funktion-Details")>
	Public Property ExportFileName() As String
		Get
			Return pFileName
		End Get
		Set(ByVal value As String)
			If value.Trim.Length > 0 Then
				pFileName = value.Trim()
			Else
				MsgBox("Dateiname darf nicht leer sein")
			End If
		End Set
	End Property


	'#############################################################################################################################
	'## Function part
	Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
		Dim rc As Boolean = False
		' Without activation, nothing is read and the method returns False after a message in
		' German or English.
		If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly) = True Then

			Dim _AcDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
			Dim _AcTransaction As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

			' An empty table list ends here with a message, before any transaction is started.
			If pODTableNames.Trim.Length > 0 Then

				Try
					Dim OutputCount As Integer = 0

					'get Document/Editor
					_AcDoc = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
					' The document comes from AcadDocument_Current, not from the AcadDoc argument.
					_AcTransaction = _AcDoc.TransactionManager.StartTransaction
					' Object-data records are later collected from the entities of this
					' model-space record. It is opened only for reading inside the transaction.
					Dim _AcBTRec As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord _
						= TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(_AcTransaction, _AcDoc.Database,
							Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)

					' Requested names are resolved only against the tables defined in the drawing,
					' so unknown names are dropped silently.
					Dim AvailableODTables As ArrayList = TORTERIO.TORTERIOMapConn.getMapODTableNames()


					'prepare requestet ODTables
					Dim TempODTables() As String = pODTableNames.Replace(",", ";").Split(";"c)
					Dim ExportODTablesCol As New Collection
					For Each TempODTable As String In TempODTables
						If TempODTable.Trim.Length > 0 Then
							If TempODTable.Contains("?") = True OrElse TempODTable.Contains("*") = True Then
								For Each AvailableTable As String In AvailableODTables
									' Both sides are upper-cased, so "road*" matches "Roads". Like
									' also treats # and [ ] as pattern characters, but this branch
									' is taken only when ? or * is present.
									If AvailableTable.ToUpper Like TempODTable.Trim.ToUpper Then
										' The collection is keyed by the upper-cased name, so a
										' table matched by several entries is exported once, under
										' its original spelling.
										If ExportODTablesCol.Contains(AvailableTable.ToUpper) = False Then _
											ExportODTablesCol.Add(AvailableTable, AvailableTable.ToUpper)
									End If
								Next
							Else
								For Each AvailableTable As String In AvailableODTables
									' Plain entries need an exact, case-insensitive match after
									' trimming.
									If AvailableTable.ToUpper = TempODTable.Trim.ToUpper Then
										If ExportODTablesCol.Contains(AvailableTable.ToUpper) = False Then _
											ExportODTablesCol.Add(AvailableTable, AvailableTable.ToUpper)
									End If
								Next
							End If
						End If
					Next

					'get and export ODTAbles
					If ExportODTablesCol.Count > 0 Then
						'get temp there Object-data
						Dim _ODDataSet As System.Data.DataSet _
							= TORTERIO.TORTERIOMapConn.getMapODRecords_asDataSet(_AcBTRec, _AcTransaction, Nothing)

						'export result
						If pFileName.ToUpper.EndsWith(".XML") = True Then
							'export
							For Each tempODTableName As String In ExportODTablesCol
								' A requested table that is defined in the drawing but has no
								' DataTable here goes to the Else branch.
								If Not _ODDataSet Is Nothing _
									AndAlso _ODDataSet.Tables.Count > 0 _
									AndAlso _ODDataSet.Tables.Contains(tempODTableName) = True Then
									TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(
										"Tabelle '" & tempODTableName & "' wird exportiert",
										True, True, True)

									' OutputCount counts written tables; zero leads to the summary
									' message after the loop.
									OutputCount += 1

									Dim tempDT As DataTable = _ODDataSet.Tables(tempODTableName)
									'EvaluateFilename
									Dim tempFileName As String = pFileName.ToUpper
									If tempFileName.Contains("<DWGNAME>") = True Then _
										tempFileName = tempFileName.Replace("<DWGNAME>", _AcDoc.Database.Filename)
									If tempFileName.Contains("<ODTABLENAME>") = True Then _
										tempFileName = tempFileName.Replace("<ODTABLENAME>", tempODTableName)
									' The name ends in .XML (checked above): cut here, given again on writing.
									tempFileName = tempFileName.Substring(0, tempFileName.Length - 4)
									' The .DWG suffix is removed only when it ends the name. For
									' example, the pattern "<DWGNAME>.xml" becomes
									' "C:\Plans\Site".
									If tempFileName.ToUpper.EndsWith(".DWG") = True Then _
										tempFileName = tempFileName.Substring(0, tempFileName.Length - 4)

									' Existing output is deleted before writing. If a delete or
									' write fails, for example on a locked file, the exception
									' reaches the Catch and the remaining tables are not exported.
									If My.Computer.FileSystem.FileExists(tempFileName & ".xml") = True Then _
										My.Computer.FileSystem.DeleteFile(tempFileName & ".xml")
									If My.Computer.FileSystem.FileExists(tempFileName & "_Schema.xml") = True Then _
										My.Computer.FileSystem.DeleteFile(tempFileName & "_Schema.xml")

									' Data and schema go to separate files. The schema file reuses
									' the base name with a _Schema suffix.
									tempDT.WriteXml(tempFileName & ".xml")
									tempDT.WriteXmlSchema(tempFileName & "_Schema.xml")
									' rc becomes True after the first table is written. The Catch
									' can still reset it to False.
									rc = True
								Else
									'track first, if export fails in future
									If tempODTableName.StartsWith("TPMDESC_") = True Then
										' Tables with these prefixes are skipped without any
										' message.
										Continue For
									ElseIf tempODTableName.StartsWith("TPMID_") = True Then
										Continue For
									ElseIf tempODTableName.StartsWith("TPMNODE_") = True Then
										Continue For
									End If
									TORTERIOMessaging.MessageAdd2(
										"No ObjectData found '" & tempODTableName & "' / " &
											"Keine Objektdaten '" & tempODTableName & "' gefunden",
										Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
								End If
							Next
						Else
							' Only .XML reaches the export loop. Every other extension, .MDB
							' included, ends here with no files written.
							TORTERIOMessaging.MessageAdd2(
								"No valid exporttype, has to be XML or MDB." & ControlChars.CrLf &
								"Keinen gültigen Ausgabetyp angegeben, die Ausgabe muss entweder XML oder MDB sein, " &
									"daher der 'ExportDateiName' mit .mdb oder mit .xml enden",
								Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
						End If

						' The collected tables are removed once every requested table has been
						' handled.
						If _ODDataSet.Tables.Count > 0 Then _ODDataSet.Tables.Clear()
					End If

					' This message also appears when no requested name matched any table.
					If OutputCount = 0 Then
						TORTERIOMessaging.MessageAdd2(
							"No ObjectData exported (according to filter) / " &
								"Kein Objektdaten exportiert (keine Objekte mit Objektdaten entsprechend des Filters '" &
								pODTableNames & "' gefunden",
							Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
					End If
				Catch ex As Exception
					' The error is reported together with the exception, and False is returned
					' even if some files were already written.
					TORTERIOMessaging.MessageAdd2("Unkown Error occured / Unbekannter Fehler aufgetreten",
						ex, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
					rc = False
				Finally
					'##Free Objects
					If Not _AcTransaction Is Nothing Then
						' The transaction is disposed without a commit. This aborts it, which
						' loses nothing because model space was opened only for reading.
						_AcTransaction.Dispose()
						_AcTransaction = Nothing
					End If
				End Try
			Else
				TORTERIOMessaging.MessageAdd2(
					"No ObjectData-Tablename defined / " &
						"Kein Objektdaten-Tabellenname angegeben",
					Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
				rc = False
			End If
		Else
			' German text is chosen when the short language code starts with "DE". Every other
			' code gets English.
			If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
				TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" &
					Me.TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").",
					Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
			Else
				TORTERIOMessaging.MessageAdd2("Module not activated (" &
					Me.TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").",
					Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
			End If
			rc = False
		End If

		' True means at least one table was written without an exception. Any other outcome
		' returns False.
		Return rc
	End Function

End Class
