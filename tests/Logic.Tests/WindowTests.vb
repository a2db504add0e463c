''' <summary>
''' Icon and bitmap resizing, and the detached-processes window (run under xvfb-run). The window tests
''' wait on events and conditions only; a pool's work waits on a gate the test opens.
''' </summary>
Public Class WindowTests
    ''' <summary>
    ''' Every wait in these tests is bounded by this value, so a broken window or pool fails the
    ''' test after 30 seconds instead of hanging the run.
    ''' </summary>
    Private Shared ReadOnly Patience As TimeSpan = TimeSpan.FromSeconds(30)

    <Fact>
    Public Sub BitmapAndIconAreResized()
        ' The source is split down the middle: the left 16 columns are red and the right 16 are
        ' blue.
        Using bm As New Bitmap(32, 32)
            Using g = Graphics.FromImage(bm)
                g.Clear(Color.Red)
                g.FillRectangle(Brushes.Blue, 16, 0, 16, 32)
            End Using
            Dim small = bm.Resized(16, 8)
            Assert.Equal(New Size(16, 8), small.Size)
            ' After scaling to 16x8, x=2 maps back to about source x=4 (red) and x=13 to about
            ' x=26 (blue). Sampling away from the boundary at x=8 keeps any interpolation blending
            ' out of the check.
            Assert.Equal({Color.Red.ToArgb(), Color.Blue.ToArgb()}, {small.GetPixel(2, 4).ToArgb(), small.GetPixel(13, 4).ToArgb()})

            ' GetHicon builds an icon from the bitmap, so resizing to 48x48 exercises upscaling
            ' from 32x32.
            Using ico = Icon.FromHandle(bm.GetHicon())
                Assert.Equal(New Size(48, 48), ico.Resized(48, 48).Size)
            End Using
        End Using
    End Sub

    ''' <summary>Runs f on the window's thread.</summary>
    Private Shared Function OnWindow(Of T)(window As DetachedProcesses, f As Func(Of T)) As T
        ' Invoke blocks until f has run on the window's thread and returns Object, hence the cast.
        ' Controls must be read on that thread.
        Return DirectCast(window.Invoke(f), T)
    End Function

    Private Shared Function StripCount(window As DetachedProcesses) As Integer
        Return OnWindow(window, Function() window.pnlProcesses.Controls.Count)
    End Function

    Private Shared Function Closed(window As DetachedProcesses) As ManualResetEvent
        Dim signal As New ManualResetEvent(False)
        ' The handler is added on the window's own thread, so adding it cannot race with the
        ' window raising FormClosed there. The returned event lets callers wait with a timeout.
        OnWindow(window, Function()
                             AddHandler window.FormClosed, Sub() signal.Set()
                             Return True
                         End Function)
        Return signal
    End Function

    ''' <summary>
    ''' Polls every 10 ms. After Patience it returns False, so the assertion fails instead of the
    ''' test hanging.
    ''' </summary>
    Private Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim until = Date.Now + Patience
        While Not condition()
            If Date.Now > until Then Return False
            Thread.Sleep(10)
        End While
        Return True
    End Function

    ''' <summary>Work that waits for the gate; aborted is set when the pool aborts it.</summary>
    Private Shared Function Work(gate As WaitHandle, aborted As ManualResetEvent, Optional started As ManualResetEvent = Nothing) As Action
        Return Sub()
                   Try
                       ' Set before blocking, so a test can wait for the work to be inside the Try
                       ' before it aborts it.
                       started?.Set()
                       gate.WaitOne(Patience)
                   Catch ex As ThreadAbortException
                       aborted.Set()
                   End Try
               End Sub
    End Function

    <Fact>
    Public Sub WindowShowsAStripPerPoolAndClosesWhenTheLastEnds()
        Dim window = DetachedProcesses.Instance
        ' The window's thread is captured so the test can later check that it ends after the
        ' window closes.
        Dim windowThread = OnWindow(window, Function() Thread.CurrentThread)
        ' Subscribed before any pool can end, so the close cannot be missed.
        Dim windowClosed = Closed(window)
        ' Both pools share one aborted event, so an abort of either would show in the check at 85.
        Dim gate1 As New ManualResetEvent(False), gate2 As New ManualResetEvent(False), aborted As New ManualResetEvent(False)
        Try
            Dim pool1 As New ThreadPool(), pool2 As New ThreadPool()
            window.Attach("Billing export", pool1)
            window.Attach("Driver import", pool2)
            pool1.Run(Work(gate1, aborted))
            pool2.Run(Work(gate2, aborted))
            Assert.Equal({"Billing export", "Driver import"}, OnWindow(window, Function() window.pnlProcesses.Controls.Cast(Of BusyDisplay)().
                         Where(Function(s) s.Visible).Select(Function(s) s.lblTitle.Text).OrderBy(Function(s) s).ToArray()))

            ' Ending pool1's work removes its strip, but the window stays open while pool2 is
            ' busy.
            gate1.Set()
            Assert.True(WaitFor(Function() StripCount(window) = 1))
            Assert.False(windowClosed.WaitOne(0))
            gate2.Set()
            ' The last pool ending closes the window by itself, with no abort.
            Assert.True(windowClosed.WaitOne(Patience))
            Assert.False(aborted.WaitOne(0))
        Finally
            ' Opening the gates here frees the worker threads even when an assertion above has
            ' failed.
            gate1.Set()
            gate2.Set()
        End Try

        ' The closed window is let go at once: the next caller gets a new one, which closes at once with no pools.
        Dim second = DetachedProcesses.Instance
        Assert.NotSame(window, second)
        ' Closing also ends the first window's thread.
        Assert.True(windowThread.Join(Patience))
        Dim secondClosed = Closed(second)
        ' With nothing attached, Close takes effect at once.
        OnWindow(second, Function()
                             second.Close()
                             Return True
                         End Function)
        Assert.True(secondClosed.WaitOne(Patience))
    End Sub

    <Fact>
    Public Sub ForceStopAbortsItsOwnPool()
        Dim window = DetachedProcesses.Instance
        Dim windowClosed = Closed(window)
        Dim gate As New ManualResetEvent(False), aborted1 As New ManualResetEvent(False), aborted2 As New ManualResetEvent(False)
        Dim started As New ManualResetEvent(False)
        Try
            Dim pool1 As New ThreadPool(), pool2 As New ThreadPool()
            Dim strip1 = window.Attach("Stop me", pool1)
            window.Attach("Keep me", pool2)
            pool1.Run(Work(gate, aborted1, started))
            ' Both works wait on the same gate, so only the Stop click can explain aborted1 being
            ' set.
            pool2.Run(Work(gate, aborted2))
            ' Without this wait, the abort could arrive before the work's Try, and aborted1 would
            ' never be set.
            Assert.True(started.WaitOne(Patience))
            OnWindow(window, Function()
                                 strip1.btnStop.PerformClick()
                                 Return True
                             End Function)
            Assert.True(aborted1.WaitOne(Patience))
            ' The stopped pool's strip is removed, while the other pool keeps the window open.
            Assert.True(WaitFor(Function() StripCount(window) = 1))

            gate.Set()
            Assert.True(windowClosed.WaitOne(Patience))
            ' Force-stopping one strip leaves the other pool's work alone.
            Assert.False(aborted2.WaitOne(0))
        Finally
            gate.Set()
        End Try
    End Sub

    <Fact>
    Public Sub ClosingAbortsTheRunningPoolAndWaitsForIt()
        Dim window = DetachedProcesses.Instance
        Dim windowClosed = Closed(window)
        Dim gate As New ManualResetEvent(False), aborted As New ManualResetEvent(False), started As New ManualResetEvent(False)
        Dim cleaningUp As New ManualResetEvent(False), cleanedUp As New ManualResetEvent(False)
        Try
            Dim pool As New ThreadPool()
            window.Attach("Long job", pool)
            ' The work is aborted, then takes its time to clean up; the window waits for it.
            pool.Run(Sub()
                         Try
                             ' The abort is caught inside Work. This Finally then simulates slow
                             ' cleanup that holds the pool busy.
                             Work(gate, aborted, started)()
                         Finally
                             cleaningUp.Set()
                             ' Blocks until the test releases it, which keeps the aborted pool
                             ' from ending.
                             cleanedUp.WaitOne(Patience)
                         End Try
                     End Sub)
            Assert.True(started.WaitOne(Patience))
            OnWindow(window, Function()
                                 window.Close()
                                 Return True
                             End Function)
            Assert.True(aborted.WaitOne(Patience))
            Assert.True(cleaningUp.WaitOne(Patience))
            ' While cleanup is blocked, the window is still visible and not closed, which shows
            ' that closing waits for the pool to end.
            Assert.True(OnWindow(window, Function() window.Visible))
            Assert.False(windowClosed.WaitOne(0))

            ' Releasing the cleanup lets the pool end, and only then does the window finish
            ' closing.
            cleanedUp.Set()
            Assert.True(windowClosed.WaitOne(Patience))
        Finally
            gate.Set()
            cleanedUp.Set()
        End Try
    End Sub

    <Fact>
    Public Sub FailingWorkStopsItsPool()
        Dim window = DetachedProcesses.Instance
        Dim windowClosed = Closed(window)
        Dim gate As New ManualResetEvent(False), aborted As New ManualResetEvent(False), started As New ManualResetEvent(False)
        Try
            Dim pool As New ThreadPool()
            window.Attach("Fails", pool)
            pool.Run(Work(gate, aborted, started))
            pool.Run(Sub()
                         ' The exception is held back until the first work is inside its Try, so
                         ' the abort it triggers is observable through aborted.
                         started.WaitOne(Patience)
                         Throw New InvalidOperationException("boom")
                     End Sub)
            Assert.True(aborted.WaitOne(Patience))
            ' Once the failed pool has stopped, no pools remain, so the window closes.
            Assert.True(windowClosed.WaitOne(Patience))
        Finally
            gate.Set()
        End Try
    End Sub

    <Fact>
    Public Sub AbortRightAfterRunStillEndsThePool()
        ' Abort may come before the new thread has begun its work: the pool must still end, or the window
        ' could never close.
        Dim gate As New ManualResetEvent(False)
        Try
            ' Repeated because the race between Abort and the thread's start may not occur in
            ' every round.
            For round = 1 To 10
                Dim pool As New ThreadPool(), notBusy As New ManualResetEvent(False)
                ' This callback is how the test sees the pool end. Without it, the window could
                ' never learn that it may close.
                pool.onNotBusy = Sub() notBusy.Set()
                pool.Run(Sub() gate.WaitOne(Patience))
                pool.Abort()
                Assert.True(notBusy.WaitOne(Patience), "round " & round)
            Next
        Finally
            ' Releases any work that was not aborted, so no threads outlive the test.
            gate.Set()
        End Try
    End Sub
End Class
