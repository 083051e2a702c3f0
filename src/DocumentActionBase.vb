' Adds document lookups for test steps. Given a document's GID, it reads the document's class and
' code from ESFIDocumentDirectory through the session. It also maps a class to the name of that
' class's document data table. Lookups that find nothing fail the running test through NUnit
' assertions.
Imports Telroro.Framework.Platform
Imports Telroro.Framework.Platform.DevPatterns
Imports Telroro.BusinessObject.ISUD
Imports Telroro.BusinessRules.BE
Imports Telroro.ERP.Financials.ISUD
Imports Telroro.ERP.Financials
Imports Telroro.ERP.Financials.VO
Imports Telroro.ERP.Financials.Enums
Imports NUnit.Framework

Public MustInherit Class DocumentActionBase
  Inherits ActionBase

  Public Sub New(ByVal theSession As ESSession, _
                 ByVal theHeap As IDictionary(Of String, Object), _
                 ByVal theParams As ICollection(Of Param))
    MyBase.New(theSession, theHeap, theParams)
  End Sub

  Protected Function GetDocumentClass(ByVal documentGID As Guid) As DocumentClass
    Dim h As Hashtable = ESResMngr.CreateCIHashTable()
    h.Add("documentGID", documentGID)
    Return DirectCast( _
          session.ExecuteSQLScalar( _
          "SELECT DocumentClass FROM ESFIDocumentDirectory WHERE fDocumentGID=@documentGID", _
          h), DocumentClass)
  End Function

  Protected Function GetDocumentDataTableName(ByVal documentGID As Guid) As String
    Return GetDocumentDataTableName(GetDocumentClass(documentGID))
  End Function
  ''' <summary>
  ''' Only the four listed classes map to a table. Any other class fails the test, and because
  ''' Assert.Fail throws, the empty-string return is not reached.
  ''' </summary>
  Protected Function GetDocumentDataTableName(ByVal docClass As DocumentClass) As String
    Select Case docClass
      Case DocumentClass.Cash
        Return "ESFIDocumentCash"
      Case DocumentClass.Stock
        Return "ESFIDocumentStock"
      Case DocumentClass.Trade
        Return "ESFIDocumentTrade"
      Case DocumentClass.Adjustment
        Return "ESFIDocumentAdjustment"
      Case Else
        Assert.Fail("Unsupported document class")
    End Select
    Return String.Empty
  End Function

  Protected Function GetDocumentCode(ByVal documentGID As Guid) As String
    Dim h As Hashtable = ESResMngr.CreateCIHashTable()
    h.Add("documentGID", documentGID)
    Dim adCodeCandidate As Object = session.ExecuteSQLScalar( _
          "SELECT ADCode FROM ESFIDocumentDirectory WHERE fDocumentGID=@documentGID", _
          h)
    ' A missing directory row (Nothing) and a null ADCode (DBNull) both fail the test, with the
    ' GID in the message.
    If adCodeCandidate Is Nothing OrElse adCodeCandidate.Equals(DBNull.Value) Then
      Assert.Fail("Document code of document with GID {0} was not found", documentGID)
    End If
    Return CStr(adCodeCandidate)
  End Function
End Class
