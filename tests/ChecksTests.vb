Imports Telroro.Tests.Actions.Checks

''' <summary>
''' Runs CheckColumnValue against a DataSet with a Header parent table and a Line child table. It
''' covers a column of the context row, the parent row, another table's row found by a key in the
''' heap, and an expected value taken from the heap.
''' </summary>
Public Class CheckColumnValueTests
  Private Shared ReadOnly LineGuid As Guid = Guid.NewGuid()
  Private heap As Dictionary(Of String, Object)
  Private headerRow As DataRow
  Private lineRow As DataRow

  <SetUp>
  Public Sub SetUp()
    Dim data As New DataSet()
    Dim header As DataTable = data.Tables.Add("Header")
    header.Columns.Add("ID", GetType(Integer))
    header.Columns.Add("Code", GetType(String))
    header.PrimaryKey = {header.Columns("ID")}
    Dim line As DataTable = data.Tables.Add("Line")
    line.Columns.Add("ID", GetType(Integer))
    line.Columns.Add("HeaderID", GetType(Integer))
    line.Columns.Add("Qty", GetType(Decimal))
    line.Columns.Add("G", GetType(Guid))
    line.PrimaryKey = {line.Columns("ID")}
    ' The relation is not named after either table. The parent-row test therefore shows that the
    ' parent is reached by the table name "Header".
    data.Relations.Add("FK_Header_Line", header.Columns("ID"), line.Columns("HeaderID"))
    headerRow = header.Rows.Add(1, "H1")
    ' This header row has a DBNull Code, which the empty-value test reads.
    header.Rows.Add(2, DBNull.Value)
    lineRow = line.Rows.Add(10, 1, 2D, LineGuid)
    ' The check reads the data from "contextDataSet" and the current row from "contextRow".
    heap = New Dictionary(Of String, Object) From {{"contextDataSet", data}, {"contextRow", lineRow}}
  End Sub

  Private Sub Check(ByVal ParamArray namesAndValues() As Object)
    Run(New CheckColumnValue(Nothing, heap, MakeParams(namesAndValues)))
  End Sub

  <Test>
  Public Sub ChecksAColumnOfTheContextRow()
    ' Qty is the Decimal 2 and the text "2" passes, so the expected text is compared after
    ' conversion to the column's type. A wrong value raises NUnit's AssertionException.
    Check("columnName", "Qty", "columnValue", "2")
    Assert.Throws(Of AssertionException)(Sub() Check("columnName", "Qty", "columnValue", "3"))
    Check("columnName", "G", "columnValue", LineGuid.ToString())
    Assert.Throws(Of AssertionException)(Sub() Check("columnName", "G", "columnValue", Guid.NewGuid().ToString()))
  End Sub

  <Test>
  Public Sub ChecksTheParentRowThroughARelationNamedOtherThanItsTable()
    ' The context row belongs to Line, so naming Header reads its parent row through the relation:
    ' ID 1, Code "H1".
    Check("tableName", "Header", "columnName", "Code", "columnValue", "H1")
    Assert.Throws(Of AssertionException)(Sub() Check("tableName", "Header", "columnName", "Code", "columnValue", "H2"))
  End Sub

  <Test>
  Public Sub FindsTheRowOfAnotherTableByTheKeyInTheHeap()
    ' Line is not a parent of this header row, so the Line row has to be found by primary key.
    ' That key is taken from the heap variable that variableName names, here 10.
    heap("contextRow") = headerRow
    heap("lineID") = 10
    Check("tableName", "Line", "variableName", "lineID", "columnName", "Qty", "columnValue", "2")
    ' A missing variableName, a heap variable that does not exist, and a key with no row each
    ' raise ApplicationException rather than AssertionException. This keeps setup errors apart
    ' from value mismatches.
    Dim missingName = Assert.Throws(Of ApplicationException)(Sub() Check("tableName", "Line", "columnName", "Qty"))
    StringAssert.Contains("has not been given", missingName.Message)
    Dim notInHeap = Assert.Throws(Of ApplicationException)(Sub() Check("tableName", "Line", "variableName", "absent", "columnName", "Qty"))
    StringAssert.Contains("Failed to find variable ""absent""", notInHeap.Message)
    ' No Line row has ID 99, and the message quotes that key.
    heap("lineID") = 99
    Dim noRow = Assert.Throws(Of ApplicationException)(Sub() Check("tableName", "Line", "variableName", "lineID", "columnName", "Qty"))
    StringAssert.Contains("Failed to find context row with key 99", noRow.Message)
  End Sub

  <Test>
  Public Sub TakesTheExpectedValueFromTheHeapAndAnEmptyOneAsDBNullOrEmptyString()
    heap("expected") = "H1"
    heap("headerID") = 2
    heap("contextRow") = headerRow
    ' variableNameForValue takes the expected value, "H1", from the heap instead of from
    ' columnValue.
    Check("columnName", "Code", "variableNameForValue", "expected")
    ' With tableName and variableName given, the row is found by key, so the check runs without
    ' any context row.
    heap("contextRow") = Nothing
    ' Header 2's Code is DBNull, and by default an empty columnValue matches it. With
    ' treatEmptyColumnValueAsEmptyString the expected value becomes "". That does not equal
    ' DBNull, so the check fails even though no columnValue is given.
    Check("tableName", "Header", "variableName", "headerID", "columnName", "Code", "columnValue", "")
    Assert.Throws(Of AssertionException)(Sub() Check("tableName", "Header", "variableName", "headerID", "columnName", "Code", "treatEmptyColumnValueAsEmptyString", "true"))
  End Sub
End Class

''' <summary>
''' Compares an expected DataSet, given as XML, with the heap's "contextDataSet" table by table and
''' row by row.
''' </summary>
Public Class CheckDataSetColumnValuesTests
  Private Shared ReadOnly SomeGuid As Guid = Guid.NewGuid()
  Private heap As Dictionary(Of String, Object)

  <SetUp>
  Public Sub SetUp()
    Dim data As New DataSet()
    Dim table As DataTable = data.Tables.Add("T")
    table.Columns.Add("ID", GetType(Integer))
    table.Columns.Add("Name", GetType(String))
    table.Columns.Add("Amount", GetType(Decimal))
    table.Columns.Add("Done", GetType(Byte))
    table.Columns.Add("G", GetType(Guid))
    table.Columns.Add("At", GetType(DateTime))
    table.Rows.Add(1, "a", 1.5D, 1, SomeGuid, New DateTime(2000, 1, 31))
    ' Row 2 has a DBNull Amount and Done 0. Both rows share the same G and At values.
    table.Rows.Add(2, "b", DBNull.Value, 0, SomeGuid, New DateTime(2000, 1, 31))
    heap = New Dictionary(Of String, Object) From {{"contextDataSet", data}}
  End Sub

  Private Sub Check(ByVal secondRow As String, ByVal ParamArray flags() As Object)
    ' The expected XML has an Other column and a U table that the DataSet lacks. The passing cases
    ' show that both are ignored. The first row's "TRUE" matches the Byte 1.
    Dim xml As String = "<NewDataSet><T><ID>1</ID><Name>a</Name><Amount>1.5</Amount><Done>TRUE</Done><Other>x</Other></T>" &
                        "<T>" & secondRow & "</T><U><ID>5</ID></U></NewDataSet>"
    Run(New CheckDataSetColumnValues(Nothing, heap, MakeParams(New Object() {"expectedDataSet", xml}.Concat(flags).ToArray())))
  End Sub

  <Test>
  Public Sub ComparesTablesRowByRowAndNamesTheDifference()
    ' Amount, G and At are left out of the expected row and the row still passes, so left-out
    ' columns are not compared. "false" matches Done 0.
    Check("<ID>2</ID><Name>b</Name><Done>false</Done>")
    ' An empty Amount element matches DBNull.
    Check("<ID>2</ID><Name>b</Name><Amount></Amount><Done>0</Done>")
    ' "c" differs from the row's "b". The failure is an ApplicationException that names the table,
    ' row and column, but not the values.
    Dim failure = Assert.Throws(Of ApplicationException)(Sub() Check("<ID>2</ID><Name>c</Name>"))
    Assert.AreEqual("Value differentiation: Table:T Row:2 Column:Name", failure.Message)
    ' Name is left out here, but Amount 3 differs from DBNull, so the row still fails.
    Assert.Throws(Of ApplicationException)(Sub() Check("<ID>2</ID><Amount>3</Amount>"))
  End Sub

  <Test>
  Public Sub ExcludeFlagsSkipGuidAndDateColumns()
    ' G gets a new Guid and At a different date, so both differ from the table.
    Dim otherValues As String = "<ID>2</ID><Name>b</Name><Done>0</Done><G>" & Guid.NewGuid().ToString() & "</G><At>2001-02-03T00:00:00</At>"
    ' Excluding only one of the two types still fails on the other.
    Assert.Throws(Of ApplicationException)(Sub() Check(otherValues, "excludeGuidTypeColumns", "true"))
    Assert.Throws(Of ApplicationException)(Sub() Check(otherValues, "excludeDateTypeColumns", "true"))
    Check(otherValues, "excludeGuidTypeColumns", "true", "excludeDateTypeColumns", "true")
    ' excludeDateTimeTypeColumns does for the DateTime column what excludeDateTypeColumns does.
    Check(otherValues, "excludeGuidTypeColumns", "true", "excludeDateTimeTypeColumns", "true")
  End Sub
End Class

Public Class CheckExceptionMessageTests
  <Test>
  Public Sub LooksForTheMessageInTheChainElseRethrowsTheStoredException()
    ' "inner cause" appears only in the InnerException, so a pass shows the search walks the
    ' exception chain.
    Dim stored As New ApplicationException("outer", New InvalidOperationException("inner cause"))
    Dim heap As New Dictionary(Of String, Object) From {{"expectedException", stored}}
    Run(New CheckExceptionMessage(Nothing, heap, MakeParams("message", "inner cause")))
    ' When the message is not found, the stored exception itself is rethrown, which AreSame
    ' confirms.
    Dim rethrown = Assert.Throws(Of ApplicationException)(Sub() Run(New CheckExceptionMessage(Nothing, heap, MakeParams("message", "absent"))))
    Assert.AreSame(stored, rethrown)
    heap.Clear()
    ' With nothing under "expectedException", the check fails with its own ApplicationException.
    Dim missing = Assert.Throws(Of ApplicationException)(Sub() Run(New CheckExceptionMessage(Nothing, heap, MakeParams("message", "outer"))))
    Assert.AreEqual("Expected exception was not found in heap.", missing.Message)
  End Sub
End Class

Public Class CheckVariableValueTests
  Private Shared ReadOnly SomeGuid As Guid = Guid.NewGuid()
  ''' <summary>
  ''' The heap holds a Long, a DateTime, a DBNull and a Guid, so each comparison converts the
  ''' expected text to the type of the value in the heap.
  ''' </summary>
  Private ReadOnly heap As New Dictionary(Of String, Object) From {{"count", 5L}, {"when", New DateTime(2000, 1, 31)}, {"nothing", DBNull.Value}, {"id", SomeGuid}}

  Private Sub Check(ByVal name As String, ByVal theOperator As String, ByVal value As String)
    Run(New CheckVariableValue(Nothing, heap, MakeParams("variableName", name, "operator", theOperator, "variableValue", value)))
  End Sub

  <Test>
  Public Sub ComparesTheActualValueOnTheLeftWithEachOperator()
    ' An empty operator means equality.
    Check("count", "", "5")
    ' The heap value is on the left, so this checks that 5 < 6.
    Check("count", "<", "6")
    Check("count", "<=", "5")
    Check("count", ">", "4")
    Check("count", ">=", "5")
    ' The text is parsed as a date, and 31 January comes before 1 February.
    Check("when", "<", "2000-02-01")
    Check("id", "=", SomeGuid.ToString())
    Assert.Throws(Of AssertionException)(Sub() Check("id", "=", Guid.NewGuid().ToString()))
    Assert.Throws(Of AssertionException)(Sub() Check("count", "=", "6"))
    Assert.Throws(Of AssertionException)(Sub() Check("count", "<", "5"))
    Assert.Throws(Of AssertionException)(Sub() Check("count", ">", "5"))
  End Sub

  <Test>
  Public Sub AnEmptyValueMeansDBNullAndAnUnknownOperatorFails()
    ' An empty expected value stands for DBNull, so it matches "nothing" but not 5.
    Check("nothing", "=", "")
    Assert.Throws(Of AssertionException)(Sub() Check("count", "=", ""))
    ' An unknown operator is reported as an assertion failure, not as another exception type.
    Dim failure = Assert.Throws(Of AssertionException)(Sub() Check("count", "<>", "4"))
    StringAssert.Contains("Unsupported operator", failure.Message)
  End Sub
End Class
