Imports System.Threading

''' <summary>
''' Runs the tasks queued to it on the thread pool, in the order they were queued, at most
''' maxDegreeOfParallelism at once.
''' </summary>
Public Class LimitedConcurrencyLevelTaskScheduler
    Inherits TaskScheduler

    Private ReadOnly queued As New LinkedList(Of Task)
    Private ReadOnly maxDegree As Integer
    Private running As Integer

    Public Sub New(maxDegreeOfParallelism As Integer)
        maxDegree = maxDegreeOfParallelism
    End Sub

    Public Overrides ReadOnly Property MaximumConcurrencyLevel As Integer
        Get
            Return maxDegree
        End Get
    End Property

    Protected Overrides Sub QueueTask(task As Task)
        SyncLock queued
            queued.AddLast(task)
            If running >= maxDegree Then Return
            running += 1
        End SyncLock
        ThreadPool.UnsafeQueueUserWorkItem(AddressOf RunQueued, Nothing)
    End Sub

    ' Each of the at most maxDegree workers runs queued tasks until none is left.
    Private Sub RunQueued(state As Object)
        Do
            Dim task As Task
            SyncLock queued
                If queued.Count = 0 Then
                    running -= 1
                    Return
                End If
                task = queued.First.Value
                queued.RemoveFirst()
            End SyncLock
            TryExecuteTask(task)
        Loop
    End Sub

    ' A task is never run inline on a waiting thread, which would add to the workers' count.
    Protected Overrides Function TryExecuteTaskInline(task As Task, taskWasPreviouslyQueued As Boolean) As Boolean
        Return False
    End Function

    Protected Overrides Function GetScheduledTasks() As IEnumerable(Of Task)
        SyncLock queued
            Return queued.ToArray()
        End SyncLock
    End Function
End Class
