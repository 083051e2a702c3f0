' Checks, through an NUnit assertion, that one column of one DataRow holds an expected value.
' Execute first collects its named parameters and then picks the row to check. That row is the
' heap's context row, that row's parent in a named table, or a row of the named table in the
' heap's context DataSet, found by a primary-key value stored in a heap variable. The expected
' value comes from the columnValue parameter or, when given, from a heap variable. Both sides are
' converted to the column's DataType before they are compared.
Imports Telroro.Framework.Platform
Imports Telroro.BusinessObject.ISUD
Imports Telroro.BusinessRules.BE
Imports Telroro.ERP.Financials
Imports Telroro.ERP.Financials.ISUD
Imports Telroro.ERP.Financials.VO
Imports Telroro.ERP.Financials.Enums
Imports NUnit.Framework

Namespace Checks

  Public Class CheckColumnValue
    Inherits ActionBase

    Public Sub New(ByVal theSession As ESSession, _
                   ByVal theHeap As IDictionary(Of String, Object), _
                   ByVal theParams As ICollection(Of Param))
      MyBase.New(theSession, theHeap, theParams)
    End Sub

    Public Overrides Sub Execute()
      Dim columnName As String = String.Empty
      Dim columnValue As Object = Nothing
      Dim tableName As String = String.Empty
      Dim variableName As String = String.Empty
      Dim variableNameForValue As String = String.Empty
      Dim treatEmptyColumnValueAsEmptyString As Boolean = False

      'Gather parameter values
      For Each currentParam In GetParamsCollection()
        ' Names are matched case-sensitively here, unlike in GetParam. CStr of Nothing is an empty
        ' string, so a parameter whose value is Nothing or empty keeps its default. An unset
        ' columnValue stays Nothing and later counts as empty.
        Select Case currentParam.ParamName
          Case "columnName"
            columnName = CStr(currentParam.ParamValue)
          Case "columnValue"
            If CStr(currentParam.ParamValue) <> String.Empty Then
              columnValue = currentParam.ParamValue
            End If
          Case "tableName"
            If CStr(currentParam.ParamValue) <> String.Empty Then
              tableName = CStr(currentParam.ParamValue)
            End If
          Case "variableName"
            If CStr(currentParam.ParamValue) <> String.Empty Then
              variableName = CStr(currentParam.ParamValue)
            End If
          Case "variableNameForValue"
            If CStr(currentParam.ParamValue) <> String.Empty Then
              variableNameForValue = CStr(currentParam.ParamValue)
            End If
          Case "treatEmptyColumnValueAsEmptyString"
            If CStr(currentParam.ParamValue) <> String.Empty Then
              treatEmptyColumnValueAsEmptyString = CBool(currentParam.ParamValue)
            End If
        End Select
      Next

      'Get the row
      'The row for which a check will occur is the context row of the heap, its parent row in table "tableName", or the row of that table found by the key in variable "variableName".
      Dim row As DataRow = Nothing
      If tableName <> String.Empty Then
        ' GetFromHeap throws when "contextRow" is absent, so the Nothing branch below runs only
        ' when that key is stored with a Nothing value.
        row = CType(GetFromHeap("contextRow"), DataRow)
        If row IsNot Nothing Then
          'Find out if "tableName" specifies a parent row of current row
          Dim parentRowFound As Boolean = False
          ' Only the first parent relation whose parent table has the requested name is followed.
          ' For example, for a line row related to header table "H", tableName "H" checks the
          ' header row instead.
          For Each relation As DataRelation In row.Table.ParentRelations
            If relation.ParentTable.TableName = tableName Then
              row = row.GetParentRow(relation)
              parentRowFound = True
              Exit For
            End If
          Next
          If Not parentRowFound Then
            ' When tableName is not a parent table, the row is looked up by primary key in the
            ' context DataSet, using as the key the heap value named by variableName. A missing
            ' parameter, a missing variable or a missing row each stops the check with an
            ' ApplicationException.
            If variableName = String.Empty Then
              Throw New ApplicationException(String.Format("Parameter ""variableName"" that its value will be used as a key for finding row in table {0} has not been given.", tableName))
            Else
              If Not IsInHeap(variableName) Then
                Throw New ApplicationException(String.Format("Failed to find variable ""{0}"" in heap so its value cannot be used as a key for finding row in table {1}.", variableName, tableName))
              Else
                row = CType(GetFromHeap("contextDataSet"), DataSet).Tables(tableName).Rows.Find(GetFromHeap(variableName))
                If row Is Nothing Then
                  Throw New ApplicationException(String.Format("Failed to find context row with key {0} in table {1}.", GetFromHeap(variableName), tableName))
                End If
              End If
            End If
          End If
        Else                        'row is Nothing
          ' Does the same key lookup as above, used when the context row is Nothing.
          If variableName = String.Empty Then
            Throw New ApplicationException(String.Format("Parameter ""variableName"" that its value will be used as a key for finding row in table {0} has not been given.", tableName))
          Else
            If Not IsInHeap(variableName) Then
              Throw New ApplicationException(String.Format("Failed to find variable ""{0}"" in heap so its value cannot be used as a key for finding row in table {1}.", variableName, tableName))
            Else
              row = CType(GetFromHeap("contextDataSet"), DataSet).Tables(tableName).Rows.Find(GetFromHeap(variableName))
              If row Is Nothing Then
                Throw New ApplicationException(String.Format("Failed to find context row with key {0} in table {1}.", GetFromHeap(variableName), tableName))
              End If
            End If
          End If
        End If
      Else                          'tableName = String.Empty
        ' With no tableName, the context row itself is checked.
        row = CType(GetFromHeap("contextRow"), DataRow)
        If row Is Nothing Then
          Throw New ApplicationException("Context row has not been set.")
        End If
      End If

      'Get variable value from heap if "variableNameForValue" has been given.
      If variableNameForValue <> String.Empty Then
        ' A heap value overrides the columnValue parameter and is compared as text. Nothing or
        ' DBNull becomes an empty string and so expects a null column. For example, an Int32 heap
        ' value of 5 becomes "5" and is converted back with CInt below.
        Dim valueCandidate As Object = GetFromHeap(variableNameForValue)
        If valueCandidate Is Nothing OrElse valueCandidate.Equals(DBNull.Value) Then
          columnValue = String.Empty
        Else
          columnValue = valueCandidate.ToString()
        End If
      End If
      'Check if column value of row is equal to value provided with "columnValue" parameter
      Dim col As DataColumn = row.Table.Columns(columnName)
      ' An empty expected value asserts DBNull, or an empty string when
      ' treatEmptyColumnValueAsEmptyString is True, whatever the column's type.
      If CStr(columnValue) = String.Empty Then
        If Not treatEmptyColumnValueAsEmptyString Then
          Assert.AreEqual(DBNull.Value, row(col))
        Else
          Assert.AreEqual(String.Empty, row(col))
        End If
      Else
        ' For a non-empty expected value, the expected side is converted to the column's type. If
        ' the column is null, the expected value is compared with DBNull and the assertion fails.
        ' A column whose type is not listed makes no assertion, so the check passes.
        If col.DataType Is GetType(System.Decimal) Then
          If Not row.IsNull(col) Then
            Assert.AreEqual(CDec(columnValue), CDec(row(col)))
          Else
            Assert.AreEqual(CDec(columnValue), DBNull.Value)
          End If
        ElseIf col.DataType Is GetType(System.Int32) Then
          If Not row.IsNull(col) Then
            Assert.AreEqual(CInt(columnValue), CInt(row(col)))
          Else
            Assert.AreEqual(CInt(columnValue), DBNull.Value)
          End If
        ElseIf col.DataType Is GetType(System.Byte) Then
          ' For example, columnValue "TRUE" passes only when the column holds 1. Values other than
          ' "true" or "false" go through CByte, so anything outside 0 to 255 throws before the
          ' assertion is reached.
          If TypeOf (columnValue) Is String Then
            'convert a string "True" to a Byte 1 and a string "False" to a Byte 0
            If CStr(columnValue).ToUpper() = "true".ToUpper() Then
              If Not row.IsNull(col) Then
                Assert.AreEqual(1, CInt(CByte(row(col))))
              Else
                Assert.AreEqual(CByte(1), DBNull.Value)
              End If
            ElseIf CStr(columnValue).ToUpper() = "false".ToUpper() Then
              If Not row.IsNull(col) Then
                Assert.AreEqual(0, CInt(CByte(row(col))))
              Else
                Assert.AreEqual(CByte(0), DBNull.Value)
              End If
            Else                    'It's an ordinary string
              If Not row.IsNull(col) Then
                Assert.AreEqual(CInt(CByte(columnValue)), CInt(CByte(row(col))))
              Else
                Assert.AreEqual(CByte(columnValue), DBNull.Value)
              End If
            End If
          Else                      'It's not a string
            If Not row.IsNull(col) Then
              Assert.AreEqual(CInt(CByte(columnValue)), CInt(CByte(row(col))))
            Else
              Assert.AreEqual(CByte(columnValue), DBNull.Value)
            End If
          End If
        ElseIf col.DataType Is GetType(System.Boolean) Then
          If Not row.IsNull(col) Then
            Assert.AreEqual(CBool(columnValue), CBool(row(col)))
          Else
            Assert.AreEqual(CBool(columnValue), DBNull.Value)
          End If
        ElseIf col.DataType Is GetType(System.String) Then
          If Not row.IsNull(col) Then
            Assert.AreEqual(CStr(columnValue), CStr(row(col)))
          Else
            Assert.AreEqual(CStr(columnValue), DBNull.Value)
          End If
        ElseIf col.DataType Is GetType(System.DateTime) Then
          If Not row.IsNull(col) Then
            ' The comparison is exact, so the expected text must convert through CDate to the same
            ' instant, time part included.
            Assert.AreEqual(CDate(columnValue), CDate(row(col)))
          Else
            Assert.AreEqual(CDate(columnValue), DBNull.Value)
          End If
        ElseIf col.DataType Is GetType(System.Guid) Then
          ' The expected value is text, from the parameter or the heap, and is parsed as a Guid.
          If Not row.IsNull(col) Then
            Assert.AreEqual(New Guid(CStr(columnValue)), CType(row(col), System.Guid))
          Else
            Assert.AreEqual(New Guid(CStr(columnValue)), DBNull.Value)
          End If
        End If
      End If
    End Sub
  End Class

End Namespace
