Imports Telroro.ERP.Financials.Enums
Imports Telroro.Tests.Actions.FI

Public Class DocumentTests
  Private session As ESSession
  Private heap As Dictionary(Of String, Object)

  <SetUp>
  Public Sub SetUp()
    ' Each test gets a fresh in-memory database, so no rows carry over between tests.
    session = NewSession()
    heap = New Dictionary(Of String, Object)
  End Sub

  ''' <summary>Adds a document to the directory and its class's table, and puts its GID in the heap.</summary>
  Private Sub AddDocument(ByVal docClass As Long, ByVal code As Object, ByVal tableName As String)
    Dim values As Hashtable = ESResMngr.CreateCIHashTable()
    values("gid") = Guid.NewGuid()
    values("class") = docClass
    values("code") = code
    ' The class goes into the directory and the row into the given table. The tests show the
    ' action choosing its table from that class, such as Trade leading to ESFIDocumentTrade.
    session.ExecuteSQLScalar("INSERT INTO ESFIDocumentDirectory VALUES (@gid, @class, @code); INSERT INTO " & tableName & " (GID) VALUES (@gid)", values)
    ' The heap's "document" entry is what variableName points to. Each call replaces it.
    heap("document") = values("gid")
  End Sub

  Private Function Printed(ByVal tableName As String) As Long
    Dim values As Hashtable = ESResMngr.CreateCIHashTable()
    values("gid") = heap("document")
    ' CLng turns the scalar result from SQLite into a Long.
    Return CLng(session.ExecuteSQLScalar("SELECT Printed FROM " & tableName & " WHERE GID=@gid", values))
  End Function

  <Test>
  Public Sub MarkDocumentAsPrintedSetsTheFlagInItsClassTable()
    AddDocument(DocumentClass.Trade, "TR-1", "ESFIDocumentTrade")
    Run(New MarkDocumentAsPrinted(session, heap, MakeParams("variableName", "document")))
    Assert.AreEqual(1, Printed("ESFIDocumentTrade"))
  End Sub

  <Test>
  Public Sub MarkDocumentAsNotPrintedClearsTheFlag()
    AddDocument(DocumentClass.Adjustment, "AD-1", "ESFIDocumentAdjustment")
    ' The flag is set first so that the action has something to clear.
    session.ExecuteSQLScalar("UPDATE ESFIDocumentAdjustment SET Printed=1", New Hashtable())
    Run(New MarkDocumentAsNotPrinted(session, heap, MakeParams("variableName", "document")))
    Assert.AreEqual(0, Printed("ESFIDocumentAdjustment"))
  End Sub

  <Test>
  Public Sub AnUnsupportedClassOrAMissingCodeFails()
    ' 99 matches no DocumentClass member, so the action fails with an assertion before any update.
    AddDocument(99, "X-1", "ESFIDocumentCash")
    Dim unsupported = Assert.Throws(Of AssertionException)(Sub() Run(New MarkDocumentAsPrinted(session, heap, MakeParams("variableName", "document"))))
    StringAssert.Contains("Unsupported document class", unsupported.Message)
    ' The heap now holds this second document. Its DBNull code yields a "was not found" assertion.
    AddDocument(DocumentClass.Cash, DBNull.Value, "ESFIDocumentCash")
    Dim noCode = Assert.Throws(Of AssertionException)(Sub() Run(New MarkDocumentAsNotPrinted(session, heap, MakeParams("variableName", "document"))))
    StringAssert.Contains("was not found", noCode.Message)
  End Sub

  <Test>
  Public Sub ASessionInTheHeapReplacesTheOnePassedIn()
    AddDocument(DocumentClass.Stock, "ST-1", "ESFIDocumentStock")
    ' The heap's "session" entry is used in place of the Nothing passed to the constructor.
    heap("session") = session
    Run(New MarkDocumentAsPrinted(Nothing, heap, MakeParams("variableName", "document")))
    Assert.AreEqual(1, Printed("ESFIDocumentStock"))
  End Sub
End Class
