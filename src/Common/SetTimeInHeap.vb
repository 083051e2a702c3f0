Imports Telroro.BusinessRules
Imports Telroro.BusinessRules.BE
Imports Telroro.Framework.Platform

Namespace Common
''' <summary>
''' Stores the current local time in the shared heap, as milliseconds since DateTime.MinValue (ticks
''' / 10,000,000 * 1000), under the name given by the variableName parameter, after the base Execute
''' runs.
''' </summary>
Public Class SetTimeInHeap
	Inherits ActionBase

	Sub New(ByVal theSession As ESSession, ByVal theHeap As IDictionary(Of String, Object), ByVal theParams As ICollection(Of BE.Param))
		MyBase.New(theSession, theHeap, theParams)
	End Sub

	Public Overrides Sub Execute()
		MyBase.Execute()

		Dim variableName As String = String.Empty

		' If variableName appears more than once, the last occurrence wins.
		For Each param As BE.Param In Me.GetParamsCollection
			Select Case param.ParamName
				Case "variableName"
					variableName = param.ParamValue
			End Select
		Next

		'Set variable Time in context
        Me.SetInHeap(variableName, CDec(DateTime.Now.Ticks / TimeSpan.TicksPerSecond * TimeSpan.MillisecondsPerSecond))

	End Sub
End Class
End Namespace
