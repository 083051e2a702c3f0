' Compares an expected data set, given as XML text in a parameter, with the data set stored under
' "contextDataSet" in the heap, asserting equal values cell by cell. Only tables and columns
' present in both sets are checked. Rows are paired by position, so expected rows must appear in
' the same order as the context rows. Guid and DateTime columns can be skipped through flags. Each
' value is converted to the context column's type before comparing, and any failed comparison is
' rethrown naming the table, row and column.
Imports Telroro.BusinessRules
Imports Telroro.BusinessRules.BE
Imports System.Globalization
Imports Telroro.Framework.Platform
Imports System.Data
Imports NUnit.Framework

Namespace Checks
Public Class CheckDataSetColumnValues
	Inherits ActionBase

	Sub New(ByVal theSession As ESSession, ByVal theHeap As IDictionary(Of String, Object), ByVal theParams As ICollection(Of BE.Param))
		MyBase.New(theSession, theHeap, theParams)
	End Sub

	Public Overrides Sub Execute()

		Dim expectedDataSetAsText As String = String.Empty
		'Set the default value of every parameter here
		Dim excludeGuidTypeColumns As Boolean = False
        Dim excludeDateTypeColumns As Boolean = False
		Dim excludeDateTimeTypeColumns As Boolean = False

        ' Blank parameter values are ignored, so each setting keeps its default unless a non-empty
        ' value is given.
        For Each param As BE.Param In Me.GetParamsCollection

            Select Case param.ParamName

                Case "expectedDataSet"
                    If CStr(param.ParamValue) <> String.Empty Then
                        expectedDataSetAsText = param.ParamValue
                    End If
                Case "excludeGuidTypeColumns"
                    If CStr(param.ParamValue) <> String.Empty Then
                        ' The parameter value is converted implicitly to Boolean, so text such as
                        ' "True" or "False" is expected here.
                        excludeGuidTypeColumns = param.ParamValue
                    End If
                Case "excludeDateTypeColumns"
                    If CStr(param.ParamValue) <> String.Empty Then
                        excludeDateTypeColumns = param.ParamValue
                    End If
                Case "excludeDateTimeTypeColumns"
                    If CStr(param.ParamValue) <> String.Empty Then
                        excludeDateTimeTypeColumns = param.ParamValue
                    End If
            End Select

        Next

		'Convert xml to dataset
		Dim theReader As New IO.StringReader(expectedDataSetAsText)
		Dim expectedDataSet As New DataSet
		' Without an inline schema, ReadXml infers every column as text, which is why the
		' comparisons below convert the expected value from its string form.
		expectedDataSet.ReadXml(theReader)
		theReader.Dispose()
		theReader = Nothing

		'Acquire the context dataset from the heap
		Dim contextDataSet As DataSet = Me.GetFromHeap("contextDataSet")

		For Each expectedDataTable As DataTable In expectedDataSet.Tables
			' Expected tables that are missing from the context set are skipped silently instead
			' of failing the check.
			If contextDataSet.Tables.Contains(expectedDataTable.TableName) Then

				Dim contextDataTable As DataTable = contextDataSet.Tables(expectedDataTable.TableName)
				For rowIndex As Integer = 0 To expectedDataTable.Rows.Count - 1

					'Acquire the rows
					Dim expectedDataRow As DataRow = expectedDataTable.Rows(rowIndex)
					' Rows are paired by index; if the context table has fewer rows, this lookup
					' throws outside the Try below, so the error lacks the table and column
					' details.
					Dim contextDataRow As DataRow = contextDataTable.Rows(rowIndex)

					For Each expectedDataColumn As DataColumn In expectedDataTable.Columns
						'Differentiate check according to datatype
						If contextDataTable.Columns.Contains(expectedDataColumn.ColumnName) Then

							Dim columnName As String = expectedDataColumn.ColumnName
							Dim contextDataColumn As DataColumn = contextDataTable.Columns(columnName)

							' Skip decisions use the context column's type, because the expected
							' columns usually carry only strings.
							If contextDataColumn.DataType Is GetType(Guid) AndAlso excludeGuidTypeColumns = True Then
								'Skip those Guid Datatype columns
								Continue For
							End If

							' This flag and excludeDateTimeTypeColumns both test for DateTime
							' columns, so either one skips them.
							If contextDataColumn.DataType Is GetType(DateTime) AndAlso excludeDateTypeColumns = True Then
								'Skip those Date Datatype columns
								Continue For
							End If

							If contextDataColumn.DataType Is GetType(DateTime) AndAlso excludeDateTimeTypeColumns = True Then
								'Skip those DateTime Datatype columns
								Continue For
							End If

							Dim expectedValue As Object = expectedDataRow.Item(expectedDataColumn)

							Try
								' Null expected cells require DBNull in the context. An empty
								' expected string also accepts DBNull, because a null context cell
								' is mapped to an empty string before comparing.
								If expectedValue.Equals(DBNull.Value) Then

									Assert.AreEqual(DBNull.Value, contextDataRow.Item(contextDataColumn))

								ElseIf CStr(expectedValue) = "" Then

									'Consider empty string the same as DBNull
									Assert.AreEqual(String.Empty, If(contextDataRow.IsNull(contextDataColumn), String.Empty, contextDataRow.Item(contextDataColumn)))

								Else

									' The branch is chosen by the context column's type; types not
									' listed below, such as Long or Double, get no comparison at
									' all.
									If contextDataColumn.DataType Is GetType(Decimal) Then
										' Parsing with the invariant culture makes "12.50" mean
										' twelve and a half on any machine, and decimal equality
										' ignores trailing zeros, so a context value of 12.5
										' passes.
										Assert.AreEqual(Decimal.Parse(CStr(expectedValue), CultureInfo.InvariantCulture), CDec(contextDataRow.Item(contextDataColumn)))
									ElseIf contextDataColumn.DataType Is GetType(Integer) Then
										Assert.AreEqual(CInt(expectedValue), CInt(contextDataRow.Item(contextDataColumn)))
                                    ElseIf contextDataColumn.DataType Is GetType(Byte) Then
                                        ' An expected value of "true" or "false", in any case, is
                                        ' checked against 1 or 0, so a Byte flag column can be
                                        ' described with booleans.
                                        If TypeOf (expectedValue) Is String Then
                                            'This is the only way to support boolean values because Framework data types DO NOT state that a conversion from string to bool exists
                                            If CStr(expectedValue).ToUpper = "true".ToUpper Then
                                                Assert.AreEqual(1, CByte(contextDataRow.Item(contextDataColumn)))
                                            ElseIf CStr(expectedValue).ToUpper = "false".ToUpper Then
                                                Assert.AreEqual(0, CByte(contextDataRow.Item(contextDataColumn)))
                                            Else
                                                Assert.AreEqual(CByte(expectedValue), CByte(contextDataRow.Item(contextDataColumn)))
                                            End If
                                        Else
                                            Assert.AreEqual(CByte(expectedValue), CByte(contextDataRow.Item(contextDataColumn)))
                                        End If
									ElseIf contextDataColumn.DataType Is GetType(Boolean) Then
										Assert.AreEqual(CBool(expectedValue), CBool(contextDataRow.Item(contextDataColumn)))
									ElseIf contextDataColumn.DataType Is GetType(String) Then
										Assert.AreEqual(CStr(expectedValue), CStr(contextDataRow.Item(contextDataColumn)))
									ElseIf contextDataColumn.DataType Is GetType(DateTime) Then
										Assert.AreEqual(DateTime.Parse(CStr(expectedValue), CultureInfo.InvariantCulture), CDate(contextDataRow.Item(contextDataColumn)))
									ElseIf contextDataColumn.DataType Is GetType(Guid) Then
										' Guid text must be in a format the Guid constructor
										' accepts; otherwise the constructor throws and the
										' failure is reported like any mismatch.
										Dim expectedGuid As New Guid(CStr(expectedValue))
										Dim contextGuid As Guid = CType(contextDataRow.Item(contextDataColumn), Guid)
										Assert.AreEqual(expectedGuid, contextGuid)
									End If

								End If
							Catch ex As Exception
								' NUnit assertion failures are exceptions too, so they are caught
								' and wrapped here; the row number is one-based, so a mismatch in
								' the first row reports Row:1.
								Throw New ApplicationException(String.Format("Value differentiation: Table:{0} Row:{1} Column:{2}", expectedDataTable.TableName, rowIndex + 1, expectedDataColumn.ColumnName), ex)
							End Try
						End If
					Next

				Next


			End If
		Next

	End Sub
End Class
End Namespace
