Imports Telroro.Tests.Actions.Common

Public Class CommonTests
  <Test>
  Public Sub SetTimeInHeapStoresTheCurrentTimeInMilliseconds()
    Dim heap As New Dictionary(Of String, Object)
    ' Both bounds are whole milliseconds taken from DateTime.Now ticks, the Decimal value the
    ' action is expected to store. The + 1 leaves room for rounding.
    Dim before As Decimal = CDec(DateTime.Now.Ticks \ TimeSpan.TicksPerMillisecond)
    Run(New SetTimeInHeap(Nothing, heap, MakeParams("variableName", "now")))
    Dim after As Decimal = CDec(DateTime.Now.Ticks \ TimeSpan.TicksPerMillisecond)
    Assert.IsInstanceOf(Of Decimal)(heap("now"))
    Assert.That(heap("now"), Iz.InRange(before, after + 1))
  End Sub

  <Test>
  Public Sub SleepWaitsTheGivenTimeAndNotForZeroOrLess()
    Dim watch As Stopwatch = Stopwatch.StartNew()
    Run(New Sleep(Nothing, Nothing, MakeParams("sleepTimeInMilliSeconds", "100")))
    ' 90 rather than 100 allows for timer resolution.
    Assert.That(watch.ElapsedMilliseconds, Iz.GreaterThanOrEqualTo(90))
    ' This runs on a task so that a blocking sleep fails the 5-second wait instead of hanging the
    ' test.
    Dim negative As Task = Task.Run(Sub() Run(New Sleep(Nothing, Nothing, MakeParams("sleepTimeInMilliSeconds", "-1"))))
    Assert.IsTrue(negative.Wait(5000), "A negative time must not block")
  End Sub
End Class
