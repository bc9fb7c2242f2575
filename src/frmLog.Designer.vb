<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLog
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.TextLog = New System.Windows.Forms.TextBox
		Me.ButtonAbort = New System.Windows.Forms.Button
		Me.SuspendLayout()
		'
		'TextLog
		'
		Me.TextLog.Location = New System.Drawing.Point(12, 12)
		Me.TextLog.Multiline = True
		Me.TextLog.Name = "TextLog"
		Me.TextLog.ReadOnly = True
		Me.TextLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
		Me.TextLog.Size = New System.Drawing.Size(560, 300)
		Me.TextLog.TabIndex = 0
		'
		'ButtonAbort
		'
		Me.ButtonAbort.Location = New System.Drawing.Point(192, 320)
		Me.ButtonAbort.Name = "ButtonAbort"
		Me.ButtonAbort.Size = New System.Drawing.Size(200, 28)
		Me.ButtonAbort.TabIndex = 1
		Me.ButtonAbort.Text = "Abort"
		Me.ButtonAbort.UseVisualStyleBackColor = True
		'
		'frmLog
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(584, 360)
		Me.Controls.Add(Me.ButtonAbort)
		Me.Controls.Add(Me.TextLog)
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmLog"
		Me.Text = "SkySolve Log"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents TextLog As System.Windows.Forms.TextBox
	Friend WithEvents ButtonAbort As System.Windows.Forms.Button
End Class
