<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fm_RunLogDisplay
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tb_RunLogTxt = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'tb_RunLogTxt
        '
        Me.tb_RunLogTxt.Location = New System.Drawing.Point(10, 8)
        Me.tb_RunLogTxt.Multiline = True
        Me.tb_RunLogTxt.Name = "tb_RunLogTxt"
        Me.tb_RunLogTxt.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tb_RunLogTxt.Size = New System.Drawing.Size(854, 717)
        Me.tb_RunLogTxt.TabIndex = 0
        '
        'fm_RunLogDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(986, 733)
        Me.Controls.Add(Me.tb_RunLogTxt)
        Me.Name = "fm_RunLogDisplay"
        Me.Text = "Run log display"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents tb_RunLogTxt As System.Windows.Forms.TextBox

End Class
