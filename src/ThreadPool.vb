''' <summary>
''' Runs work on background threads and reports when it starts and stops being busy: onBusy when
''' the first piece of work starts, onNotBusy when the last one ends (also after Abort), onError
''' with any exception a piece of work throws.
''' </summary>
Public Class ThreadPool
    Public onBusy As Action
    Public onNotBusy As Action
    Public onError As Action(Of Exception)

    ' Threads inside their work (the ones Abort stops), pieces of work not yet ended, Abort calls so far.
    Private ReadOnly _threads As New List(Of Thread)
    Private _count As Integer
    Private _aborts As Integer

    ''' <summary>Starts work on a thread of its own.</summary>
    Public Sub Run(work As Action)
        Dim aborts As Integer
        SyncLock _threads
            aborts = _aborts
            _count += 1
            If _count = 1 AndAlso onBusy IsNot Nothing Then onBusy()
        End SyncLock
        Dim t As New Thread(Sub() _Work(work, aborts)) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>
    ''' Stops every piece of work started before the call but the caller's own. Safe to call more
    ''' than once, from the UI thread or from the pool's own work.
    ''' </summary>
    Public Sub Abort()
        Dim others As List(Of Thread)
        SyncLock _threads
            _aborts += 1
            others = _threads.Where(Function(t) t IsNot Thread.CurrentThread).ToList()
        End SyncLock
        For Each t In others
            t.Abort()
        Next
    End Sub

    ''' <summary>
    ''' A thread is aborted only once it is inside the Try, so the Finally always counts it out; work
    ''' whose thread had not got that far when Abort came does not run.
    ''' </summary>
    Private Sub _Work(work As Action, aborts As Integer)
        Try
            SyncLock _threads
                If _aborts <> aborts Then Return
                _threads.Add(Thread.CurrentThread)
            End SyncLock
            work()
        Catch ex As ThreadAbortException
            Thread.ResetAbort()
        Catch ex As Exception
            If onError IsNot Nothing Then onError(ex)
        Finally
            Dim last As Boolean
            SyncLock _threads
                _threads.Remove(Thread.CurrentThread)
                _count -= 1
                last = _count = 0
            End SyncLock
            If last AndAlso onNotBusy IsNot Nothing Then onNotBusy()
        End Try
    End Sub
End Class
