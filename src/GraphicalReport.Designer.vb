<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GraphicalReport
    Inherits System.Windows.Forms.UserControl

    'UserControl はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.DisplayBox = New System.Windows.Forms.PictureBox()
        Me.ScrollBar = New System.Windows.Forms.PictureBox()
        CType(Me.DisplayBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ScrollBar, System.ComponentModel.ISupportInitialize).BeginInit()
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
        'ScrollBar
        '
        Me.ScrollBar.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.ScrollBar.Location = New System.Drawing.Point(78, 59)
        Me.ScrollBar.Name = "Scrollbar"
        Me.ScrollBar.Size = New System.Drawing.Size(11, 59)
        Me.ScrollBar.TabIndex = 1
        Me.ScrollBar.TabStop = False
        '
        'GraphicalReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ScrollBar)
        Me.Controls.Add(Me.DisplayBox)
        Me.Name = "ucGraphicalReport"
        CType(Me.DisplayBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ScrollBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents DisplayBox As System.Windows.Forms.PictureBox
    Friend WithEvents ScrollBar As System.Windows.Forms.PictureBox

End Class
