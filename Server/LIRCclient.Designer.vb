Namespace Client
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class LIRCclient
        Inherits System.Windows.Forms.Form

        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.ListBox1 = New System.Windows.Forms.ListBox
            Me.SuspendLayout()
            '
            'ListBox1
            '
            Me.ListBox1.Dock = System.Windows.Forms.DockStyle.Fill
            Me.ListBox1.FormattingEnabled = True
            Me.ListBox1.Location = New System.Drawing.Point(0, 0)
            Me.ListBox1.Name = "ListBox1"
            Me.ListBox1.Size = New System.Drawing.Size(292, 262)
            Me.ListBox1.TabIndex = 0
            '
            'LIRCclient
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.ClientSize = New System.Drawing.Size(292, 262)
            Me.Controls.Add(Me.ListBox1)
            Me.Name = "LIRCclient"
            Me.Text = "Client"
            Me.ResumeLayout(False)

        End Sub
        Friend WithEvents ListBox1 As System.Windows.Forms.ListBox

    End Class
End Namespace
