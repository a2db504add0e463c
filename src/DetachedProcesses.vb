' Runs a single progress window on its own thread to show background ThreadPool jobs. If no window
' is open, Instance starts one with ShowDialog on a new thread. It then blocks the caller until
' the Shown event sets the ready signal, so Attach can be called right away. Attach runs on the
' window thread, adds one BusyDisplay per pool and wires that pool's callbacks. The window refuses
' to close while any pool is still listed, and it closes itself once the last pool reports not
' busy.
Imports System.Threading

Class DetachedProcesses
    Private Shared _instance As DetachedProcesses
    Private Shared _readySignal As EventWaitHandle
    Public Shared ReadOnly Property Instance As DetachedProcesses
        Get
            _CreateInstance()
            Return _instance
        End Get
    End Property
    Public Sub New()
        InitializeComponent()
        PictureBox1.Image = My.Resources.warning
    End Sub

    Private _pools As New List(Of ThreadPool)
    Public Function Attach(title As String, pool As ThreadPool) As BusyDisplay
        If InvokeRequired Then
            Return Invoke(Function() Attach(title, pool))
        End If

        ' Create the display control
        Dim offset As Integer = pnlProcesses.Controls.Count * 62
        Dim display = New BusyDisplay(pnlProcesses, offset, title, pool)

        _pools.Add(pool)

        ' Enable handlers
        pool.onBusy = Sub()
                          BeginInvoke(Sub() display.Show())
                      End Sub
        pool.onNotBusy = Sub()
                             BeginInvoke(Sub()
                                             pnlProcesses.Controls.Remove(display)
                                             _pools.Remove(pool)

                                             If _pools.Count = 0 Then
                                                 Close()
                                             End If
                                         End Sub)
                         End Sub
        pool.onError = Sub(ex)
                           [Error].Log(ex)
                           pool.Abort()
                       End Sub

        Return display
    End Function


    Private Sub Me_Show(sender As Object, e As EventArgs) Handles Me.Shown
        _readySignal.Set()
    End Sub

    Private Sub Me_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' A later Instance opens a new window.
        _instance = Nothing
    End Sub

    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Abort whatever's running
        For Each pool In _pools
            pool.Abort()
        Next

        ' Abort does not empty _pools. Pools leave the list only through onNotBusy, and the
        ' removal of the last one calls Close again.
        If _pools.Count <> 0 Then
            ' We don't want you to go anywhere, NOT YET!
            e.Cancel = True
        End If
    End Sub


    Private Shared Sub _CreateInstance()
        If _instance IsNot Nothing Then Return
        _readySignal = New EventWaitHandle(False, EventResetMode.ManualReset)

        Dim t = New Thread(
            Sub()
                _instance = New DetachedProcesses()
                _instance.ShowDialog()
            End Sub)

        t.Start()
        _readySignal.WaitOne()
    End Sub

End Class
