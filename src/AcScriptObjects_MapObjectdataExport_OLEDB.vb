' Exports object data tables from the active drawing's model space into a database reached over
' OLE DB. executeFunction checks activation, expands the table-name filter against the drawing's
' object data tables, and loads the matching records into a DataSet. It then creates or empties
' one target table per DataTable and inserts each row with a parameterised INSERT. All helpers
' share one OleDbConnection that is opened on demand; most of them close it again, but quoteName
' leaves it open. The row inserts rely on that to keep the connection open between statements.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOMapConn

''' <summary>
''' Marked Serializable so the instance fields, including the two export settings, take part in
''' runtime serialization.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_MapObjectdataExport_OLEDB
    Inherits CBoxBase

    ''' <summary>
    ''' An explicit public parameterless constructor, which XmlSerializer needs in order to create
    ''' instances.
    ''' </summary>
    Public Sub New()

    End Sub
    'Name and Descriptions of Function (displayed in ComboBox)
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Map-Objektdaten Tabelle exportieren (OLEDB)"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return "Map-Objektdaten Tabelle exportieren über OLEDB (z.B. SQL-Server)"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group label is picked by the base class's numeric language code.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_GISDIV(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    'Minimum required base software name (displayed if not available)
    <Category("Global"), [ReadOnly](False), XmlIgnore(), Browsable(True)>
    Public Overrides ReadOnly Property missingBaseSoftwareName As String
        Get
            ' A non-empty result means the required host product was not detected; it is cleared
            ' to "" only when detection succeeds.
            Dim xBaseSoftware As String = "AutoCAD Map 3D, Autodesk Civil 3D"
            Try
                ' Reads the host's product name from the machine registry key of the running
                ' AutoCAD; a missing value becomes "" through the default argument.
                Dim acVersion As String = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.MachineRegistryProductRootKey
                Dim APPName As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & acVersion, "ProductName", "").ToString
                ' Matching is case-insensitive through ToUpper. Any exception is swallowed, which
                ' keeps the non-empty name and so reports the requirement as unmet.
                If APPName.ToUpper.Contains("MAP 3D") OrElse
                    APPName.ToUpper.Contains("CIVIL 3D") Then
                    xBaseSoftware = ""
                End If
            Catch ex As Exception
            End Try
            Return xBaseSoftware
        End Get
    End Property

    'Application Name and AppID to check for activation. If executeFunction is overwritten, IsActivated must be checked in the overwritten sub
    Private _TORTERIORegAppName As String = "CBox_Map3D_Basic"
    ''' <summary>
    ''' Returned by the overrides below; executeFunction overrides the base flow and checks
    ''' activation itself through IsActivated.
    ''' </summary>
    Private _TORTERIORegAppID As String = "5924"

    Public Overrides ReadOnly Property TORTERIORegAppName As String
        Get
            Return _TORTERIORegAppName
        End Get
    End Property
    Public Overrides ReadOnly Property TORTERIORegAppID As String
        Get
            Return _TORTERIORegAppID
        End Get
    End Property

    'Overrides for special inits to be executed after addin load
    Public Overrides Function initAssembly(Path As String) As Boolean
        ' The Try body cannot fail, so the result is always True.
        Dim xRes As Boolean = False
        Try
            xRes = True
        Catch ex As Exception
            Debug.Print("")
        End Try

        Return xRes
    End Function

    'Begin functionality definitions
    Private pODTableNames As String = ""
    ''' <summary>
    ''' Default target: the SQLOLEDB provider with Windows integrated security; it is replaced
    ''' through OleDbConnStr.
    ''' </summary>
    Private pOleDbConnStr As String = "Provider=SQLOLEDB;Data Source=sqlserver.example\SQLEXPRESS;Integrated Security=SSPI;Initial Catalog=MapExport"
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim xRes As Boolean = False
        ' When not activated, nothing is read or written and only a language-specific error is
        ' reported.
        If IsActivated(System.Reflection.Assembly.GetExecutingAssembly()) Then
            Dim xDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
            Dim xTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Dim xOleDBConn As System.Data.OleDb.OleDbConnection = Nothing
            Try
                ' Both settings must be non-blank. The ElseIf branches at the end report which one
                ' is missing, checking the table name first.
                If pODTableNames.Trim.Length > 0 AndAlso pOleDbConnStr.Trim.Length > 0 Then 'Check if all parameters are given correct

                    xDoc = TORTERIOAcConn.AcadDocument_Current
                    ' The transaction is only read from. The Finally block disposes it without a
                    ' commit, so the drawing is left unchanged.
                    xTrans = xDoc.TransactionManager.StartTransaction()
                    Dim xMSpc As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIOAcTools.getModelSpace(xTrans, xDoc.Database, False)

                    ' xRead gates every later stage; once it is False, table creation and row
                    ' export are skipped.
                    Dim xRead As Boolean = True 'Processing variable, indicates that processing should continue

                    If xRead Then 'Check if OLEDB database can be accessed and get the OLEDB connection
                        Try
                            ' getOleDbConn throws when the database cannot be opened, so failure
                            ' is handled by the Catch below rather than by a Nothing result.
                            xOleDBConn = getOleDbConn(pOleDbConnStr)
                            xRead = (Not xOleDBConn Is Nothing)
                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd2("Error accessing OLEDB database / Fehler bei Zugriff auf OLEDB-Datenbank",, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err,,)
                            xRead = False
                        End Try
                    End If

                    ' Keys are upper-case names, so a table matched by several filter entries is
                    ' added once, while the stored value keeps its original spelling.
                    Dim xEvalFC As New Collection 'Collection to store ObjectDataTables to be exported
                    If xRead Then
                        Dim dbOdTable As System.Collections.ArrayList = getMapODTableNames() 'All available object-data tables
                        ' Commas and semicolons are both accepted as separators. For example,
                        ' "Parcels, Road*" gives "Parcels" and " Road*", and each entry is trimmed
                        ' before use.
                        Dim xEvalDef() As String = pODTableNames.Replace(",", ";").Split(";"c) 'Filter-strings to be evaluated
                        For Each xpOdTableName As String In xEvalDef 'Check Filter-strings against available object-data tables
                            If xpOdTableName.Trim.Length > 0 Then
                                ' Pattern matching through VB Like is used only when an entry
                                ' holds ? or *. For example, ROAD* matches ROADS and ROAD_AXIS,
                                ' and ROAD? matches ROADS only.
                                If xpOdTableName.Contains("?") OrElse xpOdTableName.Contains("*") Then 'Wildchar found -> Check if available object-data table is like ...
                                    For Each xdbOdTable As String In dbOdTable
                                        ' Both sides are upper-cased, so the match ignores case.
                                        If xdbOdTable.ToUpper Like xpOdTableName.Trim.ToUpper Then 'Found matching object-data table, have to add to Collection
                                            If Not xEvalFC.Contains(xdbOdTable.ToUpper) Then 'Add to Collection if not already there
                                                xEvalFC.Add(xdbOdTable, xdbOdTable.ToUpper)
                                            End If
                                        End If
                                    Next
                                Else 'No wildchar found -> Check if available object-data table is equal ...
                                    For Each xdbOdTable As String In dbOdTable
                                        If xdbOdTable.ToUpper = xpOdTableName.Trim.ToUpper Then 'Found identic object-data table, have to add to collelction
                                            If Not xEvalFC.Contains(xdbOdTable.ToUpper) Then 'Add to Collection if not already there
                                                xEvalFC.Add(xdbOdTable, xdbOdTable.ToUpper)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next
                        ' The Collection is never Nothing here; a count of zero means no filter
                        ' entry matched any table.
                        If xEvalFC Is Nothing OrElse xEvalFC.Count = 0 Then 'No object-data tables in Collection ...
                            TORTERIOMessaging.MessageAdd2("No (valid) ObjectDataTable(s) ('" & pODTableNames & "') found / Kein Objektdatentabellen gefunden (entsprechend des Filters '" & pODTableNames & "' gefunden", , TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, , Nothing)
                            xRead = False
                        End If
                    End If

                    Dim xODRecords As DataSet = getMapODRecords_asDataSet(xMSpc, xTrans, xEvalFC) 'Get the records

                    If xRead AndAlso (xODRecords Is Nothing OrElse xODRecords.Tables.Count = 0) Then
                        TORTERIOMessaging.MessageAdd2("No (valid) ObjectDataTable(s) ('" & pODTableNames & "') found / Kein Objektdaten gefunden (entsprechend des Filters '" & pODTableNames & "' gefunden", , TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, , Nothing)
                        xRead = False
                    End If

                    If xRead Then 'Create database structure (tables, fields, etc)
                        ' killTableBefore is False and eraseExistingRecords is True. Existing
                        ' target tables are therefore emptied and missing ones created, while the
                        ' columns of an existing table are left as they are.
                        xRead = createOleDbStructure(xODRecords, xOleDBConn, False, True)
                    End If

                    Dim xRecordCount As Integer = 0
                    If xRead Then
                        xRes = True
                        For Each xodTableName As String In xEvalFC 'Look at each evaluated object-data table
                            ' Counts evaluated tables, not rows, so it stays 0 only when this
                            ' export stage was not reached.
                            xRecordCount += 1
                            If xODRecords.Tables.Contains(xodTableName) Then 'The ObjectData exists as required -> Export it
                                Dim xODTable As DataTable = xODRecords.Tables.Item(xodTableName)

                                Dim xeFNames As String = ""
                                For Each xCol As DataColumn In xODTable.Columns
                                    ' A column named TEXT in any case is written as TEXTX,
                                    ' matching the name createTable gives it.
                                    If xCol.ColumnName.ToUpper = "TEXT" Then
                                        xeFNames = xeFNames & quoteName(xOleDBConn, "TEXTX") & ","
                                    Else
                                        xeFNames = xeFNames & quoteName(xOleDBConn, xCol.ColumnName) & ","
                                    End If
                                Next
                                ' Drops the trailing comma from the column list.
                                xeFNames = Left(xeFNames, xeFNames.Length - 1)
                                ' quoteName opens the connection and leaves it open; the inserts
                                ' below pass closeDB False, so the connection stays open across
                                ' all rows.
                                Dim xQTableName As String = quoteName(xOleDBConn, xODTable.TableName)

                                Dim xFieldErrors As Integer = 0
                                Dim xRecordDone As Integer = 0
                                For Each xDatRow As DataRow In xODTable.Rows
                                    Try
                                        Dim xeFValues As String = ""
                                        ' Values are collected in the same order as the ?
                                        ' placeholders, because OLE DB parameters bind by
                                        ' position.
                                        Dim xeFParams As New System.Collections.Generic.List(Of Object)
                                        For Each xDatCol As DataColumn In xODTable.Columns

                                            Dim xValue As Object = xDatRow(xDatCol.ColumnName)
                                            ' Nulls are written as a literal NULL with no
                                            ' placeholder, which keeps placeholders and parameters
                                            ' aligned. For example, the row ("A", DBNull, 3) gives
                                            ' VALUES (?,NULL,?) with parameters "A" and 3.
                                            If xValue Is Nothing OrElse IsDBNull(xValue) Then
                                                xeFValues = xeFValues & "NULL" & ","
                                            Else
                                                ' Dispatches on the value's runtime type name.
                                                ' String, Integer, Long, Double and Boolean are
                                                ' bound as parameters; any other type is reported
                                                ' for that value and written as NULL, and the row is
                                                ' still inserted.
                                                Select Case xValue.GetType.FullName
                                                    Case GetType(String).FullName
                                                        xeFValues = xeFValues & "?,"
                                                        xeFParams.Add(xValue)
                                                    Case GetType(Integer).FullName, GetType(Long).FullName
                                                        xeFValues = xeFValues & "?,"
                                                        xeFParams.Add(xValue)
                                                    Case GetType(Double).FullName
                                                        xeFValues = xeFValues & "?,"
                                                        xeFParams.Add(xValue)
                                                    Case GetType(Boolean).FullName
                                                        xeFValues = xeFValues & "?,"
                                                        xeFParams.Add(xValue)
                                                    Case Else
                                                        TORTERIOMessaging.MessageAdd2("Error exporting ObjectData, datatype not supported: '" & xValue.GetType.FullName & "' / Fehler beim Export von Objekdaten (Fehler bei Datentyp: '" & xValue.GetType.FullName & "' ... nicht unterstützt)", , TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, , Nothing)
                                                        xeFValues = xeFValues & "NULL" & ","
                                                End Select
                                            End If
                                        Next
                                        xeFValues = Left(xeFValues, xeFValues.Length - 1)

                                        Dim xSQL As String = "INSERT INTO " & xQTableName & " (" & xeFNames & ")"
                                        xSQL = xSQL & " VALUES (" & xeFValues & ")"
                                        ' closeDB False avoids reopening the connection for every
                                        ' row; finalizeOleDbConn closes it after all tables are
                                        ' done.
                                        If executeCommand(xOleDBConn, xSQL, xeFParams, False) Then
                                            xRecordDone += 1
                                        Else
                                            xFieldErrors += 1
                                            ' A failed row makes the overall result False, but the
                                            ' remaining rows and tables are still exported.
                                            xRes = False
                                        End If
                                    Catch ex As Exception
                                        TORTERIOMessaging.MessageAdd2("Error exporting ObjectData (error in datarow) / Fehler beim Export von Objekdaten (Fehler bei Datensatz)", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, , Nothing)
                                        xFieldErrors += 1
                                        xRes = False
                                    End Try
                                Next

                                ' One summary per table. Success is also echoed to the AutoCAD
                                ' command line, while errors go only to the message list.
                                If xFieldErrors > 0 Then
                                    TORTERIOMessaging.MessageAdd2("Error while exporting object-data / Fehler beim Export von Objekdaten '" & xODTable.TableName & "' gefunden, " & xFieldErrors.ToString & " nicht exportiert" & " (" & xRecordDone.ToString & " exportiert)", , TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, , Nothing)
                                Else
                                    TORTERIOMessaging.MessageAdd2("Export object-data done / Export von Objekdaten '" & xODTable.TableName & "' erfolgt, " & xRecordDone.ToString & " Datenzeilen exportiert",, TORTERIOTools.TORTERIOMessaging.MsgTypes.Success,, Nothing)
                                    TORTERIOAcConn.AcSendMessage("Export von Objekdaten '" & xODTable.TableName & "' erfolgt, " & xRecordDone.ToString & " Datenzeilen exportiert", True, False, True)
                                End If
                            Else 'The ObjectData does not exist as requested
                                'Do nothing
                            End If
                        Next
                    End If

                    ' Also reached when an earlier stage set xRead to False, so a second error is
                    ' added after the stage-specific one.
                    If xRecordCount = 0 Then 'No ObjectData exists at all ... no export done
                        TORTERIOMessaging.MessageAdd2("No ObjectData exported (no data found for filter) / Kein Objektdaten exportiert (keine Objekte mit Objektdaten entsprechend des Filters '" & pODTableNames & "' gefunden", , TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, , Nothing)
                        xRes = False
                    End If

                ElseIf pODTableNames.Trim.Length = 0 Then
                    TORTERIOMessaging.MessageAdd2("No OjectData-Tablename defined / Kein Objektdaten-Tabellenname angegeben", , TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, , Nothing)
                    xRes = False
                ElseIf pOleDbConnStr.Trim.Length = 0 Then
                    TORTERIOMessaging.MessageAdd2("No OLEDB ConnectionString defined / Kein OLEDB-ConnectionString angegeben", , TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, , Nothing)
                    xRes = False
                Else
                    TORTERIOMessaging.MessageAdd2("Unknown Error / Unbekannter Fehler, abgebrochen.", , TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, , Nothing)
                    xRes = False
                End If

            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Unknown error occured / Unbekannter Fehler aufgetreten", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, , Nothing)
                xRes = False
            Finally
                ' Runs even after an exception, so the read transaction never stays open; the
                ' database connection is released after this Try block.
                If xTrans IsNot Nothing Then
                    xTrans.Dispose()
                    xTrans = Nothing
                End If
            End Try

            ' finalizeOleDbConn closes and disposes the connection if it is still open, and clears
            ' the local variable through ByRef.
            If Not xOleDBConn Is Nothing Then
                finalizeOleDbConn(xOleDBConn)
            End If

        Else
            ' The message language follows the short language code; any code starting with DE
            ' gives German.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", , TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, , Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", , TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, , Nothing)
            End If
            xRes = False
        End If
        Return xRes
    End Function

    <Category("Funktion-Details"), Browsable(True), DefaultValue(""), DisplayName("Objektdatentabelle-Name(n)"), Description("Name(n) der zu exportierenden Objektdatentabelle (Mehrfachangaben durch Beistriche getrennt, WildChar erlaubt)")>
    Public Property ODTableNames() As String
        Get
            Return pODTableNames
        End Get
        Set(value As String)
            ' A blank value is rejected with a message box and the previous value is kept.
            ' Otherwise the value is stored trimmed.
            If value.Trim.Length > 0 Then
                pODTableNames = value.Trim
            Else
                MsgBox("Name der Objektdatentabelle darf nicht leer sein")
            End If
        End Set
    End Property

    <Category("Funktion-Details"), Browsable(True), DefaultValue(""), DisplayName("OLEDB-ConnStr"), Description("ConnectionString zu OLEDB-fähiger Datenbank")>
    Public Property OleDbConnStr() As String
        Get
            Return pOleDbConnStr
        End Get
        Set(value As String)
            ' Same rule as ODTableNames: blank input keeps the previous connection string.
            If value.Trim.Length > 0 Then
                pOleDbConnStr = value.Trim
            Else
                MsgBox("OLEDB-ConnStr darf nicht leer sein")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Optionally drops every DataSet table first, then creates or empties each one; creation stops
    ''' at the first failing table.
    ''' </summary>
    Private Function createOleDbStructure(ByRef DS As DataSet,
                                          ByRef DbConn As System.Data.OleDb.OleDbConnection,
                                          killTableBefore As Boolean,
                                          eraseExistingRecords As Boolean) As Boolean
        Dim xRes As Boolean = True

        If xRes Then
            If killTableBefore Then xRes = deleteTables(DbConn, DS)
        End If

        If xRes Then xRes = createTables(DbConn, DS, True, eraseExistingRecords)

        Return xRes
    End Function
    ''' <summary>
    ''' Opens the connection if needed and compares TableName case-insensitively against TABLE_NAME
    ''' in the provider's TABLES schema. The connection is closed afterwards even if it was open on
    ''' entry.
    ''' </summary>
    Private Function doesTableExist(ByRef DbConn As System.Data.OleDb.OleDbConnection,
                                    TableName As String) As Boolean
        Dim xRes As Boolean = False

        Try
            If DbConn.State <> ConnectionState.Open Then DbConn.Open()
            Dim dtTabs As DataTable = DbConn.GetSchema("TABLES", Nothing)
            For Each dr As DataRow In dtTabs.Rows
                If TableName.ToUpper = dr("TABLE_NAME").ToString.ToUpper Then
                    xRes = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' Failures are wrapped and rethrown, so callers see an exception, not False.
            Throw New Exception("Fehler bei Abfrage ob Tabelle existiert", ex)
        Finally
            If DbConn.State = ConnectionState.Open Then
                Try : DbConn.Close() : Catch ex As Exception : End Try
            End If
        End Try

        Return xRes
    End Function
    ''' <summary>
    ''' Tries each table of the DataSet in turn. deleteTable throws rather than returning False, so
    ''' an error ends the loop and propagates to the caller.
    ''' </summary>
    Private Function deleteTables(ByRef DbConn As System.Data.OleDb.OleDbConnection,
                                   ByRef DS As DataSet) As Boolean
        Dim xRes As Boolean = True
        For Each xTab As DataTable In DS.Tables
            If Not deleteTable(DbConn, xTab.TableName) Then xRes = False
        Next

        Return xRes
    End Function
    ''' <summary>
    ''' A missing table counts as success: only existing tables are dropped, and the result is True
    ''' unless an exception is thrown.
    ''' </summary>
    Private Function deleteTable(ByRef DbConn As System.Data.OleDb.OleDbConnection,
                                   TableName As String) As Boolean
        Dim xRes As Boolean = False

        Try
            If DbConn.State <> ConnectionState.Open Then DbConn.Open()
            If doesTableExist(DbConn, TableName) Then 'Tabelle existiert -> Löschen
                Dim xcmdStr As String = "DROP TABLE " & quoteName(DbConn, TableName)
                Dim oCmd As New System.Data.OleDb.OleDbCommand(xcmdStr, DbConn)
                oCmd.ExecuteNonQuery()
            Else 'Tabelle existiert nicht
                'NOP, filtering
            End If
            xRes = True
        Catch ex As Exception
            Throw New Exception("Fehler bei Tabelle löschen", ex)
        Finally
            If DbConn.State = ConnectionState.Open Then
                Try : DbConn.Close() : Catch ex As Exception : End Try
            End If
        End Try

        Return xRes
    End Function
    ''' <summary>
    ''' An error in one table, whether an exception or a False result, is reported. With
    ''' breakOnFirstError True the loop then stops, and the remaining tables are not created.
    ''' </summary>
    Private Function createTables(ByRef DbConn As System.Data.OleDb.OleDbConnection,
                                  ByRef DS As DataSet,
                                  breakOnFirstError As Boolean,
                                  eraseExistingRecords As Boolean) As Boolean
        Dim xRes As Boolean = True

        If Not DS Is Nothing AndAlso Not DS.Tables Is Nothing AndAlso DS.Tables.Count > 0 Then
            For Each xTab As DataTable In DS.Tables
                Try
                    If Not createTable(DbConn, xTab, eraseExistingRecords) Then
                        xRes = False
                        If breakOnFirstError Then Exit For
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("Error creating table '" & xTab.TableName & "' / Fehler bei Tabellenerstellung. Tabelle: '" & xTab.TableName & "'.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, , Nothing)
                    xRes = False
                    If breakOnFirstError Then Exit For
                End Try
            Next
        End If

        Return xRes
    End Function
    ''' <summary>
    ''' An existing table is emptied with DELETE when eraseExistingRecords is set, and otherwise
    ''' left untouched. A missing table is created with one nullable column per DataColumn.
    ''' </summary>
    Private Function createTable(ByRef DbConn As System.Data.OleDb.OleDbConnection,
                                 ByRef Tb As DataTable,
                                 eraseExistingRecords As Boolean) As Boolean
        Dim xRes As Boolean = True

        If Not DbConn Is Nothing AndAlso Not Tb Is Nothing Then
            If doesTableExist(DbConn, Tb.TableName) Then
                If eraseExistingRecords Then
                    Dim xcmdStr As String = "DELETE FROM " & quoteName(DbConn, Tb.TableName) & ";"
                    Try
                        ' executeCommand reports its own errors and returns False instead of
                        ' throwing, so this Catch mainly covers quoting or connection failures.
                        xRes = executeCommand(DbConn, xcmdStr, True)
                    Catch ex As Exception
                        Throw New Exception("Fehler bei Leeren der Tabelle, Tabelle: '" & Tb.TableName & "'.", ex)
                    End Try
                Else
                    'Do nothing
                End If
            Else
                ' Example: a DataTable Parcels with ID (Integer) and Text (String, MaxLength -1)
                ' gives CREATE TABLE Parcels (ID INT NULL,TextX NVARCHAR(255) NULL); with names
                ' quoted by the provider.
                Dim xcmdStr As String = "CREATE TABLE " & quoteName(DbConn, Tb.TableName) & " ("
                For Each xCol As DataColumn In Tb.Columns
                    If xCol.ColumnName.ToUpper = "TEXT" Then
                        xcmdStr = xcmdStr & quoteName(DbConn, xCol.ColumnName & "X") & " "
                    Else
                        xcmdStr = xcmdStr & quoteName(DbConn, xCol.ColumnName) & " "
                    End If

                    Select Case xCol.DataType.FullName
                        Case GetType(String).FullName
                            ' DataColumn.MaxLength is -1 when unset, which falls back to 255
                            ' characters.
                            If xCol.MaxLength > 0 Then
                                xcmdStr = xcmdStr & "NVARCHAR(" & xCol.MaxLength.ToString & ") NULL"
                            Else
                                xcmdStr = xcmdStr & "NVARCHAR(255) NULL"
                            End If
                        Case GetType(Integer).FullName
                            xcmdStr = xcmdStr & "INT NULL"
                        Case GetType(Long).FullName
                            xcmdStr = xcmdStr & "BIGINT NULL"
                        Case GetType(Double).FullName
                            xcmdStr = xcmdStr & "FLOAT NULL"
                        Case GetType(Boolean).FullName
                            xcmdStr = xcmdStr & "BIT NULL"
                        ' Unmapped types still get a VARCHAR(255) column, although executeFunction
                        ' writes NULL for such values.
                        Case Else
                            Debug.Print("unknown datatype")
                            xcmdStr = xcmdStr & "VARCHAR(255) NULL"
                    End Select

                    xcmdStr = xcmdStr & ","
                Next
                ' Removes the comma left after the last column definition.
                If xcmdStr.EndsWith(",") Then xcmdStr = Left(xcmdStr, xcmdStr.Length - 1)
                xcmdStr = xcmdStr & ");"
                Try
                    xRes = executeCommand(DbConn, xcmdStr, True)
                Catch ex As Exception
                    Throw New Exception("Fehler bei Tabellenerstellung, Tabelle: '" & Tb.TableName & "'.", ex)
                End Try
            End If
        End If

        Return xRes
    End Function
    ''' <summary>
    ''' Opens and closes once to test the connection string, then returns the closed connection. Any
    ''' failure is wrapped and thrown.
    ''' </summary>
    Private Function getOleDbConn(ByVal ConnStr As String) As System.Data.OleDb.OleDbConnection
        Dim DbConn As System.Data.OleDb.OleDbConnection = Nothing
        Try
            DbConn = New System.Data.OleDb.OleDbConnection(ConnStr)
            DbConn.Open()
            DbConn.Close()
        Catch ex As Exception
            Throw New Exception("Fehler bei Zugriff auf OleDB", ex)
        End Try
        Return DbConn
    End Function
    ''' <summary>
    ''' Close and Dispose run only when the connection is not already closed. In every case the
    ''' caller's variable is set to Nothing through ByRef, and the result is always True.
    ''' </summary>
    Private Function finalizeOleDbConn(ByRef DbConn As System.Data.OleDb.OleDbConnection) As Boolean
        Dim xRes As Boolean = True
        If Not DbConn Is Nothing Then
            If DbConn.State <> ConnectionState.Closed Then
                Try : DbConn.Close() : Catch ex As Exception : End Try
                Try : DbConn.Dispose() : Catch ex As Exception : End Try
            End If
            DbConn = Nothing
        End If
        Return xRes
    End Function
    Private Function quoteName(ByRef DbConn As System.Data.OleDb.OleDbConnection, Name As String) As String
        ' QuoteIdentifier with a connection reads the provider's quote characters from it, so the
        ' connection must be open. It is left open for the caller.
        If DbConn.State <> ConnectionState.Open Then DbConn.Open()
        Using xBuilder As New System.Data.OleDb.OleDbCommandBuilder()
            Return xBuilder.QuoteIdentifier(Name, DbConn)
        End Using
    End Function
    ''' <summary>
    ''' Overload without parameters, used for the DDL and DELETE statements; by default it closes
    ''' the connection afterwards.
    ''' </summary>
    Private Function executeCommand(ByRef DbConn As System.Data.OleDb.OleDbConnection,
                                    CmdStr As String, Optional closeDB As Boolean = True) As Boolean
        Return executeCommand(DbConn, CmdStr, Nothing, closeDB)
    End Function
    ''' <summary>
    ''' Binds CmdValues in list order to the ? placeholders. Errors are reported through the
    ''' messaging helper and returned as False, not thrown.
    ''' </summary>
    Private Function executeCommand(ByRef DbConn As System.Data.OleDb.OleDbConnection,
                                    CmdStr As String,
                                    CmdValues As System.Collections.Generic.IList(Of Object),
                                    Optional closeDB As Boolean = True) As Boolean
        Dim xRes As Boolean = True
        Dim xCmd As System.Data.OleDb.OleDbCommand = Nothing
        Try
            If DbConn.State <> ConnectionState.Open Then DbConn.Open()
            xCmd = New System.Data.OleDb.OleDbCommand(CmdStr, DbConn)
            If CmdValues IsNot Nothing Then
                For Each xVal As Object In CmdValues
                    xCmd.Parameters.AddWithValue("?", xVal)
                Next
            End If
            xCmd.ExecuteNonQuery()
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error executing SQL-command / Fehler bei Ausführung des SQL-Befehls", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, , Nothing)
            xRes = False
        Finally
            If Not xCmd Is Nothing Then
                Try : xCmd.Dispose() : Catch ex As Exception : End Try
                xCmd = Nothing
            End If
            ' When closeDB is False the connection stays open for the next statement; the command
            ' is disposed either way.
            If closeDB AndAlso DbConn.State <> ConnectionState.Closed Then
                Try : DbConn.Close() : Catch ex As Exception : End Try
            End If
        End Try
        Return xRes
    End Function

End Class
