' Verifies that an exception stored under "expectedException" in the heap contains the text from
' the "message" parameter somewhere in its chain of messages. If the text is not found, the stored
' exception itself is thrown. When the parameter is missing, the empty search text matches any
' message.
Imports System.Reflection
Imports Telroro.BusinessRules
Imports Telroro.Framework.Platform

Namespace Checks
Public Class CheckExceptionMessage
	Inherits ActionBase

	Sub New(ByVal theSession As ESSession, ByVal theHeap As IDictionary(Of String, Object), ByVal theParams As ICollection(Of BE.Param))
		MyBase.New(theSession, theHeap, theParams)
	End Sub

	Public Overrides Sub Execute()

        Dim exceptionMessageContains As String = String.Empty

        For Each param As BE.Param In Me.GetParamsCollection

            Select Case param.ParamName

                Case "message"
                    exceptionMessageContains = param.ParamValue
            End Select

        Next

        If Not Me.IsInHeap("expectedException") Then
            Throw New ApplicationException("Expected exception was not found in heap.")
        End If

        Dim expectedException As Exception = Me.GetFromHeap("expectedException")

        Dim concatExceptionMessages As String = JoinMessages(expectedException, GetType(Exception))

        If Not concatExceptionMessages.Contains(exceptionMessageContains) Then
            Throw expectedException
        End If

	End Sub

    ''' <summary>
    ''' Walks the InnerException chain from outermost to innermost and joins the non-empty messages
    ''' of the given type with newlines; an outer "A" wrapping an inner "B" yields "A", a newline,
    ''' then "B".
    ''' </summary>
    Private Function JoinMessages(ByVal ex As Exception, ByVal type As Type) As String
        Dim sb = New System.Text.StringBuilder()
        While ex IsNot Nothing
            If type.IsInstanceOfType(ex) And ex.Message <> "" Then
                If sb.Length > 0 Then sb.Append(Environment.NewLine)
                sb.Append(ex.Message)
            End If
            ex = ex.InnerException
        End While

        Return sb.ToString()
    End Function


End Class
End Namespace
