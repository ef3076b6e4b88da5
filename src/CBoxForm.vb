Imports System.Windows.Forms
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

''' <summary>Opens the CBox window on the active document.</summary>
Public Class CBoxCommands
  ''' <summary>
  ''' The host finds this method by its global name and calls it on an instance made by
  ''' Activator.CreateInstance, so the class needs a parameterless constructor.
  ''' </summary>
  <CommandMethod("CBOX")>
  Public Sub CBox()
    Using window As New Forms.CBoxForm(TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current)
      window.ShowDialog()
    End Using
  End Sub
End Class

Namespace Forms

  ''' <summary>
  ''' The CBox window: the enabled steps of this assembly in a combo box, the chosen step's
  ''' description and properties, a run button and the messages of the steps.
  ''' </summary>
  Public Class CBoxForm
    Inherits Form

    Private ReadOnly document As Document
    Public ReadOnly StepList As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Top, .FormattingEnabled = True}
    Public ReadOnly DescriptionLabel As New Label With {.Dock = DockStyle.Top, .Height = 48}
    Public ReadOnly Grid As New PropertyGrid With {.Dock = DockStyle.Fill}
    Public ReadOnly RunButton As New Button With {.Text = "Ausführen / Run", .Dock = DockStyle.Bottom}
    Public ReadOnly MessageList As New ListBox With {.Dock = DockStyle.Bottom, .Height = 120}

    Public Sub New(ByVal AcadDoc As Document)
      document = AcadDoc
      Text = "CBox"
      Width = 520
      Height = 640
      ' Each concrete CBoxBase subclass in this assembly is created through its parameterless
      ' constructor, and a step without one makes this constructor throw; only steps with
      ' AcScriptItemEnabled True are listed.
      For Each stepType As Type In GetType(CBoxBase).Assembly.GetTypes()
        If stepType.IsSubclassOf(GetType(CBoxBase)) AndAlso Not stepType.IsAbstract Then
          Dim scriptStep As CBoxBase = CType(Activator.CreateInstance(stepType), CBoxBase)
          If scriptStep.AcScriptItemEnabled Then StepList.Items.Add(scriptStep)
        End If
      Next
      ' The items are step objects, so this handler builds the shown text, e.g. "GIS functions -
      ' Export"; it takes effect only because FormattingEnabled is True.
      AddHandler StepList.Format, Sub(sender, e) e.Value = CType(e.ListItem, CBoxBase).AcScriptItemGroupName & " - " & CType(e.ListItem, CBoxBase).AcScriptItemName
      AddHandler StepList.SelectedIndexChanged, AddressOf showStep
      AddHandler RunButton.Click, Sub(sender, e) RunSelected()
      ' Docking is laid out from the last control back to the first, so Grid, added first, fills
      ' only the space the docked controls leave.
      Controls.AddRange({Grid, DescriptionLabel, StepList, RunButton, MessageList})
      showMessages()
    End Sub

    ''' <summary>
    ''' The grid edits the chosen step object itself, so values changed there are the ones
    ''' RunSelected uses.
    ''' </summary>
    Private Sub showStep(sender As Object, e As EventArgs)
      Dim scriptStep As CBoxBase = CType(StepList.SelectedItem, CBoxBase)
      Grid.SelectedObject = scriptStep
      ' VB treats Nothing as equal to "", so an empty or Nothing missingBaseSoftwareName adds no
      ' Requires line.
      DescriptionLabel.Text = scriptStep.AcScriptItemDescriptionsLong() &
        If(scriptStep.missingBaseSoftwareName <> "", vbCrLf & "Benötigt / Requires: " & scriptStep.missingBaseSoftwareName, "")
    End Sub

    Private Sub showMessages()
      MessageList.Items.Clear()
      MessageList.Items.AddRange(TORTERIOMessaging.Messages.ToArray)
    End Sub

    ''' <summary>Runs the chosen step on the document and tells whether it succeeded.</summary>
    Public Function RunSelected() As Boolean
      Dim scriptStep As CBoxBase = CType(StepList.SelectedItem, CBoxBase)
      If scriptStep Is Nothing Then Return False
      ' AndAlso runs executeFunction only after initAssembly succeeds; either one returning False
      ' counts as failed.
      Dim succeeded As Boolean = scriptStep.initAssembly(IO.Path.GetDirectoryName(GetType(CBoxBase).Assembly.Location)) AndAlso
        scriptStep.executeFunction(document)
      TORTERIOMessaging.MessageAdd2(scriptStep.AcScriptItemName & ": " & If(succeeded, "erfolgreich / succeeded", "fehlgeschlagen / failed"))
      ' Messages is shared, so the rebuilt list also shows what the step itself added.
      showMessages()
      Return succeeded
    End Function

  End Class

End Namespace
