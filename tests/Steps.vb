''' <summary>
''' Does the test runner's part for the tests: a session on a fresh database and a step's
''' parameters.
''' </summary>
Public Module Steps
  Public Function NewSession() As ESSession
    Dim session As New ESSession("Data Source=:memory:")
    session.ExecuteSQLScalar(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "schema.sql")), New Hashtable())
    Return session
  End Function

  Public Function MakeParams(ByVal ParamArray namesAndValues() As Object) As List(Of Param)
    Dim params As New List(Of Param)
    For i As Integer = 0 To namesAndValues.Length - 1 Step 2
      params.Add(New Param With {.ParamName = CStr(namesAndValues(i)), .ParamValue = namesAndValues(i + 1)})
    Next
    Return params
  End Function

  Public Sub Run(ByVal command As ICommand)
    command.Execute()
  End Sub
End Module
