' Stand-in for the ERP host: a session on a SQLite database, with the context that carries its
' connection, a case-insensitive hashtable for SQL parameters and the factory of its services.
Imports Microsoft.Data.Sqlite

Namespace Telroro.Framework.Platform
  Public Class ESSessionContext
    Public Sub New(ByVal theConnection As SqliteConnection)
      Connection = theConnection
    End Sub

    Public ReadOnly Property Connection As SqliteConnection
  End Class

  Public Class ESSession
    Public Sub New(ByVal connectionString As String)
      Dim connection As New SqliteConnection(connectionString)
      connection.Open()
      SessionCtx = New ESSessionContext(connection)
    End Sub

    Public ReadOnly Property SessionCtx As ESSessionContext

    ''' <summary>Runs sql with each entry of parameters bound as @key.</summary>
    Public Function ExecuteSQLScalar(ByVal sql As String, ByVal parameters As Hashtable) As Object
      Using command As SqliteCommand = SessionCtx.Connection.CreateCommand()
        command.CommandText = sql
        For Each entry As DictionaryEntry In parameters
          command.Parameters.AddWithValue("@" & CStr(entry.Key), entry.Value)
        Next
        Return command.ExecuteScalar()
      End Using
    End Function
  End Class

  Public NotInheritable Class ESResMngr
    Public Shared Function CreateCIHashTable() As Hashtable
      Return New Hashtable(StringComparer.OrdinalIgnoreCase)
    End Function
  End Class

  Public NotInheritable Class ESProxySession
    Public Shared Function ESInstanceType(ByVal typeName As String) As Object
      Return Activator.CreateInstance(Type.GetType(typeName, True))
    End Function
  End Class
End Namespace
