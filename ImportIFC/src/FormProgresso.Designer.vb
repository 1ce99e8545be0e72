<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormProgresso
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.LabelStatus = New System.Windows.Forms.Label()
        Me.btnCancelar = New System.Windows.Forms.Button()
        Me.lblSubProgress = New System.Windows.Forms.Label()
        Me.txtSubProgress = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 39)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(517, 23)
        Me.ProgressBar1.TabIndex = 0
        '
        'LabelStatus
        '
        Me.LabelStatus.AutoSize = True
        Me.LabelStatus.Location = New System.Drawing.Point(12, 20)
        Me.LabelStatus.Name = "LabelStatus"
        Me.LabelStatus.Size = New System.Drawing.Size(39, 13)
        Me.LabelStatus.TabIndex = 1
        Me.LabelStatus.Text = "Label1"
        Me.LabelStatus.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'btnCancelar
        '
        Me.btnCancelar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancelar.Location = New System.Drawing.Point(454, 68)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(75, 23)
        Me.btnCancelar.TabIndex = 2
        Me.btnCancelar.Text = "Cancel"
        Me.btnCancelar.UseVisualStyleBackColor = True
        '
        'lblSubProgress
        '
        Me.lblSubProgress.AutoSize = True
        Me.lblSubProgress.Location = New System.Drawing.Point(12, 68)
        Me.lblSubProgress.Name = "lblSubProgress"
        Me.lblSubProgress.Size = New System.Drawing.Size(92, 13)
        Me.lblSubProgress.TabIndex = 3
        Me.lblSubProgress.Text = "Progress Element:"
        Me.lblSubProgress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblSubProgress.Visible = False
        '
        'txtSubProgress
        '
        Me.txtSubProgress.AutoSize = True
        Me.txtSubProgress.Location = New System.Drawing.Point(110, 68)
        Me.txtSubProgress.Name = "txtSubProgress"
        Me.txtSubProgress.Size = New System.Drawing.Size(33, 13)
        Me.txtSubProgress.TabIndex = 4
        Me.txtSubProgress.Text = "100%"
        Me.txtSubProgress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.txtSubProgress.Visible = False
        '
        'FormProgresso
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(549, 121)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtSubProgress)
        Me.Controls.Add(Me.lblSubProgress)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.LabelStatus)
        Me.Controls.Add(Me.ProgressBar1)
        Me.MaximumSize = New System.Drawing.Size(565, 160)
        Me.MinimumSize = New System.Drawing.Size(565, 160)
        Me.Name = "FormProgresso"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Progress"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents LabelStatus As System.Windows.Forms.Label
    Friend WithEvents btnCancelar As System.Windows.Forms.Button
    Friend WithEvents lblSubProgress As System.Windows.Forms.Label
    Friend WithEvents txtSubProgress As System.Windows.Forms.Label
End Class
