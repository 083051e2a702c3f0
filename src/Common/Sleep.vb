' Pauses the current thread for the number of milliseconds in the "sleepTimeInMilliSeconds"
' parameter and does nothing when the parameter is absent.
Imports Telroro.BusinessRules
Imports Telroro.BusinessRules.BE
Imports Telroro.Framework.Platform

Namespace Common
Public Class Sleep
	Inherits ActionBase

	Sub New(ByVal theSession As ESSession, ByVal theHeap As IDictionary(Of String, Object), ByVal theParams As ICollection(Of BE.Param))
		MyBase.New(theSession, theHeap, theParams)
	End Sub

	Public Overrides Sub Execute()
		MyBase.Execute()

		Dim sleepTimeInMilliSeconds As Integer = 0

		For Each param As BE.Param In Me.GetParamsCollection
			Select Case param.ParamName
				Case "sleepTimeInMilliSeconds"
					sleepTimeInMilliSeconds = CInt(param.ParamValue)

			End Select
		Next

		' Zero and negative values are skipped, because Thread.Sleep blocks indefinitely on -1 and
		' throws on other negatives.
		If sleepTimeInMilliSeconds > 0 Then
			System.Threading.Thread.Sleep(sleepTimeInMilliSeconds)
		End If

	End Sub
End Class
End Namespace
