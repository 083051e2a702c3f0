' Stand-in for the ERP host: one parameter of a test step.
Namespace Telroro.BusinessRules.BE
  Public Class Param
    Public Property ParamName As String
    Public Property ParamValue As Object
  End Class
End Namespace
