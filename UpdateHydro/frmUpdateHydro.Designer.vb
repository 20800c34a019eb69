<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdateHydro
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
        Me.pBar = New System.Windows.Forms.ProgressBar
        Me.lblCurrentProcess = New System.Windows.Forms.Label
        Me.lblProcess = New System.Windows.Forms.Label
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.lblAbort = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'pBar
        '
        Me.pBar.Location = New System.Drawing.Point(12, 39)
        Me.pBar.Name = "pBar"
        Me.pBar.Size = New System.Drawing.Size(249, 23)
        Me.pBar.TabIndex = 0
        '
        'lblCurrentProcess
        '
        Me.lblCurrentProcess.AutoSize = True
        Me.lblCurrentProcess.Location = New System.Drawing.Point(9, 15)
        Me.lblCurrentProcess.Name = "lblCurrentProcess"
        Me.lblCurrentProcess.Size = New System.Drawing.Size(85, 13)
        Me.lblCurrentProcess.TabIndex = 1
        Me.lblCurrentProcess.Text = "Current Process:"
        '
        'lblProcess
        '
        Me.lblProcess.Location = New System.Drawing.Point(96, 15)
        Me.lblProcess.Name = "lblProcess"
        Me.lblProcess.Size = New System.Drawing.Size(183, 23)
        Me.lblProcess.TabIndex = 2
        Me.lblProcess.Text = "Loading data......"
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(198, 66)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(65, 25)
        Me.cmdCancel.TabIndex = 22
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'lblAbort
        '
        Me.lblAbort.Location = New System.Drawing.Point(3, 72)
        Me.lblAbort.Name = "lblAbort"
        Me.lblAbort.Size = New System.Drawing.Size(183, 23)
        Me.lblAbort.TabIndex = 23
        Me.lblAbort.Text = "Will abort at end of current process"
        Me.lblAbort.Visible = False
        '
        'frmUpdateHydro
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(272, 93)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblAbort)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.lblProcess)
        Me.Controls.Add(Me.lblCurrentProcess)
        Me.Controls.Add(Me.pBar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUpdateHydro"
        Me.ShowIcon = False
        Me.Text = "Update Hydrology"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pBar As System.Windows.Forms.ProgressBar
    Friend WithEvents lblCurrentProcess As System.Windows.Forms.Label
    Friend WithEvents lblProcess As System.Windows.Forms.Label
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents lblAbort As System.Windows.Forms.Label
End Class
