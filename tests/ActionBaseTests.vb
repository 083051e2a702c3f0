''' <summary>
''' Derives a small action from ActionBase and uses it to test AssignColumnValue. The test shows
''' that the string value is converted to the column's type: "TRUE" and "false" become the Byte
''' values 1 and 0, and a Guid's text becomes that Guid.
''' </summary>
Public Class ActionBaseTests
  ''' <summary>A new action, as a writer of actions would derive it, that uses ActionBase's helpers.</summary>
  Private Class AssignAction
    Inherits ActionBase

    Public ReadOnly Row As DataRow

    Public Sub New(ByVal row As DataRow, ByVal params As ICollection(Of Param))
      MyBase.New(Nothing, New Dictionary(Of String, Object), params)
      Me.Row = row
    End Sub

    Public Overrides Sub Execute()
      ' These names differ in case from those given to MakeParams, so the test also relies on
      ' GetParam and GetParamValue matching names without regard to case.
      AssignColumnValue(Row, GetParam("COLUMNNAME").ParamValue, GetParamValue("columnvalue"))
    End Sub
  End Class

  <Test>
  Public Sub AssignColumnValueConvertsToTheColumnType()
    Dim table As New DataTable()
    table.Columns.Add("Flag", GetType(Byte))
    table.Columns.Add("G", GetType(Guid))
    Dim row As DataRow = table.Rows.Add(0, Guid.Empty)
    Dim gid As Guid = Guid.NewGuid()
    Run(New AssignAction(row, MakeParams("columnName", "Flag", "columnValue", "TRUE")))
    Assert.AreEqual(CByte(1), row("Flag"))
    Run(New AssignAction(row, MakeParams("columnName", "Flag", "columnValue", "false")))
    Assert.AreEqual(CByte(0), row("Flag"))
    Run(New AssignAction(row, MakeParams("columnName", "G", "columnValue", gid.ToString())))
    Assert.AreEqual(gid, row("G"))
  End Sub
End Class
