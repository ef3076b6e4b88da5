<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Drawings for the tests: written to a new folder and opened as the active document.</summary>
Public Module Drawings

  ''' <summary>
  ''' Each call gets its own folder under the temp path, named from a new GUID, so the export tests
  ''' can count the files there and find only test.dwg before the step runs. The given XML is
  ''' wrapped in a Drawing root before it is written.
  ''' </summary>
  Public Function Open(ByVal Xml As String) As Document
    Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "cbox-" & Guid.NewGuid.ToString("N"))
    IO.Directory.CreateDirectory(folder)
    IO.File.WriteAllText(IO.Path.Combine(folder, "test.dwg"), "<Drawing>" & Xml & "</Drawing>")
    Return Load(IO.Path.Combine(folder, "test.dwg"))
  End Function

  ''' <summary>Opens the file as the active document, with no messages left from before.</summary>
  Public Function Load(ByVal FileName As String) As Document
    Dim doc As New Document(FileName)
    ' The document is made active first and the messages are cleared only after construction, so
    ' anything reported while loading is dropped too and HasMessage sees only what the step under
    ' test reports.
    Application.ActiveDocument = doc
    TORTERIOMessaging.Messages.Clear()
    Return doc
  End Function

  ''' <summary>Saves the drawing and opens it again.</summary>
  Public Function Reopen(ByVal Doc As Document) As Document
    ' Saves back to the same file name, then loads a new Document from it, so callers must go on
    ' with the returned document instead of the old one.
    Doc.Database.Save()
    Return Load(Doc.Database.Filename)
  End Function

  ''' <summary>
  ''' Resolves each model space id to its entity, keeping model space order.
  ''' </summary>
  Public Function Entities(ByVal Doc As Document) As List(Of Entity)
    Return Doc.Database.ModelSpace.Select(Function(id) Doc.Database.GetEntity(id)).ToList
  End Function

  ''' <summary>
  ''' A substring test over every message, so a test can match part of a longer message; case
  ''' counts.
  ''' </summary>
  Public Function HasMessage(ByVal Text As String) As Boolean
    Return TORTERIOMessaging.Messages.Any(Function(m) m.Contains(Text))
  End Function

End Module

' The steps behind the activation check: the tests' own subclasses.
Public Class ActiveCopy : Inherits AcScriptObjects_MapObjectdataCopy
  ''' <summary>
  ''' Ignores the assembly and reports the step as activated; each subclass below repeats this for
  ''' its own step, so the tests run the steps directly.
  ''' </summary>
  Public Overrides Function IsActivated(ByVal StepAssembly As Reflection.Assembly) As Boolean
    Return True
  End Function
End Class
Public Class ActiveExport : Inherits AcScriptObjects_MapObjectdataExport
  Public Overrides Function IsActivated(ByVal StepAssembly As Reflection.Assembly) As Boolean
    Return True
  End Function
End Class
Public Class ActiveExportOleDb : Inherits AcScriptObjects_MapObjectdataExport_OLEDB
  Public Overrides Function IsActivated(ByVal StepAssembly As Reflection.Assembly) As Boolean
    Return True
  End Function
End Class
Public Class ActiveCreate : Inherits AcScriptObjects_MapTopologyCreate
  Public Overrides Function IsActivated(ByVal StepAssembly As Reflection.Assembly) As Boolean
    Return True
  End Function
End Class
Public Class ActiveDelete : Inherits AcScriptObjects_MapTopologyDelete
  Public Overrides Function IsActivated(ByVal StepAssembly As Reflection.Assembly) As Boolean
    Return True
  End Function
End Class
Public Class ActiveExportShp : Inherits AcScriptObjects_MapTopologyExportToSHP
  Public Overrides Function IsActivated(ByVal StepAssembly As Reflection.Assembly) As Boolean
    Return True
  End Function
End Class
Public Class ActiveClip : Inherits AcScriptObjects_MapTopologyOverlayClip
  Public Overrides Function IsActivated(ByVal StepAssembly As Reflection.Assembly) As Boolean
    Return True
  End Function
End Class
Public Class ActiveIdentity : Inherits AcScriptObjects_MapTopologyOverlayIdentity
  Public Overrides Function IsActivated(ByVal StepAssembly As Reflection.Assembly) As Boolean
    Return True
  End Function
End Class
Public Class ActiveUnion : Inherits AcScriptObjects_MapTopologyOverlayUnion
  Public Overrides Function IsActivated(ByVal StepAssembly As Reflection.Assembly) As Boolean
    Return True
  End Function
End Class
