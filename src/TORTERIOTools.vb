Namespace Global.TORTERIO.TORTERIOTools

  ''' <summary>The messages of the steps, kept for the CBox window; some also go to the command line.</summary>
  Public NotInheritable Class TORTERIOMessaging

    Public Enum MsgTypes
      Undefined
      Err
      Success
      All
      ShowAllwaysInAcad
    End Enum

    Public Shared ReadOnly Property Messages As New List(Of String)

    ''' <summary>
    ''' Keeps the message (with the exception's text). Errors, All and ShowAllwaysInAcad, or
    ''' ShowInAcad True, also write it to the command line. Tag is kept with nothing else.
    ''' </summary>
    Public Shared Sub MessageAdd2(ByVal Message As String, Optional ByVal Ex As Exception = Nothing,
                                  Optional ByVal MsgType As MsgTypes = MsgTypes.Undefined,
                                  Optional ByVal ShowInAcad As Boolean = False, Optional ByVal Tag As Object = Nothing)
      If Ex IsNot Nothing Then Message &= " (" & Ex.Message & If(Ex.InnerException Is Nothing, "", ": " & Ex.InnerException.Message) & ")"
      Messages.Add(Message)
      If ShowInAcad OrElse MsgType = MsgTypes.Err OrElse MsgType = MsgTypes.All OrElse MsgType = MsgTypes.ShowAllwaysInAcad Then
        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(Message, True, False, False)
      End If
    End Sub

  End Class

End Namespace
