Imports System.Threading
Imports WindowsControlLibrary

''' <summary>The rules the export rests on: month pieces and the task scheduler's limit.</summary>
Public Class RuleTests

    ''' <summary>
    ''' GetMonthStr fills the list with one piece per calendar month the period touches. The first
    ''' piece keeps the start time and the last keeps the end time. Each piece in between runs from
    ''' the first of its month at 00:00:00 to its last day at 23:59:59.
    ''' </summary>
    <Fact>
    Public Sub PeriodIsCutAtMonthBoundariesFromTheStartToTheEnd()
        Dim months As New List(Of DateInMonth)
        GetMonthStr(New Date(2017, 11, 15, 8, 0, 0), New Date(2018, 2, 10, 17, 0, 0), months)
        Assert.Equal({"2017-11-15 08:00:00 2017-11-30 23:59:59", "2017-12-01 00:00:00 2017-12-31 23:59:59",
                      "2018-01-01 00:00:00 2018-01-31 23:59:59", "2018-02-01 00:00:00 2018-02-10 17:00:00"},
                     months.Select(Function(m) $"{m.StartDate:yyyy-MM-dd HH:mm:ss} {m.EndDate:yyyy-MM-dd HH:mm:ss}"))
    End Sub

    <Fact>
    Public Sub SchedulerRunsEveryTaskButNoMoreThanItsLimitAtOnce()
        ThreadPool.SetMinThreads(16, 16) ' the pool could run all tasks at once; only the scheduler holds them back
        Dim factory As New TaskFactory(New LimitedConcurrencyLevelTaskScheduler(2))
        Dim running = 0, most = 0, finished = 0
        Dim tasks = Enumerable.Range(1, 12).Select(Function(i) factory.StartNew(
            Sub()
                Dim now = Interlocked.Increment(running)
                ' Math.Max followed by the store is not atomic, so the lock keeps two tasks from
                ' losing a higher count.
                SyncLock factory
                    most = Math.Max(most, now)
                End SyncLock
                ' Each task waits up to two seconds for a second task to run beside it, so the
                ' limit is actually reached rather than the tasks happening to run one at a time.
                SpinWait.SpinUntil(Function() Volatile.Read(running) >= 2, 2000)
                Thread.Sleep(100)
                Interlocked.Decrement(running)
                Interlocked.Increment(finished)
            End Sub)).ToArray()
        Task.WaitAll(tasks)
        Assert.Equal(12, finished)
        ' Exactly 2 shows that the limit was both reached and never passed.
        Assert.Equal(2, most)
    End Sub
End Class
