Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' Runs every task queued to it on one own thread, one after the other in the order they were
''' queued. Each camera has one, so the calls on its device never overlap. Complete lets the queued
''' tasks finish and then ends the thread; the token ends it at once.
''' </summary>
Friend Class SingleThreadTaskScheduler
    Inherits TaskScheduler

    Private ReadOnly tasks As New BlockingCollection(Of Task)
    Private ReadOnly token As CancellationToken
    Private worker As Thread

    Friend Sub New(token As CancellationToken)
        Me.token = token
    End Sub

    Friend Sub Start()
        worker = New Thread(AddressOf Work) With {.IsBackground = True, .Name = NameOf(SingleThreadTaskScheduler)}
        worker.Start()
    End Sub

    ''' <summary>
    ''' Queues the action; the task completes when it has run, with the action's exception if any.
    ''' </summary>
    Friend Function Schedule(action As Action) As Task
        Return Task.Factory.StartNew(action, CancellationToken.None, TaskCreationOptions.None, Me)
    End Function

    Friend Sub Complete()
        tasks.CompleteAdding()
    End Sub

    Private Sub Work()
        Try
            For Each t As Task In tasks.GetConsumingEnumerable(token)
                TryExecuteTask(t)
            Next
        Catch ex As OperationCanceledException
        End Try
    End Sub

    Protected Overrides Sub QueueTask(task As Task)
        tasks.Add(task)
    End Sub

    ''' <summary>
    ''' Only the scheduler's own thread runs a task inline, so nothing escapes the one thread.
    ''' </summary>
    Protected Overrides Function TryExecuteTaskInline(task As Task, taskWasPreviouslyQueued As Boolean) As Boolean
        If Thread.CurrentThread IsNot worker OrElse taskWasPreviouslyQueued Then Return False
        Return TryExecuteTask(task)
    End Function

    Protected Overrides Function GetScheduledTasks() As IEnumerable(Of Task)
        Return tasks.ToArray()
    End Function
End Class
