Imports System.Globalization

''' <summary>
''' A script step of the CBox: its names for the window, its activation data, and the functions
''' the window calls to prepare and run it on a drawing.
''' </summary>
<Serializable()>
Public MustInherit Class CBoxBase

  Public MustOverride ReadOnly Property AcScriptItemName As String
  Public MustOverride ReadOnly Property AcScriptItemDescription As String
  Public MustOverride ReadOnly Property AcScriptItemGroupName As String
  Public MustOverride ReadOnly Property AcScriptItemEnabled As Boolean
  Public MustOverride ReadOnly Property missingBaseSoftwareName As String
  Public MustOverride ReadOnly Property TORTERIORegAppName As String
  Public MustOverride ReadOnly Property TORTERIORegAppID As String
  Public MustOverride Function initAssembly(ByVal Path As String) As Boolean
  Public MustOverride Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean

  Public Overridable Function AcScriptItemDescriptionsLong() As String
    Return AcScriptItemDescription
  End Function

  Public Overridable ReadOnly Property DateFunctionIntroduction As String = ""
  Public Overridable ReadOnly Property DateFunctionLastUpdate As String = ""

  ''' <summary>The UI language, e.g. "DE-AT" or "EN-US".</summary>
  Public Shared ReadOnly Property LanguageCodeShort As String
    Get
      Return CultureInfo.CurrentUICulture.Name.ToUpper
    End Get
  End Property

  ''' <summary>0 for German, 1 for any other language: the index into the texts of CBoxConstants.</summary>
  Public Shared ReadOnly Property LanguageCodeAsInt As Integer
    Get
      Return If(LanguageCodeShort.StartsWith("DE"), 0, 1)
    End Get
  End Property

  ''' <summary>Asks the activation service whether this step's module is activated.</summary>
  Public Overridable Function IsActivated(ByVal StepAssembly As System.Reflection.Assembly) As Boolean
    Return TORTERIO.TORTERIOActivation.ActivationService.IsActivated(TORTERIORegAppName, TORTERIORegAppID)
  End Function

End Class
