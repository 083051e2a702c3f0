' Stand-in for the ERP host: its transactional services and the document enum that the actions use.
Imports Microsoft.Data.Sqlite
Imports Telroro.Framework.Platform

Namespace Telroro.ERP.Financials.Enums
  Public Enum DocumentClass As Long
    Cash
    Stock
    Trade
    Adjustment
  End Enum
End Namespace

Namespace Telroro.Framework.BLL
  Public Class ESTransactionalService
    Implements IDisposable

    Public Property ESSessionCtx As ESSessionContext

    Public Sub Dispose() Implements IDisposable.Dispose
      ESSessionCtx = Nothing
    End Sub
  End Class
End Namespace

Namespace Telroro.ERP.Financials.DS
  Public Class DocumentCancelActionService
    Inherits Telroro.Framework.BLL.ESTransactionalService

    ''' <summary>Sets the printed flag (1 printed, 0 not) of the document's row in tableName.</summary>
    Public Sub MarkDocAsPrinted(ByVal documentGID As Guid, ByVal tableName As String, ByVal code As String, ByVal printed As Integer)
      Using command As SqliteCommand = ESSessionCtx.Connection.CreateCommand()
        command.CommandText = "UPDATE " & tableName & " SET Printed=@printed WHERE GID=@documentGID"
        command.Parameters.AddWithValue("@printed", printed)
        command.Parameters.AddWithValue("@documentGID", documentGID)
        If command.ExecuteNonQuery() = 0 Then
          Throw New InvalidOperationException(String.Format("Document {0} has no row in {1}.", code, tableName))
        End If
      End Using
    End Sub
  End Class
End Namespace
