' The host's part, as AutoCAD Map 3D would do it: open the drawing named on the command line, run
' the CBOX command of the plug-in, and save the drawing when the window closes.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

Module Program
  Sub Main(args As String())
    Dim doc As New Document(args(0))
    Application.ActiveDocument = doc
    For Each method In GetType(TORTERIO.CBox.CBoxBase).Assembly.GetTypes().SelectMany(Function(t) t.GetMethods())
      Dim command = CType(Attribute.GetCustomAttribute(method, GetType(CommandMethodAttribute)), CommandMethodAttribute)
      If command IsNot Nothing AndAlso command.GlobalName = "CBOX" Then method.Invoke(Activator.CreateInstance(method.DeclaringType), Nothing)
    Next
    doc.Database.Save()
  End Sub
End Module
