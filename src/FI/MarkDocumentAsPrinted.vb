' Marks a financial document as printed: Execute takes a heap key from the "variableName"
' parameter, reads the document's Guid from the shared heap under that key, and passes it to a
' cancel-action service along with the document's data table name and code.
Option Explicit On
Imports System.Collections.Generic
Imports Telroro.Framework.Platform

Namespace FI
    Public Class MarkDocumentAsPrinted
        Inherits DocumentActionBase
        Public Sub New(theSession As ESSession, theHeap As IDictionary(Of String, Object), theParams As ICollection(Of BusinessRules.BE.Param))
            MyBase.New(theSession, theHeap, theParams)
        End Sub

        Public Overrides Sub Execute()
            MyBase.Execute()
            Dim lDocumentGID As Guid
            Dim lVariableName As String = String.Empty
            ' Parameters with other names are ignored; if "variableName" appears more than once,
            ' the last value wins.
            For Each lParameter As BusinessRules.BE.Param In MyBase.GetParamsCollection
                Select Case lParameter.ParamName
                    Case "variableName"
                        lVariableName = CStr(lParameter.ParamValue)
                End Select
            Next
            ' The heap entry must hold a Guid; a value of another type makes CType throw
            ' InvalidCastException.
            lDocumentGID = CType(MyBase.GetFromHeap(lVariableName), Guid)
            DocumentMarkAsPrintedAction(lDocumentGID)
        End Sub

        Private Sub DocumentMarkAsPrintedAction(documentGID As Guid)
            Using cancelService = CType(ESProxySession.ESInstanceType("Telroro.ERP.Financials.DS.DocumentCancelActionService"), Telroro.ERP.Financials.DS.DocumentCancelActionService)
                ' The service is given this action's session context before the call; the Using
                ' block disposes the service afterwards.
                cancelService.ESSessionCtx = session.SessionCtx
                cancelService.MarkDocAsPrinted(documentGID, GetDocumentDataTableName(documentGID), GetDocumentCode(documentGID), 1)

            End Using
        End Sub
    End Class

End Namespace
