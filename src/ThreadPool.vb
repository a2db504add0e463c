Imports System.Threading

''' <summary>
''' Runs work on background threads and reports when it starts and stops being busy: onBusy when
''' the first piece of work starts, onNotBusy when the last one ends (also after Abort), onError
''' with any exception a piece of work throws.
''' </summary>
Public Class ThreadPool
    Public onBusy As Action
    Public onNotBusy As Action
    Public onError As Action(Of Exception)

    Private ReadOnly _threads As New List(Of Thread)

    ''' <summary>Starts work on a thread of its own.</summary>
    Public Sub Run(work As Action)
        Dim t As New Thread(Sub() _Work(work)) With {.IsBackground = True}
        SyncLock _threads
            _threads.Add(t)
            If _threads.Count = 1 AndAlso onBusy IsNot Nothing Then onBusy()
        End SyncLock
        t.Start()
    End Sub

    ''' <summary>
    ''' Stops every running piece of work but the caller's own. Safe to call more than once, from
    ''' the UI thread or from the pool's own work.
    ''' </summary>
    Public Sub Abort()
        Dim others As List(Of Thread)
        SyncLock _threads
            others = _threads.Where(Function(t) t IsNot Thread.CurrentThread).ToList()
        End SyncLock
        For Each t In others
            t.Abort()
        Next
    End Sub

    Private Sub _Work(work As Action)
        Try
            work()
        Catch ex As ThreadAbortException
            Thread.ResetAbort()
        Catch ex As Exception
            If onError IsNot Nothing Then onError(ex)
        Finally
            Dim last As Boolean
            SyncLock _threads
                _threads.Remove(Thread.CurrentThread)
                last = _threads.Count = 0
            End SyncLock
            If last AndAlso onNotBusy IsNot Nothing Then onNotBusy()
        End Try
    End Sub
End Class
