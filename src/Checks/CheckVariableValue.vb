' Asserts that a heap variable named by the "variableName" parameter matches "variableValue" under
' the comparison given by "operator". Equality is the default when the operator is missing or
' blank. The ordering operators <, <=, > and >= are also accepted, and any other operator fails
' the check. The branch taken depends on the exact runtime type of the heap value, and the
' expected text is converted to that type before comparing.
Imports Telroro.BusinessRules
Imports Telroro.BusinessRules.BE
Imports Telroro.Framework.Platform
Imports NUnit.Framework

Namespace Checks
Public Class CheckVariableValue
	Inherits ActionBase
	Sub New(ByVal theSession As ESSession, ByVal theHeap As IDictionary(Of String, Object), ByVal theParams As ICollection(Of BE.Param))
		MyBase.New(theSession, theHeap, theParams)
	End Sub

	Public Overrides Sub Execute()

		Dim expectedValue As Object = Nothing
		Dim variableName As String = String.Empty

		' Stays empty unless a non-blank operator is given, and the Select below treats empty as
		' equality.
		Dim theOperator As String = String.Empty

		For Each param As BE.Param In Me.GetParamsCollection
			Select Case param.ParamName
				Case "variableName"
					variableName = param.ParamValue
				Case "variableValue"
					expectedValue = param.ParamValue
				Case "operator"
					If CStr(param.ParamValue) <> String.Empty Then
						theOperator = param.ParamValue
					End If

			End Select
		Next

		'Acquire the value from the heap
		Dim actualVariableValue As Object = Me.GetFromHeap(variableName)

		' Every path except an empty expected value under equality calls GetType on the heap
		' value, so a heap value of Nothing raises a NullReferenceException instead of an
		' assertion failure.
		Select Case theOperator

			Case String.Empty, "="
				' A missing or empty expected value means the variable must hold DBNull, because
				' CStr of Nothing also gives an empty string.
				If CStr(expectedValue) = "" Then
					'Consider empty string the same as DBNull
					Assert.AreEqual(DBNull.Value, actualVariableValue)
				Else
					' Types are matched exactly, so a boxed Short, Double or any other unlisted
					' type passes through without an assertion.
					If actualVariableValue.GetType Is GetType(Decimal) Then
						' CDec and the other Visual Basic conversions read text with the current
						' culture, unlike the invariant parsing used by the data set check.
						Assert.AreEqual(CDec(expectedValue), CDec(actualVariableValue))
					ElseIf actualVariableValue.GetType Is GetType(Long) Then
						Assert.AreEqual(CLng(expectedValue), CLng(actualVariableValue))
					ElseIf actualVariableValue.GetType Is GetType(Integer) Then
						Assert.AreEqual(CInt(expectedValue), CInt(actualVariableValue))
					ElseIf actualVariableValue.GetType Is GetType(Byte) Then
						' Byte variables accept "true" or "false" in any case, checked as 1 and 0;
						' any other text is converted to a byte.
						If CStr(expectedValue).ToUpper = "true".ToUpper Then
							Assert.AreEqual(1, CByte(actualVariableValue))
						ElseIf CStr(expectedValue).ToUpper = "false".ToUpper Then
							Assert.AreEqual(0, CByte(actualVariableValue))
						Else
							Assert.AreEqual(CByte(expectedValue), CByte(actualVariableValue))
						End If
					ElseIf actualVariableValue.GetType Is GetType(Boolean) Then
						' Boolean text is matched case-insensitively first, and other values fall
						' back to CBool.
						If CStr(expectedValue).ToUpper = "true".ToUpper Then
							Assert.IsTrue(CBool(actualVariableValue))
						ElseIf CStr(expectedValue).ToUpper = "false".ToUpper Then
							Assert.IsFalse(CBool(actualVariableValue))
						Else
							Assert.AreEqual(CBool(expectedValue), CBool(actualVariableValue))
						End If
					ElseIf actualVariableValue.GetType Is GetType(String) Then
						Assert.AreEqual(CStr(expectedValue), CStr(actualVariableValue))
					ElseIf actualVariableValue.GetType Is GetType(Date) Then
						Assert.AreEqual(CDate(expectedValue), CDate(actualVariableValue))
					ElseIf actualVariableValue.GetType Is GetType(Guid) Then
						' Expected Guid text goes through the Guid constructor, so a malformed
						' string throws instead of failing an assertion.
						Assert.AreEqual(New Guid(CStr(expectedValue)), CType(actualVariableValue, Guid))
					End If
				End If

			' Ordering cases put the heap value on the left and the expected value on the right:
			' with "<", an actual Integer 3 and expected "5" give 3 < 5 and pass. Only Decimal,
			' Long, Integer and Date are handled, and other types skip the assertion.
			Case "<"
				If actualVariableValue.GetType Is GetType(Decimal) Then
					' The extra arguments fill the placeholders of the failure message, so both
					' values appear when the check fails.
					Assert.IsTrue(CDec(actualVariableValue) < CDec(expectedValue),
					"Actual Value {0} expected to be < than Expected Value {1}",
					actualVariableValue, expectedValue)
				ElseIf actualVariableValue.GetType Is GetType(Long) Then
					Assert.IsTrue(CLng(actualVariableValue) < CLng(expectedValue),
					"Actual Value {0} expected to be < than Expected Value {1}",
					actualVariableValue, expectedValue)
				ElseIf actualVariableValue.GetType Is GetType(Integer) Then
					Assert.IsTrue(CInt(actualVariableValue) < CInt(expectedValue),
				   "Actual Value {0} expected to be < than Expected Value {1}",
				   actualVariableValue, expectedValue)
				ElseIf actualVariableValue.GetType Is GetType(Date) Then
					Assert.IsTrue(CDate(actualVariableValue) < CDate(expectedValue),
																   "Actual Value {0} expected to be < than Expected Value {1}",
																   actualVariableValue, expectedValue)
				End If

			Case "<="
				If actualVariableValue.GetType Is GetType(Decimal) Then
					Assert.IsTrue(CDec(actualVariableValue) <= CDec(expectedValue),
					   "Actual Value {0} expected to be <= than Expected Value {1}",
					   actualVariableValue, expectedValue)
				ElseIf actualVariableValue.GetType Is GetType(Long) Then
					Assert.IsTrue(CLng(actualVariableValue) <= CLng(expectedValue),
					   "Actual Value {0} expected to be <= than Expected Value {1}",
					   actualVariableValue, expectedValue)
				ElseIf actualVariableValue.GetType Is GetType(Integer) Then
					Assert.IsTrue(CInt(actualVariableValue) <= CInt(expectedValue),
					   "Actual Value {0} expected to be <= than Expected Value {1}",
					   actualVariableValue, expectedValue)
				ElseIf actualVariableValue.GetType Is GetType(Date) Then
					Assert.IsTrue(CDate(actualVariableValue) <= CDate(expectedValue),
					   "Actual Value {0} expected to be <= than Expected Value {1}",
					   actualVariableValue, expectedValue)
				End If

			Case ">"
				If actualVariableValue.GetType Is GetType(Decimal) Then
					Assert.IsTrue(CDec(actualVariableValue) > CDec(expectedValue),
					  "Actual Value {0} expected to be > than Expected Value {1}",
					  actualVariableValue, expectedValue)
				ElseIf actualVariableValue.GetType Is GetType(Long) Then
					Assert.IsTrue(CLng(actualVariableValue) > CLng(expectedValue),
					  "Actual Value {0} expected to be > than Expected Value {1}",
					  actualVariableValue, expectedValue)
				ElseIf actualVariableValue.GetType Is GetType(Integer) Then
					Assert.IsTrue(CInt(actualVariableValue) > CInt(expectedValue),
					  "Actual Value {0} expected to be > than Expected Value {1}",
					  actualVariableValue, expectedValue)
				ElseIf actualVariableValue.GetType Is GetType(Date) Then
					Assert.IsTrue(CDate(actualVariableValue) > CDate(expectedValue),
					  "Actual Value {0} expected to be > than Expected Value {1}",
					  actualVariableValue, expectedValue)
				End If

			Case ">="
				If actualVariableValue.GetType Is GetType(Decimal) Then
					Assert.IsTrue(CDec(actualVariableValue) >= CDec(expectedValue),
					 "Actual Value {0} expected to be >= than Expected Value {1}",
					 actualVariableValue, expectedValue)
				ElseIf actualVariableValue.GetType Is GetType(Long) Then
					Assert.IsTrue(CLng(actualVariableValue) >= CLng(expectedValue),
					 "Actual Value {0} expected to be >= than Expected Value {1}",
					 actualVariableValue, expectedValue)
				ElseIf actualVariableValue.GetType Is GetType(Integer) Then
					Assert.IsTrue(CInt(actualVariableValue) >= CInt(expectedValue),
					 "Actual Value {0} expected to be >= than Expected Value {1}",
					 actualVariableValue, expectedValue)
				ElseIf actualVariableValue.GetType Is GetType(Date) Then
					Assert.IsTrue(CDate(actualVariableValue) >= CDate(expectedValue),
					 "Actual Value {0} expected to be >= than Expected Value {1}",
					 actualVariableValue, expectedValue)
				End If

			Case Else
				' An operator outside the listed ones, for example "<>", fails the test
				' immediately.
				Assert.Fail("Unsupported operator")
		End Select



	End Sub

End Class
End Namespace
