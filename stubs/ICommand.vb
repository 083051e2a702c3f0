' Stand-in for the ERP host: the command interface through which its test runner runs each step.
Namespace Telroro.Framework.Platform.DevPatterns
  Public Interface ICommand
    Sub PreExecute()
    Sub Execute()
    Sub PostExecute()
    Sub CatchExecute(ByVal ex As Exception)
    Sub FinallyExecute()
    Sub PreUndo()
    Sub Undo()
    Sub PostUndo()
    Sub CatchUndo(ByVal ex As Exception)
    Sub FinallyUndo()
  End Interface
End Namespace
