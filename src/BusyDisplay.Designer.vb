<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BusyDisplay
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.bar = New System.Windows.Forms.ProgressBar()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'bar
        '
        Me.bar.Location = New System.Drawing.Point(0, 0)
        Me.bar.MarqueeAnimationSpeed = 20
        Me.bar.Name = "bar"
        Me.bar.Size = New System.Drawing.Size(248, 33)
        Me.bar.Step = 1
        Me.bar.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.bar.TabIndex = 0
        '
        'lblTitle
        '
        Me.lblTitle.Location = New System.Drawing.Point(6, 6)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(220, 16)
        Me.lblTitle.TabIndex = 1
        Me.lblTitle.Text = "j_`"
        Me.lblTitle.Visible = False
        '
        'btnStop
        '
        Me.btnStop.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.btnStop.Location = New System.Drawing.Point(167, 6)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(75, 23)
        Me.btnStop.TabIndex = 2
        Me.btnStop.Text = "Force Stop"
        Me.btnStop.UseVisualStyleBackColor = True
        Me.btnStop.Visible = False
        '
        'BusyDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnStop)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.bar)
        Me.Name = "BusyDisplay"
        Me.Size = New System.Drawing.Size(248, 33)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents bar As ProgressBar
    Friend WithEvents lblTitle As Label
    Friend WithEvents btnStop As Button
End Class
