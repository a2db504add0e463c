''' <summary>
''' A progress panel with a bar and a stop button, placed on a parent control and tied to a
''' ThreadPool so that Stop aborts its work. Show centers it over the parent kept at construction
''' and Hide detaches it, so the pair can be repeated.
''' </summary>
Friend Class BusyDisplay

    Dim _parent As Control
    Dim _pool As ThreadPool

    Public Property IntervalCount As Integer
        Get
            Return bar.Maximum
        End Get
        Set(value As Integer)
            bar.Maximum = value
        End Set
    End Property

    Public Sub New(ByVal parent As Control, ByVal pool As ThreadPool)

        ' This call is required by Visual Studio.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _pool = pool
        _parent = parent
    End Sub

    Public Sub New(ByVal parent As Control, ByVal offset As Integer, ByVal title As String, ByVal pool As ThreadPool)

        ' This call is required by Visual Studio.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _pool = pool
        _parent = parent
        ' Attached at once here as a full-width strip at the given vertical offset, while the
        ' shorter constructor waits for Show.
        Me.Parent = parent

        Me.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
        Me.Height = 61
        Me.Width = parent.ClientSize.Width
        Me.Left = 0
        Me.Top = offset

        bar.Left = 6
        bar.Top = 25
        bar.Height = 20

        BackColor = SystemColors.Control
        btnStop.Visible = True
        lblTitle.Visible = True
        lblTitle.Text = title
    End Sub

    Public Sub Show()
        Me.Parent = _parent
        Me.Anchor = AnchorStyles.None
        ' Centered by halves, so a 61-high panel over a 400-high parent gives 169.5, which is
        ' stored as 170 when converted to Integer.
        Me.Top = Me.Parent.Height / 2.0 - Me.Height / 2.0
        Me.Left = Me.Parent.Width / 2.0 - Me.Width / 2.0
        Me.BringToFront()
    End Sub

    Public Sub Hide()
        If Me.Parent IsNot Nothing Then Me.Parent.Controls.Remove(Me)
    End Sub

    Private Sub btnStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStop.Click
        _pool.Abort()
    End Sub

End Class
