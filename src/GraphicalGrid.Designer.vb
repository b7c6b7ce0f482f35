<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GraphicalGrid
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
        Me.DisplayBox = New System.Windows.Forms.PictureBox()
        Me.ScrollBarBox = New System.Windows.Forms.PictureBox()
        CType(Me.DisplayBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ScrollBarBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DisplayBox
        '
        Me.DisplayBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DisplayBox.Location = New System.Drawing.Point(0, 0)
        Me.DisplayBox.Name = "Disp"
        Me.DisplayBox.Size = New System.Drawing.Size(150, 150)
        Me.DisplayBox.TabIndex = 0
        Me.DisplayBox.TabStop = False
        '
        'ScrollBarBox
        '
        Me.ScrollBarBox.Location = New System.Drawing.Point(122, 33)
        Me.ScrollBarBox.Name = "ScrollBar"
        Me.ScrollBarBox.Size = New System.Drawing.Size(12, 88)
        Me.ScrollBarBox.TabIndex = 1
        Me.ScrollBarBox.TabStop = False
        '
        'GraphicalGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ScrollBarBox)
        Me.Controls.Add(Me.DisplayBox)
        Me.Name = "ucGraphicalGrid"
        CType(Me.DisplayBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ScrollBarBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DisplayBox As System.Windows.Forms.PictureBox
    Friend WithEvents ScrollBarBox As System.Windows.Forms.PictureBox

End Class
