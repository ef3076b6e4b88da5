' Packages a clip-type overlay of two map topologies as a script item that the host lists, checks
' and runs through the overridden base members. Three private name fields hold all the state. The
' property grid writes them through setters that check the input, and executeFunction reads them
' and passes them on unchanged to MapTopoOverlayClip. The overlay runs only after the activation
' check against this assembly passes; otherwise only a notice in the matching language is posted.
' missingBaseSoftwareName reads the installed product name from the registry each time it is read.
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.CBox.CBoxToolsCAD

<Serializable()> Public Class AcScriptObjects_MapTopologyOverlayClip

    Inherits CBoxBase

    ''' <summary>
    ''' Base topology name. The initializer matches the DefaultValue on TopologyName1, so the grid
    ''' shows an unedited value as the default. Edits pass through the setter before they are stored
    ''' here.
    ''' </summary>
    Private pTopologyName1 As String = "TopoName1"
    Private pTopologyName2 As String = "TopoName2"
    ''' <summary>
    ''' Name of the topology the overlay creates. Both failure messages in executeFunction quote it.
    ''' </summary>
    Private pTopologyNameResult As String = "TopoNameResult"

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Map-Topologie Verschneidung - Schnitt(Clip)"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return "Map-Topologie Verschneidung, Verschneidungstyp 'Schnitt(Clip)'"
        End Get
    End Property
    ''' <summary>
    ''' The group label is picked from a shared lookup by the current language code.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxConstants.CBoxGroupName_GISDIV(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' XmlIgnore keeps this computed value out of XML serialization, so it is worked out again from
    ''' the registry on every read.
    ''' </summary>
    <System.ComponentModel.Browsable(True), System.ComponentModel.ReadOnly(False), System.ComponentModel.Category("Global"), System.Xml.Serialization.XmlIgnore()>
    Overrides ReadOnly Property missingBaseSoftwareName As String
        Get
            Dim retVal As String = "AutoCAD Map 3D, Autodesk Civil 3D"
            Try
                Dim productRootKey As String = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.MachineRegistryProductRootKey
                ' Reads ProductName under HKLM at the running product's root key. If that key is
                ' absent, GetValue gives Nothing and ToString throws; the empty Catch then returns
                ' the full product list.
                Dim ProductName As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & productRootKey, "ProductName", "").ToString
                ' Upper-casing makes the test case-insensitive. For example, a name containing
                ' "Civil 3D" becomes "CIVIL 3D", matches, and the property returns an empty
                ' string.
                If ProductName.ToUpper.Contains("MAP 3D") OrElse ProductName.ToUpper.Contains("CIVIL 3D") Then retVal = ""
            Catch ex As Exception
            End Try
            Return retVal
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2021-09-30"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2021-09-30"
        End Get
    End Property
    ''' <summary>
    ''' Registration app name, also quoted in the not-activated notice.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Map3D_Basic"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5924"
    ''' <summary>
    ''' Does no setup. The Try only sets nResult, so the function returns True for any Path.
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

        ' Activation is checked for the assembly that holds this class, and the overlay is
        ' attempted only if it passes.
        If Me.IsActivated(Reflection.Assembly.GetExecutingAssembly) Then

            Try

                ' Passes the current field values in the order base, overlay, result. A False
                ' return and an exception both post the same message naming the result topology.
                If TORTERIO.TORTERIOMapConn.MapTopoOverlayClip(AcadDoc, pTopologyName1, pTopologyName2, pTopologyNameResult) Then
                    nResult = True
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Topology can't be created '" & pTopologyNameResult & "' / Topologie '" & pTopologyNameResult & "' konnte nicht erstellt werden, Topologieverschneidung abgebrochen", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowAllwaysInAcad, False)
                    nResult = False
                End If
            Catch ex As Exception
                ' After an exception nResult keeps its starting False, so the caller sees the same
                ' failure as for a False return. The exception object is handed to the message for
                ' detail.
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Topology can't be created '" & pTopologyNameResult & "' / Topologie '" & pTopologyNameResult & "' konnte nicht erstellt werden, Topologieverschneidung abgebrochen", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowAllwaysInAcad, False)
            End Try

        Else
            ' Any short code starting with "de", in any case, gives German; every other code gives
            ' English.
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
            ' A Nothing value throws at Trim before any check. Input made only of whitespace
            ' counts as empty: a message box appears and the old name stays.
            If value.Trim.Length = 0 Then
                MsgBox("Topologiename1 darf nicht leer sein")
            ElseIf value.IndexOfAny(" ,;:[]{}".ToCharArray) >= 0 Then
                MsgBox("Topologiename1 darf keine Sonderzeichen beinhalten")
            Else
                ' The setter raises no error on rejection. Callers learn of a refused name only
                ' from the message box, and the field keeps its previous value.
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
            ' Same rules as TopologyName1: whitespace-only input is refused and the stored overlay
            ' name is unchanged.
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
            ' Same checks apply to the result name, which executeFunction also quotes in its
            ' failure messages.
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
