' Takes a document identifier stored in the heap under the name given by "variableName" and passes
' it to the financials document cancel service through its MarkDocAsPrinted call. The document's
' table name and code are looked up by base class helpers.
Imports Telroro.BusinessRules
Imports Telroro.BusinessRules.BE
Imports System.Data.SqlClient
Imports Telroro.Framework
Imports Telroro.Framework.Platform
Imports Telroro.ERP.Financials.DS

Namespace FI
Public Class MarkDocumentAsNotPrinted
	Inherits DocumentActionBase


	Sub New(ByVal theSession As ESSession, ByVal theHeap As IDictionary(Of String, Object), ByVal theParams As ICollection(Of BE.Param))
		MyBase.New(theSession, theHeap, theParams)
	End Sub

	Public Overrides Sub Execute()
		MyBase.Execute()

		Dim variableName As String = String.Empty

		For Each param As BE.Param In Me.GetParamsCollection
			Select Case param.ParamName
				Case "variableName"
					variableName = param.ParamValue
			End Select
		Next

		Dim documentGID As Guid = Me.GetFromHeap(variableName)
		Me.MarkAsNotPrinted(documentGID)
	End Sub

	Private Sub MarkAsNotPrinted(ByVal documentGID As Guid)
		Dim cancelService As DocumentCancelActionService = Nothing
		Try
			' The service instance is created by type name and receives this session's context
			' before the call.
			cancelService = CType(ESProxySession.ESInstanceType("Telroro.ERP.Financials.DS.DocumentCancelActionService"), DocumentCancelActionService)
			cancelService.ESSessionCtx = Me.session.SessionCtx
			cancelService.MarkDocAsPrinted(documentGID, Me.GetDocumentDataTableName(documentGID), Me.GetDocumentCode(documentGID), 0)
		Finally
			' Disposal sits in Finally so the service is released even when the call throws; the
			' null check covers a failure during creation.
			If cancelService IsNot Nothing Then
				CType(cancelService, IDisposable).Dispose()
				cancelService = Nothing
			End If
		End Try
	End Sub
End Class
End Namespace
