' Stand-in for the activation (licence) service that CBoxBase.IsActivated asks. The real service
' can't be had here, so this one refuses every module: no key, setting or date passes it.
Namespace Global.TORTERIO.TORTERIOActivation

  Public NotInheritable Class ActivationService
    Public Shared Function IsActivated(regAppName As String, regAppId As String) As Boolean
      Return False
    End Function
  End Class

End Namespace
