Imports System.Collections.Concurrent
Imports System.Threading
Imports VideoLibrary

Namespace P005
  ''' <summary>Every device call of a camera runs through its scheduler: one thread, in order.</summary>
  Public Class SchedulerTests
    <Fact>
    Public Sub Scheduler_RunsInOrderOnOneOwnThread_AndPassesFailuresOn()
      Dim ts As New SingleThreadTaskScheduler(CancellationToken.None)
      ts.Start()
      Dim runs As New ConcurrentQueue(Of (Index As Integer, Thread As Integer))
      Dim work = Enumerable.Range(0, 20).Select(Function(i) ts.Schedule(Sub()
                                                                          Thread.Sleep(If(i Mod 3 = 0, 2, 0))
                                                                          runs.Enqueue((i, Thread.CurrentThread.ManagedThreadId))
                                                                        End Sub)).ToArray()
      Task.WaitAll(work)
      Assert.Equal(Enumerable.Range(0, 20), runs.Select(Function(r) r.Index))
      Dim worker = Assert.Single(runs.Select(Function(r) r.Thread).Distinct())
      Assert.NotEqual(Thread.CurrentThread.ManagedThreadId, worker)

      Dim failing = ts.Schedule(Sub() Throw New TimeoutException())
      Assert.IsType(Of TimeoutException)(Assert.Throws(Of AggregateException)(Sub() failing.Wait()).InnerException)
      ts.Complete()
    End Sub
  End Class
End Namespace
