Imports Telroro.ERP.Financials.Enums

''' <summary>
''' Does the test runner's part: a session, a heap shared between the steps, and each action
''' created with its parameters and run through ICommand.Execute.
''' </summary>
Module Program
  ''' <summary>
  ''' The session holds one open connection to an in-memory SQLite database. The schema and rows
  ''' exist only on that connection, so every step here must share this session.
  ''' </summary>
  Private ReadOnly session As New ESSession("Data Source=:memory:")
  ''' <summary>
  ''' Steps pass values to one another through this heap. The time stored under "startTime" is read
  ''' by a later check, and RunStep stores each failure here as "expectedException".
  ''' </summary>
  Private ReadOnly heap As New Dictionary(Of String, Object)

  Sub Main()
    ' The schema script must run before any insert. The empty Hashtable binds no parameters.
    session.ExecuteSQLScalar(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "schema.sql")), New Hashtable())
    ' ExecuteSQLScalar binds each key as @key. This table ignores key case, so "gid" feeds @gid.
    Dim document As Hashtable = ESResMngr.CreateCIHashTable()
    document("gid") = Guid.NewGuid()
    ' DocumentClass is a Long enum, and Cash is its first member, so this stores 0.
    document("class") = CLng(DocumentClass.Cash)
    document("code") = "CASH-001"
    ' The matching row in ESFIDocumentCash is what MarkDocAsPrinted later updates. Without it,
    ' that update changes no row and throws InvalidOperationException.
    session.ExecuteSQLScalar("INSERT INTO ESFIDocumentDirectory VALUES (@gid, @class, @code); INSERT INTO ESFIDocumentCash (GID) VALUES (@gid)", document)

    Dim contextDataSet As New DataSet()
    Dim table As DataTable = contextDataSet.Tables.Add("Document")
    table.Columns.Add("ID", GetType(Integer))
    table.Columns.Add("Code", GetType(String))
    table.Columns.Add("Amount", GetType(Decimal))
    ' The document steps find the GID through the name "documentGID".
    heap("documentGID") = document("gid")
    heap("contextDataSet") = contextDataSet
    heap("contextRow") = table.Rows.Add(1, "CASH-001", 12.5D)

    RunStep("SetTimeInHeap", New Common.SetTimeInHeap(session, heap, MakeParams("variableName", "startTime")))
    RunStep("Sleep", New Common.Sleep(session, heap, MakeParams("sleepTimeInMilliSeconds", "100")))
    RunStep("CheckVariableValue", New Checks.CheckVariableValue(session, heap, MakeParams("variableName", "startTime", "operator", ">", "variableValue", "0")))
    RunStep("CheckColumnValue", New Checks.CheckColumnValue(session, heap, MakeParams("columnName", "Code", "columnValue", "CASH-001")))
    RunStep("CheckDataSetColumnValues", New Checks.CheckDataSetColumnValues(session, heap, MakeParams("expectedDataSet",
            "<NewDataSet><Document><ID>1</ID><Code>CASH-001</Code><Amount>12.5</Amount></Document></NewDataSet>")))
    ' The row's Amount is 12.5, so this step fails on purpose. RunStep then stores its exception
    ' for the next step.
    RunStep("CheckColumnValue (Amount 99, fails)", New Checks.CheckColumnValue(session, heap, MakeParams("columnName", "Amount", "columnValue", "99")))
    ' This must come right after the failing step, because RunStep keeps only the latest stored
    ' exception.
    RunStep("CheckExceptionMessage", New Checks.CheckExceptionMessage(session, heap, MakeParams("message", "Expected: 99")))
    RunStep("MarkDocumentAsPrinted", New FI.MarkDocumentAsPrinted(session, heap, MakeParams("variableName", "documentGID")))
    ' The flag prints 1 here and 0 after the next step.
    Console.WriteLine("  printed flag: {0}", session.ExecuteSQLScalar("SELECT Printed FROM ESFIDocumentCash WHERE GID=@gid", document))
    RunStep("MarkDocumentAsNotPrinted", New FI.MarkDocumentAsNotPrinted(session, heap, MakeParams("variableName", "documentGID")))
    Console.WriteLine("  printed flag: {0}", session.ExecuteSQLScalar("SELECT Printed FROM ESFIDocumentCash WHERE GID=@gid", document))
  End Sub

  ''' <summary>
  ''' Names sit at even positions and each value follows its name.
  ''' </summary>
  Private Function MakeParams(ByVal ParamArray namesAndValues() As String) As List(Of Param)
    Dim params As New List(Of Param)
    For i As Integer = 0 To namesAndValues.Length - 1 Step 2
      params.Add(New Param With {.ParamName = namesAndValues(i), .ParamValue = namesAndValues(i + 1)})
    Next
    Return params
  End Function

  ''' <summary>Runs one step; a failure is printed and stored in the heap as "expectedException".</summary>
  Private Sub RunStep(ByVal name As String, ByVal command As ICommand)
    ' Only Execute is called; none of the other ICommand members are.
    Try
      command.Execute()
      Console.WriteLine("{0}: passed", name)
    Catch ex As Exception
      ' This replaces any earlier stored exception.
      heap("expectedException") = ex
      ' The message is trimmed and newlines are turned into spaces so that each step prints on one
      ' line.
      Console.WriteLine("{0}: failed: {1}", name, ex.Message.Trim().Replace(Environment.NewLine, " "))
    End Try
  End Sub
End Module
