' Stand-in for the OLE DB provider, which Mono lacks (its OleDbConnection throws "OleDb is not
' implemented."). Compiled into TORTERIO.CBox.dll off Windows only, it takes the place of the
' System.Data.OleDb members that the OLEDB export calls and hands them on to MariaDB through
' MySqlConnector. The connection string's Provider= part is dropped, the rest goes on as it is.
Imports MySqlConnector

Namespace Global.System.Data.OleDb

  Public Class OleDbConnection
    Implements IDisposable

    Friend ReadOnly Inner As MySqlConnection

    Public Sub New(connectionString As String)
      Inner = New MySqlConnection(String.Join(";", connectionString.Split(";"c).Where(
        Function(part) Not part.Trim.StartsWith("Provider=", StringComparison.OrdinalIgnoreCase))))
    End Sub

    Public ReadOnly Property State As ConnectionState
      Get
        Return Inner.State
      End Get
    End Property

    Public Sub Open()
      Inner.Open()
    End Sub

    Public Sub Close()
      Inner.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Inner.Dispose()
    End Sub

    ''' <summary>The tables of the connection's own database, in a TABLE_NAME column.</summary>
    Public Function GetSchema(collectionName As String, restrictionValues As String()) As DataTable
      Dim schema As DataTable = Inner.GetSchema(collectionName)
      For Each row As DataRow In schema.Rows.Cast(Of DataRow).ToList
        If row("TABLE_SCHEMA").ToString <> Inner.Database Then schema.Rows.Remove(row)
      Next
      Return schema
    End Function
  End Class

  Public Class OleDbParameterCollection
    Private ReadOnly inner As MySqlParameterCollection
    Friend Sub New(inner As MySqlParameterCollection)
      Me.inner = inner
    End Sub
    Public Sub AddWithValue(parameterName As String, value As Object)
      inner.AddWithValue(parameterName, value)
    End Sub
  End Class

  Public Class OleDbCommand
    Implements IDisposable

    Private ReadOnly inner As MySqlCommand

    Public Sub New(commandText As String, connection As OleDbConnection)
      inner = New MySqlCommand(commandText, connection.Inner)
      Parameters = New OleDbParameterCollection(inner.Parameters)
    End Sub

    Public ReadOnly Property Parameters As OleDbParameterCollection

    Public Function ExecuteNonQuery() As Integer
      Return inner.ExecuteNonQuery()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
      inner.Dispose()
    End Sub
  End Class

  Public Class OleDbCommandBuilder
    Implements IDisposable

    Public Function QuoteIdentifier(unquotedIdentifier As String, connection As OleDbConnection) As String
      Return "`" & unquotedIdentifier.Replace("`", "``") & "`"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

End Namespace
