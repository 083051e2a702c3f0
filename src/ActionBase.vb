' Provides the shared plumbing for test-step commands. Each instance holds a session, a shared
' string-keyed heap and a list of named parameters, all handed in by its constructor. Subclasses
' read parameters, pass values between steps through the heap and write typed column values into
' DataRows. Execute is the one ICommand member a subclass can override; the other ICommand members
' are private and have empty bodies.
Imports Telroro.Framework.Platform
Imports Telroro.Framework.Platform.DevPatterns
Imports Telroro.BusinessObject.ISUD
Imports Telroro.BusinessRules.BE
Imports Telroro.ERP.Financials.ISUD
Imports Telroro.ERP.Financials
Imports Telroro.ERP.Financials.VO
Imports Telroro.ERP.Financials.Enums

Public MustInherit Class ActionBase
  Implements ICommand

  Protected session As ESSession = Nothing
  Private heap As IDictionary(Of String, Object) = Nothing
  Private params As ICollection(Of Param) = Nothing
  Public Sub New()
  End Sub

  Public Sub New(ByVal theSession As ESSession, _
                 ByVal theHeap As IDictionary(Of String, Object), _
                 ByVal theParams As ICollection(Of Param))
    Me.session = theSession
    Me.heap = theHeap
    Me.params = theParams
    ' A session stored in the heap under "session" takes precedence over the one passed in, so
    ' steps that share a heap also share that session.
    If Me.heap IsNot Nothing AndAlso Me.heap.ContainsKey("session") Then
      Me.session = CType(Me.heap("session"), ESSession)
    End If
  End Sub

  ''' <summary>
  ''' Converts columnValue to the column's DataType before storing it. A column of any type not
  ''' listed here is left unchanged. An unknown column name leaves col as Nothing, so reading its
  ''' DataType throws.
  ''' </summary>
  Protected Sub AssignColumnValue(ByVal row As DataRow, ByVal columnName As String, ByVal columnValue As Object)
    Dim col As DataColumn = row.Table.Columns(columnName)
    If col.DataType Is GetType(System.Decimal) Then
      row(col) = CDec(columnValue)
    ElseIf col.DataType Is GetType(System.Int32) Then
      row(col) = CInt(columnValue)
    ElseIf col.DataType Is GetType(System.Byte) Then
      If TypeOf (columnValue) Is String Then
        'convert a string "True" to a Byte 1 and a string "False" to a Byte 0
        If CStr(columnValue).ToUpper() = "true".ToUpper() Then
          row(col) = True
        ElseIf CStr(columnValue).ToUpper() = "false".ToUpper() Then
          row(col) = False
        Else
          'It's an "ordinary" string one would like to assign to a Byte column
          row(col) = CByte(columnValue)
        End If
      Else
        'It's a number or a byte itself
        row(col) = CByte(columnValue)
      End If
    ElseIf col.DataType Is GetType(System.Boolean) Then
      row(col) = CBool(columnValue)
    ElseIf col.DataType Is GetType(System.String) Then
      row(col) = CStr(columnValue)
    ElseIf col.DataType Is GetType(System.DateTime) Then
      row(col) = CDate(columnValue)
    ElseIf col.DataType Is GetType(System.Guid) Then
      ' A value that is already a Guid is stored as it is; anything else is turned into text and
      ' parsed, so a malformed string throws.
      If columnValue.GetType() Is GetType(Guid) Then
        row(col) = columnValue
      Else
        row(col) = New Guid(CStr(columnValue))
      End If
    End If
  End Sub

  ''' <summary>
  ''' The heap helpers assume the constructor received a heap; with none, every call throws.
  ''' GetFromHeap throws on a missing key instead of returning Nothing, so callers test IsInHeap
  ''' first, and SetInHeap adds or overwrites.
  ''' </summary>
  Protected Function IsInHeap(ByVal key As String) As Boolean
    Return Me.heap.ContainsKey(key)
  End Function

  Protected Function GetFromHeap(ByVal key As String) As Object
    Return Me.heap(key)
  End Function

  Protected Sub SetInHeap(ByVal key As String, ByVal value As Object)
    Me.heap(key) = value
  End Sub

  Protected Sub RemoveFromHeap(ByVal key As String)
    Me.heap.Remove(key)
  End Sub

  Protected Function GetParamsCollection() As ICollection(Of Param)
    Return Me.params
  End Function

  ''' <summary>
  ''' Both names are upper-cased, so matching ignores case and the first match wins. Nothing comes
  ''' back when no parameters were given or none matches.
  ''' </summary>
  Protected Function GetParam(ByVal paramName As String) As Param
    If Me.params Is Nothing Then
      Return Nothing
    End If
    For Each currentParam In GetParamsCollection()
      If currentParam.ParamName.ToUpper() = paramName.ToUpper() Then
        Return currentParam
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Does the same lookup as GetParam but returns the value, so a missing parameter and a parameter
  ''' whose value is Nothing both give Nothing.
  ''' </summary>
  Protected Function GetParamValue(ByVal paramName As String) As Object
    If Me.params Is Nothing Then
      Return Nothing
    End If
    For Each currentParam In GetParamsCollection()
      If currentParam.ParamName.ToUpper() = paramName.ToUpper() Then
        Return currentParam.ParamValue
      End If
    Next
    Return Nothing
  End Function

  Private Sub CatchExecute(ByVal ex As Exception) Implements Telroro.Framework.Platform.DevPatterns.ICommand.CatchExecute

  End Sub

  Private Sub CatchUndo(ByVal ex As Exception) Implements Telroro.Framework.Platform.DevPatterns.ICommand.CatchUndo

  End Sub

  Public Overridable Sub Execute() Implements Telroro.Framework.Platform.DevPatterns.ICommand.Execute

  End Sub

  Private Sub FinallyExecute() Implements Telroro.Framework.Platform.DevPatterns.ICommand.FinallyExecute

  End Sub

  Private Sub FinallyUndo() Implements Telroro.Framework.Platform.DevPatterns.ICommand.FinallyUndo

  End Sub

  Private Sub PostExecute() Implements Telroro.Framework.Platform.DevPatterns.ICommand.PostExecute

  End Sub

  Private Sub PostUndo() Implements Telroro.Framework.Platform.DevPatterns.ICommand.PostUndo

  End Sub

  Private Sub PreExecute() Implements Telroro.Framework.Platform.DevPatterns.ICommand.PreExecute

  End Sub

  Private Sub PreUndo() Implements Telroro.Framework.Platform.DevPatterns.ICommand.PreUndo

  End Sub

  Private Sub Undo() Implements Telroro.Framework.Platform.DevPatterns.ICommand.Undo

  End Sub

End Class
