Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms

Namespace CBoxToolsCAD

  Public NotInheritable Class CBoxConstants
    ''' <summary>The GIS group's name, German and English, indexed by CBoxBase.LanguageCodeAsInt.</summary>
    Public Shared ReadOnly CBoxGroupName_GISDIV As String() = {"GIS-Funktionen", "GIS functions"}
  End Class

  Public NotInheritable Class CBoxTypeConverters

    ''' <summary>Picks a shapefile in a modal file dialog; cancel keeps the old value.</summary>
    Public Class FileSelectTypeEditor_SHP_OPEN
      Inherits UITypeEditor

      Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.Modal
      End Function

      Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
        Using dialog As New OpenFileDialog With {.Filter = "SHP (*.shp)|*.shp", .CheckFileExists = False, .FileName = CStr(value)}
          If dialog.ShowDialog() = DialogResult.OK Then Return dialog.FileName
        End Using
        Return value
      End Function
    End Class

  End Class

End Namespace
