Imports TORTERIO.CBox.Forms

''' <summary>
''' Tests the main form on an empty drawing. It lists nine steps in one group and binds the selected
''' step to the property grid. Running the selected delete step fails at the module activation
''' check, which both raises a message and adds a failed entry to the form's message list.
''' </summary>
Public Class WindowTests

  <Fact>
  Public Sub WindowListsTheNineStepsAndStopsAtTheActivationCheck()
    Dim doc As Document = Drawings.Open("<Layer name=""TOPO"" color=""1""/>")
    Using window As New CBoxForm(doc)
      Dim steps As List(Of CBoxBase) = window.StepList.Items.Cast(Of CBoxBase).ToList
      Assert.Equal(9, steps.Count)
      Assert.All(steps, Sub(s) Assert.Equal(CBoxToolsCAD.CBoxConstants.CBoxGroupName_GISDIV(CBoxBase.LanguageCodeAsInt), s.AcScriptItemGroupName))
      window.StepList.SelectedItem = steps.First(Function(s) TypeOf s Is AcScriptObjects_MapTopologyDelete)
      Assert.Same(window.StepList.SelectedItem, window.Grid.SelectedObject)

      Assert.False(window.RunSelected())
      Assert.True(HasMessage("Modul nicht aktiviert (CBox_Map3D_Basic/TORTERIO.CBox)") OrElse HasMessage("Module not activated (CBox_Map3D_Basic/TORTERIO.CBox)"))
      Assert.Contains(window.MessageList.Items.Cast(Of String), Function(m) m.Contains("fehlgeschlagen / failed"))
    End Using
  End Sub

End Class
