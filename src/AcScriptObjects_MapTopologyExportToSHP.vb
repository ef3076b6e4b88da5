' Provides a script item that writes a Map 3D topology from the current drawing to an ESRI
' shapefile. The item reports its own name, group, descriptions and whether the required base
' software is present. executeFunction runs the steps in order: activation check, topology
' existence check, output name resolution in evaluateFileName, removal of an existing dataset in
' deleteExistingSHP, then reading and saving the geometries. The fields pTopoName, pExportFileName
' and pReduceFieldNameTo10 hold the settings shared by these steps, and each step runs only while
' the previous one left rc True.
Imports TORTERIO.TORTERIOTools

<Serializable()>
Public Class AcScriptObjects_MapTopologyExportToSHP
	Inherits CBoxBase


	'#############################################################################################################################
	'## General part
	Public Sub New()
		' The defaults give an empty topology name, which fails the existence check until a name
		' is set. They also give a file pattern whose placeholders evaluateFileName replaces, and
		' ask for field names shortened to ten characters.
		Me.pTopoName = ""
		Me.pExportFileName = "<DWGNAME>_<TOPOLOGYNAME>.shp"
		Me.pReduceFieldNameTo10 = True
	End Sub

	Public Overrides ReadOnly Property AcScriptItemName As String
		Get
			Return "Map-Topologie exportieren zu SHP"
		End Get
	End Property

	Public Overrides ReadOnly Property AcScriptItemDescription As String
		Get
			Return "Map-Topologie exportieren zu SHP"
		End Get
	End Property

	Public Overrides ReadOnly Property AcScriptItemGroupName As String
		Get
			Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_GISDIV(LanguageCodeAsInt)
		End Get
	End Property

	Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides Function AcScriptItemDescriptionsLong() As String
		Dim AcScriptItemDescriptionLong As String = ""

		' Any language code starting with DE (for example "de-AT") gets the German text; every
		' other code falls back to English.
		If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
			AcScriptItemDescriptionLong =
			"Diese Funktion erstellt einen SHP-Datensatz basierend auf einer Map3D Topologie in der DWG."
		Else
			AcScriptItemDescriptionLong =
				"This function creates a SHP dataset based on a Map3D topology inside the dwg-file."
		End If
		Return AcScriptItemDescriptionLong
	End Function


	<ComponentModel.Browsable(True)>
	<ComponentModel.ReadOnly(False)>
	<Xml.Serialization.XmlIgnore()>
	<ComponentModel.Category("Global")>
	Public Overrides ReadOnly Property missingBaseSoftwareName As String
		Get
			Dim BaseSoftware As String = "AutoCAD Map 3D, Autodesk Civil 3D"

			' The product name is read from the machine registry key of the running host. If it
			' contains MAP 3D or CIVIL 3D, the result is empty. If the lookup throws, the
			' exception is swallowed and the list of required products is returned.
			Try
				Dim strMachineRegistryProductRootKey As String _
					= Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.MachineRegistryProductRootKey
				Dim _ProductName As String _
					= My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & strMachineRegistryProductRootKey,
					"ProductName",
					"").ToString

				If _ProductName.ToUpper.Contains("MAP 3D") = True _
					OrElse _ProductName.ToUpper.Contains("CIVIL 3D") = True Then
					BaseSoftware = ""
				End If
			Catch ex As Exception
			End Try
			Return BaseSoftware
		End Get
	End Property

	Public Overrides ReadOnly Property DateFunctionIntroduction As String
		Get
			Return "2021-10-23"
		End Get
	End Property

	Public Overrides ReadOnly Property DateFunctionLastUpdate As String
		Get
			Return "2021-10-23"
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
		' Nothing in the Try can throw, so this always returns True.
		Try
			rc = True
		Catch ex As Exception
			Debug.Print("")
		End Try
		Return rc
	End Function


	'#############################################################################################################################
	'## Attributes Values part
	Private pTopoName As String
	Private pExportFileName As String
	''' <summary>
	''' Set only in the constructor and passed to saveDatasetToSHP; no property in this class
	''' changes it.
	''' </summary>
	Private pReduceFieldNameTo10 As Boolean


	<ComponentModel.Browsable(True)>
	<ComponentModel.DefaultValue("")>
	<ComponentModel.DisplayNameAttribute("Topologiename")>
	<ComponentModel.Description("Name der zu exportierenden Topologie")>
	<ComponentModel.Category("Funktion-Details")>
	Public Property TopoName() As String
		Get
			Return pTopoName
		End Get
		Set(ByVal value As String)
			' A blank or whitespace-only value is rejected with a message box and the previous
			' name is kept. Otherwise the value is stored without surrounding spaces.
			If Not String.IsNullOrWhiteSpace(value) Then
				pTopoName = value.Trim
			Else
				MsgBox("Name der Topologie darf nicht leer sein")
			End If
		End Set
	End Property


	<ComponentModel.Browsable(True)>
	<ComponentModel.DefaultValue("<DWGNAME>_<TOPOLOGYNAME>.shp")>
	<ComponentModel.DisplayNameAttribute("Export-DateiName")>
	<ComponentModel.Description(
		"Name der zu erstellenden Datei." & ControlChars.CrLf &
		"VORSICHT: bestehende Daten werden überschrieben" & ControlChars.CrLf &
		"Die Extension der Dateiangabe muss .SHP sein!" & ControlChars.CrLf &
		"Dateiname kann aus Name der DWG und Name der Topologie zusamengesetzt werden, z.B. '<DWGNAME>_<TOPOLOGYNAME>.shp'."
	)>
	<ComponentModel.Category("Funktion-Details")>
	<ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_SHP_OPEN),
		GetType(System.Drawing.Design.UITypeEditor))>
	Public Property ExportFileName() As String
		Get
			Return pExportFileName
		End Get
		Set(ByVal value As String)
			' As with TopoName, an empty value keeps the old pattern, so the field never becomes
			' blank through this setter.
			If Not String.IsNullOrWhiteSpace(value) Then
				pExportFileName = value.Trim
			Else
				MsgBox("Export-DateiName darf nicht leer sein")
			End If
		End Set
	End Property


	'#############################################################################################################################
	'## Function part
	Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
		Dim rc As Boolean = False

		' If the module is not activated, nothing is read or written, and a message in the user's
		' language is logged before returning False.
		If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly) = True Then
			Dim _AcTransaction As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

			Try

				'Init Chk for TopoName
				If TORTERIO.TORTERIOMapConn.MapTopoExists(pTopoName) = True Then
					rc = True
				Else
					If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
						TORTERIOMessaging.MessageAdd2("Topologie existiert nicht '" & pTopoName & "'.",
							Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
					Else
						TORTERIOMessaging.MessageAdd2("Topology does not exist '" & pTopoName & "'.",
							Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
					End If
					rc = False
				End If

				'Init evaluate Filename and delete existing shp
				Dim ExportFileName As String = pExportFileName
				' The name must be resolved before deletion so that deleteExistingSHP works on the
				' real target path and not on the raw pattern.
				If rc = True Then
					'Filename mit DWGName evtl. ersetzt & Evaluate existing dataset
					ExportFileName = evaluateFileName(AcadDoc.Database)
				End If
				If rc = True Then
					'Delete Existing shp
					rc = deleteExistingSHP(ExportFileName)
				End If

				If rc = True Then
					'start transaction
					_AcTransaction = AcadDoc.TransactionManager.StartTransaction

					' getMapTopologyGeometry fills both collections. Geometry i is later paired
					' with attribute row i by index.
					Dim TempDT As New DataTable
					Dim TempGeoms As New List(Of TORTERIOGisGeom.GisGeomBase)

					rc = TORTERIO.TORTERIOMapConn.getMapTopologyGeometry(_AcTransaction, pTopoName, TempGeoms, TempDT)

					If rc = True Then
						' An empty topology leaves rc True and writes no file, even though any
						' earlier dataset was already deleted.
						If Not TempGeoms Is Nothing AndAlso TempGeoms.Count > 0 Then
							' Polygon is the fallback when the first geometry is none of the three
							' known types. Only the first item decides the type for the whole
							' dataset.
							Dim ExportGisDataSet As New TORTERIOGisDataset("", TORTERIOGisDataset.GisType.Polygon, TORTERIOGisDataset.GisSubType.None)
							Dim GeomType As Type = TempGeoms.Item(0).GetType
							If GeomType.Equals(GetType(TORTERIOGisGeom.GisPoint)) Then
								ExportGisDataSet = New TORTERIOGisDataset("", TORTERIOGisDataset.GisType.Point, TORTERIOGisDataset.GisSubType.None)
							ElseIf GeomType.Equals(GetType(TORTERIOGisGeom.GisPolyline)) Then
								ExportGisDataSet = New TORTERIOGisDataset("", TORTERIOGisDataset.GisType.Line, TORTERIOGisDataset.GisSubType.None)
							ElseIf GeomType.Equals(GetType(TORTERIOGisGeom.GisPolygon)) Then
								ExportGisDataSet = New TORTERIOGisDataset("", TORTERIOGisDataset.GisType.Polygon, TORTERIOGisDataset.GisSubType.None)
							End If

							For i As Integer = 0 To TempGeoms.Count - 1
								' Records are added in list order. Each geometry takes the
								' DataTable row at the same index as its attributes.
								ExportGisDataSet.addRecord(TempGeoms.Item(i), TempDT.Rows(i))
							Next

							'save to file
							'addfields
							If ExportGisDataSet.saveDatasetToSHP(ExportFileName,
									True, True, True, pReduceFieldNameTo10, "") Then
								'ok
							Else
								'error
								rc = False
							End If
						End If
					End If
				End If
			Catch ex As Exception
				TORTERIOMessaging.MessageAdd2("Unkown Error occured / Unbekannter Fehler aufgetreten", ex,
					TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
				rc = False
			Finally

				'##Free Objects
				If Not _AcTransaction Is Nothing Then
					_AcTransaction.Dispose()
					_AcTransaction = Nothing
				End If
			End Try
		Else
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

		Return rc
	End Function


	Private Function evaluateFileName( _
		ByRef AcadDocDB As Autodesk.AutoCAD.DatabaseServices.Database) As String
		' The whole pattern is upper-cased before substitution, so the drawing path is also
		' upper-case. The topology name is inserted afterwards and keeps its case. Example:
		' pattern "<DWGNAME>_<TOPOLOGYNAME>.shp", drawing "C:\Plans\Site.dwg", topology "Parcels"
		' gives "C:\PLANS\SITE_Parcels.SHP".
		Dim ExportFileName As String = pExportFileName.ToUpper

		If ExportFileName.Contains("<DWGNAME>") = True Then
			Dim AcDwgFN As String = AcadDocDB.Filename
			' The last four characters (".dwg") are dropped so the full drawing path without
			' extension becomes the prefix, placing the shapefile next to the drawing.
			AcDwgFN = Left(AcDwgFN, AcDwgFN.Length - 4)
			ExportFileName = ExportFileName.Replace("<DWGNAME>", AcDwgFN)
		End If

		If ExportFileName.Contains("<TOPOLOGYNAME>") = True Then
			ExportFileName = ExportFileName.Replace("<TOPOLOGYNAME>", pTopoName)
		End If

		' A result ending in .DWG loses those four characters and is returned without any
		' extension.
		If ExportFileName.ToUpper.EndsWith(".DWG") = True Then
			ExportFileName = ExportFileName.Substring(0, ExportFileName.Length - 4)
		End If

		Return ExportFileName
	End Function

	Private Shared Function deleteExistingSHP(ByVal FileName As String) As Boolean
		Dim rc As Boolean = True

		'Init Delete Shape-files
		If My.Computer.FileSystem.FileExists(FileName) = True Then
			' The last four characters are treated as the extension. For "C:\OUT\A.SHP" the base
			' is "C:\OUT\A", and each companion file is built from it, such as .dbf, .shx, .prj
			' and index files.
			Dim _FileName As String = Left(FileName, FileName.Length - 4)
			Try
				'Delete existing file
				If My.Computer.FileSystem.FileExists(_FileName & ".shp") = True Then _
					My.Computer.FileSystem.DeleteFile(_FileName & ".shp")
				If My.Computer.FileSystem.FileExists(_FileName & ".dbf") = True Then _
					My.Computer.FileSystem.DeleteFile(_FileName & ".dbf")
				If My.Computer.FileSystem.FileExists(_FileName & ".shx") = True Then _
					My.Computer.FileSystem.DeleteFile(_FileName & ".shx")
				If My.Computer.FileSystem.FileExists(_FileName & ".sbx") = True Then _
					My.Computer.FileSystem.DeleteFile(_FileName & ".sbx")
				If My.Computer.FileSystem.FileExists(_FileName & ".idx") = True Then _
					My.Computer.FileSystem.DeleteFile(_FileName & ".idx")
				If My.Computer.FileSystem.FileExists(_FileName & ".prj") = True Then _
					My.Computer.FileSystem.DeleteFile(_FileName & ".prj")
				If My.Computer.FileSystem.FileExists(_FileName & ".cpg") = True Then _
					My.Computer.FileSystem.DeleteFile(_FileName & ".cpg")
				If My.Computer.FileSystem.FileExists(_FileName & ".xml") = True Then _
					My.Computer.FileSystem.DeleteFile(_FileName & ".xml")
				If My.Computer.FileSystem.FileExists(_FileName & ".shp.xml") = True Then _
					My.Computer.FileSystem.DeleteFile(_FileName & ".shp.xml")
				If My.Computer.FileSystem.FileExists(_FileName & ".qix") = True Then _
					My.Computer.FileSystem.DeleteFile(_FileName & ".qix")
				If My.Computer.FileSystem.FileExists(_FileName & ".aih") = True Then _
					My.Computer.FileSystem.DeleteFile(_FileName & ".aih")
				If My.Computer.FileSystem.FileExists(_FileName & ".ain") = True Then _
					My.Computer.FileSystem.DeleteFile(_FileName & ".ain")

			Catch ex As Exception
				' The first failed deletion stops the rest, logs the base name and returns False,
				' so executeFunction does not write over a partly removed dataset.
				TORTERIOMessaging.MessageAdd2("Could not delete SHP-dataset'" & _FileName & "'.", ex,
					TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
				rc = False
			End Try
		End If

		Return rc
	End Function


End Class
