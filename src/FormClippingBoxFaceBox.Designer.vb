Imports Grasshopper

Partial Class FormClippingBoxFaceBox
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing Then DetachGrasshopperCanvasDismissHookInternal()
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents TextBox1 As TextBox

    Private Sub InitializeComponent()
        Me.TextBox1 = New TextBox()
        Me.SuspendLayout()
        ' 
        ' TextBox1
        ' 
        Me.TextBox1.Dock = DockStyle.Fill
        Me.TextBox1.Location = New Point(0, 0)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New Size(100, 20)
        Me.TextBox1.TabIndex = 0
        Me.TextBox1.Multiline = False
        Me.TextBox1.AcceptsReturn = False
        Me.TextBox1.BackColor = Color.White
        Me.TextBox1.ForeColor = Color.Black
        ' Flat: square corners, solid frame.
        Me.TextBox1.BorderStyle = BorderStyle.FixedSingle
        ' 
        ' FormClippingBoxFaceBox
        ' 
        Me.AutoScaleDimensions = New SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(100, 20)
        Me.Controls.Add(Me.TextBox1)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.Manual
        Me.MaximumSize = New Size(100, 20)
        Me.MinimumSize = New Size(100, 20)
        Me.Name = "FormClippingBoxFaceBox"
        Me.Text = "ClipBoxFaceValue"
        ' Inline value editing on the face spine. Top-level frameless popup.
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.BackColor = Color.White
        Me.Owner = Instances.DocumentEditor
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
