' Exposes a union-type overlay of two map topologies as a script item that the host drives through
' the overridden base members. The three name fields are the only state: the grid sets them
' through checking setters, and executeFunction hands them to MapTopoOverlayUnion in the order
' base, overlay, result. The call is made only when the activation check for this assembly passes;
' otherwise a notice in German or English is posted. The registry lookup in
' missingBaseSoftwareName runs each time it is read.
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.CBox.CBoxToolsCAD

<Serializable()> Public Class AcScriptObjects_MapTopologyOverlayUnion

    Inherits CBoxBase

    ''' <summary>
    ''' Starting base name, equal to the DefaultValue on TopologyName1, so the grid shows an
    ''' unedited value as default.
    ''' </summary>
    Private pTopologyName1 As String = "TopoName1"
    Private pTopologyName2 As String = "TopoName2"
    ''' <summary>
    ''' Name for the created topology, quoted in both failure messages of executeFunction.
    ''' </summary>
    Private pTopologyNameResult As String = "TopoNameResult"

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Map-Topologie Verschneidung - Union"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return "Map-Topologie Verschneidung, Verschneidungstyp 'Union' (Polygon/Polygon-Überlagerung)"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The label is looked up in a shared table by the current language code.
            Return CBoxConstants.CBoxGroupName_GISDIV(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' XmlIgnore leaves this computed value out of XML output, and each read repeats the registry
    ''' query.
    ''' </summary>
    <System.ComponentModel.Browsable(True), System.ComponentModel.ReadOnly(False), System.ComponentModel.Category("Global"), System.Xml.Serialization.XmlIgnore()>
    Overrides ReadOnly Property missingBaseSoftwareName As String
        Get
            Dim retVal As String = "AutoCAD Map 3D, Autodesk Civil 3D"
            Try
                Dim productRootKey As String = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.MachineRegistryProductRootKey
                ' Reads ProductName from HKLM under the running product's root key. If the key
                ' does not exist, GetValue returns Nothing, ToString throws, and the empty Catch
                ' returns the product list.
                Dim ProductName As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & productRootKey, "ProductName", "").ToString
                ' The names are compared upper-cased; for example, "AutoCAD Civil 3D" contains
                ' "CIVIL 3D", so the result becomes an empty string.
                If ProductName.ToUpper.Contains("MAP 3D") OrElse ProductName.ToUpper.Contains("CIVIL 3D") Then retVal = ""
            Catch ex As Exception
            End Try
            Return retVal
        End Get
    End Property
    ''' <summary>
    ''' Registration app name, repeated in the not-activated notice.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Map3D_Basic"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5924"
    ''' <summary>
    ''' Does no setup. The Try only assigns True, so every call returns True.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim nResult As Boolean = False

        Try
            nResult = True

        Catch ex As Exception
            Debug.Print("")
        End Try
        Return nResult
    End Function
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean

        Dim nResult As Boolean = False

        ' Only an activated assembly proceeds to the overlay call.
        If Me.IsActivated(Reflection.Assembly.GetExecutingAssembly) Then

            Try

                ' A False result and an exception both report that the result topology could not
                ' be created. Only the exception path attaches the exception object.
                If TORTERIO.TORTERIOMapConn.MapTopoOverlayUnion(AcadDoc, pTopologyName1, pTopologyName2, pTopologyNameResult) Then
                    nResult = True
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Topology can't be created '" & pTopologyNameResult & "' / Topologie '" & pTopologyNameResult & "' konnte nicht erstellt werden, Topologieverschneidung abgebrochen", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowAllwaysInAcad, False)
                    nResult = False
                End If
            Catch ex As Exception
                ' nResult stays at its initial False here, so the caller sees a failure.
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Topology can't be created '" & pTopologyNameResult & "' / Topologie '" & pTopologyNameResult & "' konnte nicht erstellt werden, Topologieverschneidung abgebrochen", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowAllwaysInAcad, False)
            End Try

        Else
            ' "DE" prefix after upper-casing, so "de" and "De" also give German; any other code
            ' gives English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & Me.TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowAllwaysInAcad, False)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & Me.TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowAllwaysInAcad, False)
            End If
            nResult = False
        End If

        Return nResult
    End Function

    <System.ComponentModel.Browsable(True), System.ComponentModel.Category("Funktion-Details"), System.ComponentModel.DefaultValue("TopoName1"),
        System.ComponentModel.DisplayName("Topologiename1 (Basistopologie)"), System.ComponentModel.Description("Name der Basistopologie, der Ergebnistopologietyp wird von diesem Topologietyp abgeleitet")>
    Property TopologyName1() As String
        Get
            Return pTopologyName1
        End Get
        Set(ByVal value As String)
            ' A Nothing value throws at Trim before the checks. Whitespace-only input shows a
            ' message box and keeps the earlier name.
            If value.Trim.Length = 0 Then
                MsgBox("Topologiename1 darf nicht leer sein")
            ElseIf value.IndexOfAny(" ,;:[]{}".ToCharArray) >= 0 Then
                MsgBox("Topologiename1 darf keine Sonderzeichen beinhalten")
            Else
                ' A refused name raises no error; the message box is the only feedback and the
                ' field keeps its value.
                pTopologyName1 = value.Trim
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True), System.ComponentModel.Category("Funktion-Details"), System.ComponentModel.DefaultValue("TopoName2"),
        System.ComponentModel.DisplayName("Topologiename2 (Überlagerungstopologie)"), System.ComponentModel.Description("Name der Überlagerungstopologie, muss vom Typ 'Polygon/Fläche' sein")>
    Property TopologyName2() As String
        Get
            Return pTopologyName2
        End Get
        Set(ByVal value As String)
            ' Same rules as TopologyName1 for the overlay name.
            If value.Trim.Length = 0 Then
                MsgBox("Topologiename2 darf nicht leer sein")
            ElseIf value.IndexOfAny(" ,;:[]{}".ToCharArray) >= 0 Then
                MsgBox("Topologiename2 darf keine Sonderzeichen beinhalten")
            Else
                pTopologyName2 = value.Trim
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True), System.ComponentModel.Category("Funktion-Details"), System.ComponentModel.DefaultValue("TopoNameResult"),
        System.ComponentModel.DisplayName("Topologiename-Ergebnis"), System.ComponentModel.Description("Name der resultierenden Topologie")>
    Property TopologyNameResult() As String
        Get
            Return pTopologyNameResult
        End Get
        Set(ByVal value As String)
            ' Same checks for the result name; executeFunction quotes the stored value when the
            ' union fails.
            If value.Trim.Length = 0 Then
                MsgBox("Topologiename-Ergebnis darf nicht leer sein")
            ElseIf value.IndexOfAny(" ,;:[]{}".ToCharArray) >= 0 Then
                MsgBox("Topologiename-Ergebnis darf keine Sonderzeichen beinhalten")
            Else
                pTopologyNameResult = value.Trim
            End If
        End Set
    End Property

End Class
