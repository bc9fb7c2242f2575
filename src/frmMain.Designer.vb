<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
	Public ToolTip1 As System.Windows.Forms.ToolTip
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.GroupBox1 = New System.Windows.Forms.GroupBox
		Me.TextGeometryTolerance = New System.Windows.Forms.TextBox
		Me.Label3 = New System.Windows.Forms.Label
		Me.TextDistanceThreshold = New System.Windows.Forms.TextBox
		Me.Label2 = New System.Windows.Forms.Label
		Me.TextTimeLimit = New System.Windows.Forms.TextBox
		Me.Label1 = New System.Windows.Forms.Label
		Me.Label4 = New System.Windows.Forms.Label
		Me.TextImagePath = New System.Windows.Forms.TextBox
		Me.ButtonBrowse = New System.Windows.Forms.Button
		Me.ButtonSolve = New System.Windows.Forms.Button
		Me.ButtonClose = New System.Windows.Forms.Button
		Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
		Me.GroupBox2 = New System.Windows.Forms.GroupBox
		Me.ComboBoxCatalog = New System.Windows.Forms.ComboBox
		Me.Label9 = New System.Windows.Forms.Label
		Me.TextHighDec = New System.Windows.Forms.TextBox
		Me.Label8 = New System.Windows.Forms.Label
		Me.TextLowDec = New System.Windows.Forms.TextBox
		Me.Label7 = New System.Windows.Forms.Label
		Me.ButtonCreateDatabase = New System.Windows.Forms.Button
		Me.TextRefFov = New System.Windows.Forms.TextBox
		Me.Label6 = New System.Windows.Forms.Label
		Me.ButtonBrowseCatalog = New System.Windows.Forms.Button
		Me.TextCatalogPath = New System.Windows.Forms.TextBox
		Me.Label5 = New System.Windows.Forms.Label
		Me.OpenFileDialog2 = New System.Windows.Forms.OpenFileDialog
		Me.ButtonAbout = New System.Windows.Forms.Button
		Me.GroupBox1.SuspendLayout()
		Me.GroupBox2.SuspendLayout()
		Me.SuspendLayout()
		'
		'GroupBox1
		'
		Me.GroupBox1.Controls.Add(Me.TextGeometryTolerance)
		Me.GroupBox1.Controls.Add(Me.Label3)
		Me.GroupBox1.Controls.Add(Me.TextDistanceThreshold)
		Me.GroupBox1.Controls.Add(Me.Label2)
		Me.GroupBox1.Controls.Add(Me.TextTimeLimit)
		Me.GroupBox1.Controls.Add(Me.Label1)
		Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
		Me.GroupBox1.Name = "GroupBox1"
		Me.GroupBox1.Size = New System.Drawing.Size(187, 116)
		Me.GroupBox1.TabIndex = 0
		Me.GroupBox1.TabStop = False
		Me.GroupBox1.Text = "Plate Solve Settings"
		Me.ToolTip1.SetToolTip(Me.GroupBox1, "Settings related to the plate solving")
		'
		'TextGeometryTolerance
		'
		Me.TextGeometryTolerance.Location = New System.Drawing.Point(127, 79)
		Me.TextGeometryTolerance.MaxLength = 6
		Me.TextGeometryTolerance.Name = "TextGeometryTolerance"
		Me.TextGeometryTolerance.Size = New System.Drawing.Size(41, 20)
		Me.TextGeometryTolerance.TabIndex = 5
		Me.ToolTip1.SetToolTip(Me.TextGeometryTolerance, resources.GetString("TextGeometryTolerance.ToolTip"))
		'
		'Label3
		'
		Me.Label3.AutoSize = True
		Me.Label3.Location = New System.Drawing.Point(16, 82)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(105, 14)
		Me.Label3.TabIndex = 4
		Me.Label3.Text = "Geometry Tolerance"
		'
		'TextDistanceThreshold
		'
		Me.TextDistanceThreshold.Location = New System.Drawing.Point(127, 50)
		Me.TextDistanceThreshold.MaxLength = 6
		Me.TextDistanceThreshold.Name = "TextDistanceThreshold"
		Me.TextDistanceThreshold.Size = New System.Drawing.Size(41, 20)
		Me.TextDistanceThreshold.TabIndex = 3
		Me.ToolTip1.SetToolTip(Me.TextDistanceThreshold, "Factor indicating the precision with" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "which the image plate scale is known")
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.Location = New System.Drawing.Point(14, 53)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(107, 14)
		Me.Label2.TabIndex = 2
		Me.Label2.Text = "Plate Scale precision"
		Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopCenter
		Me.ToolTip1.SetToolTip(Me.Label2, resources.GetString("Label2.ToolTip"))
		'
		'TextTimeLimit
		'
		Me.TextTimeLimit.Location = New System.Drawing.Point(127, 22)
		Me.TextTimeLimit.MaxLength = 6
		Me.TextTimeLimit.Name = "TextTimeLimit"
		Me.TextTimeLimit.Size = New System.Drawing.Size(41, 20)
		Me.TextTimeLimit.TabIndex = 1
		Me.ToolTip1.SetToolTip(Me.TextTimeLimit, "Time limit in seconds to try" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "and find a plate solution")
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Location = New System.Drawing.Point(42, 25)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(79, 14)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "Solve time limit:"
		'
		'Label4
		'
		Me.Label4.AutoSize = True
		Me.Label4.Location = New System.Drawing.Point(9, 147)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(103, 14)
		Me.Label4.TabIndex = 1
		Me.Label4.Text = "Image path to solve:"
		'
		'TextImagePath
		'
		Me.TextImagePath.AllowDrop = True
		Me.TextImagePath.Location = New System.Drawing.Point(12, 168)
		Me.TextImagePath.Name = "TextImagePath"
		Me.TextImagePath.Size = New System.Drawing.Size(187, 20)
		Me.TextImagePath.TabIndex = 2
		Me.ToolTip1.SetToolTip(Me.TextImagePath, "Path of the image file to solve")
		'
		'ButtonBrowse
		'
		Me.ButtonBrowse.Location = New System.Drawing.Point(142, 144)
		Me.ButtonBrowse.Name = "ButtonBrowse"
		Me.ButtonBrowse.Size = New System.Drawing.Size(57, 20)
		Me.ButtonBrowse.TabIndex = 3
		Me.ButtonBrowse.Text = "Browse"
		Me.ToolTip1.SetToolTip(Me.ButtonBrowse, "Brings up a browse box to select the image file to solve")
		Me.ButtonBrowse.UseVisualStyleBackColor = True
		'
		'ButtonSolve
		'
		Me.ButtonSolve.Location = New System.Drawing.Point(27, 194)
		Me.ButtonSolve.Name = "ButtonSolve"
		Me.ButtonSolve.Size = New System.Drawing.Size(153, 49)
		Me.ButtonSolve.TabIndex = 4
		Me.ButtonSolve.Text = "Solve"
		Me.ToolTip1.SetToolTip(Me.ButtonSolve, "Click to start solving the selected image")
		Me.ButtonSolve.UseVisualStyleBackColor = True
		'
		'ButtonClose
		'
		Me.ButtonClose.Location = New System.Drawing.Point(29, 249)
		Me.ButtonClose.Name = "ButtonClose"
		Me.ButtonClose.Size = New System.Drawing.Size(64, 21)
		Me.ButtonClose.TabIndex = 5
		Me.ButtonClose.Text = "Close"
		Me.ToolTip1.SetToolTip(Me.ButtonClose, "Exit SkySolve")
		Me.ButtonClose.UseVisualStyleBackColor = True
		'
		'OpenFileDialog1
		'
		Me.OpenFileDialog1.Filter = "FITS files|*.fit;*.fits;*.fts|All files|*.*"
		Me.OpenFileDialog1.Title = "Select image file to solve"
		'
		'GroupBox2
		'
		Me.GroupBox2.Controls.Add(Me.ComboBoxCatalog)
		Me.GroupBox2.Controls.Add(Me.Label9)
		Me.GroupBox2.Controls.Add(Me.TextHighDec)
		Me.GroupBox2.Controls.Add(Me.Label8)
		Me.GroupBox2.Controls.Add(Me.TextLowDec)
		Me.GroupBox2.Controls.Add(Me.Label7)
		Me.GroupBox2.Controls.Add(Me.ButtonCreateDatabase)
		Me.GroupBox2.Controls.Add(Me.TextRefFov)
		Me.GroupBox2.Controls.Add(Me.Label6)
		Me.GroupBox2.Controls.Add(Me.ButtonBrowseCatalog)
		Me.GroupBox2.Controls.Add(Me.TextCatalogPath)
		Me.GroupBox2.Controls.Add(Me.Label5)
		Me.GroupBox2.Location = New System.Drawing.Point(215, 12)
		Me.GroupBox2.Name = "GroupBox2"
		Me.GroupBox2.Size = New System.Drawing.Size(199, 265)
		Me.GroupBox2.TabIndex = 6
		Me.GroupBox2.TabStop = False
		Me.GroupBox2.Text = "Database Creation Settings"
		'
		'ComboBoxCatalog
		'
		Me.ComboBoxCatalog.FormattingEnabled = True
		Me.ComboBoxCatalog.Items.AddRange(New Object() {"GSC ACT", "USNO A2.0"})
		Me.ComboBoxCatalog.Location = New System.Drawing.Point(82, 130)
		Me.ComboBoxCatalog.Name = "ComboBoxCatalog"
		Me.ComboBoxCatalog.Size = New System.Drawing.Size(105, 22)
		Me.ComboBoxCatalog.TabIndex = 12
		Me.ToolTip1.SetToolTip(Me.ComboBoxCatalog, "Select the catalog type to use for PinPoint")
		'
		'Label9
		'
		Me.Label9.AutoSize = True
		Me.Label9.Location = New System.Drawing.Point(6, 135)
		Me.Label9.Name = "Label9"
		Me.Label9.Size = New System.Drawing.Size(70, 14)
		Me.Label9.TabIndex = 11
		Me.Label9.Text = "Catalog Type"
		'
		'TextHighDec
		'
		Me.TextHighDec.Location = New System.Drawing.Point(106, 79)
		Me.TextHighDec.Name = "TextHighDec"
		Me.TextHighDec.Size = New System.Drawing.Size(81, 20)
		Me.TextHighDec.TabIndex = 9
		Me.ToolTip1.SetToolTip(Me.TextHighDec, "Upper bounding  declination for which" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "to create the reference database")
		'
		'Label8
		'
		Me.Label8.AutoSize = True
		Me.Label8.Location = New System.Drawing.Point(47, 82)
		Me.Label8.Name = "Label8"
		Me.Label8.Size = New System.Drawing.Size(53, 14)
		Me.Label8.TabIndex = 8
		Me.Label8.Text = "High Dec:"
		'
		'TextLowDec
		'
		Me.TextLowDec.Location = New System.Drawing.Point(106, 50)
		Me.TextLowDec.Name = "TextLowDec"
		Me.TextLowDec.Size = New System.Drawing.Size(81, 20)
		Me.TextLowDec.TabIndex = 7
		Me.ToolTip1.SetToolTip(Me.TextLowDec, "Lower bounding  declination for which" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "to create the reference database")
		'
		'Label7
		'
		Me.Label7.AutoSize = True
		Me.Label7.Location = New System.Drawing.Point(46, 53)
		Me.Label7.Name = "Label7"
		Me.Label7.Size = New System.Drawing.Size(54, 14)
		Me.Label7.TabIndex = 6
		Me.Label7.Text = "Low Dec:"
		'
		'ButtonCreateDatabase
		'
		Me.ButtonCreateDatabase.Location = New System.Drawing.Point(17, 223)
		Me.ButtonCreateDatabase.Name = "ButtonCreateDatabase"
		Me.ButtonCreateDatabase.Size = New System.Drawing.Size(156, 28)
		Me.ButtonCreateDatabase.TabIndex = 5
		Me.ButtonCreateDatabase.Text = "Create Database"
		Me.ToolTip1.SetToolTip(Me.ButtonCreateDatabase, "Create a reference database using the specified parameters")
		Me.ButtonCreateDatabase.UseVisualStyleBackColor = True
		'
		'TextRefFov
		'
		Me.TextRefFov.Location = New System.Drawing.Point(106, 22)
		Me.TextRefFov.Name = "TextRefFov"
		Me.TextRefFov.Size = New System.Drawing.Size(81, 20)
		Me.TextRefFov.TabIndex = 4
		Me.ToolTip1.SetToolTip(Me.TextRefFov, "Image fov in arcmins for which to create a" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "reference shape database." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Dens" & _
				"er catalogs allow the use of smaller" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "reference fov settings." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "GSC ACT = 18 arcmins" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "USNO A2.0 " & _
				"= 12 arcmins")
		'
		'Label6
		'
		Me.Label6.AutoSize = True
		Me.Label6.Location = New System.Drawing.Point(14, 25)
		Me.Label6.Name = "Label6"
		Me.Label6.Size = New System.Drawing.Size(86, 14)
		Me.Label6.TabIndex = 3
		Me.Label6.Text = "Reference FOV:"
		'
		'ButtonBrowseCatalog
		'
		Me.ButtonBrowseCatalog.Location = New System.Drawing.Point(121, 163)
		Me.ButtonBrowseCatalog.Name = "ButtonBrowseCatalog"
		Me.ButtonBrowseCatalog.Size = New System.Drawing.Size(61, 22)
		Me.ButtonBrowseCatalog.TabIndex = 2
		Me.ButtonBrowseCatalog.Text = "Browse"
		Me.ToolTip1.SetToolTip(Me.ButtonBrowseCatalog, "Brings up a browse box to select the base folder of the star catalog")
		Me.ButtonBrowseCatalog.UseVisualStyleBackColor = True
		'
		'TextCatalogPath
		'
		Me.TextCatalogPath.Location = New System.Drawing.Point(6, 190)
		Me.TextCatalogPath.Name = "TextCatalogPath"
		Me.TextCatalogPath.Size = New System.Drawing.Size(181, 20)
		Me.TextCatalogPath.TabIndex = 1
		Me.ToolTip1.SetToolTip(Me.TextCatalogPath, "Base folder of the star catalog")
		'
		'Label5
		'
		Me.Label5.AutoSize = True
		Me.Label5.Location = New System.Drawing.Point(6, 167)
		Me.Label5.Name = "Label5"
		Me.Label5.Size = New System.Drawing.Size(70, 14)
		Me.Label5.TabIndex = 0
		Me.Label5.Text = "Catalog path:"
		'
		'OpenFileDialog2
		'
		Me.OpenFileDialog2.CheckFileExists = False
		'
		'ButtonAbout
		'
		Me.ButtonAbout.Location = New System.Drawing.Point(117, 249)
		Me.ButtonAbout.Name = "ButtonAbout"
		Me.ButtonAbout.Size = New System.Drawing.Size(63, 21)
		Me.ButtonAbout.TabIndex = 10
		Me.ButtonAbout.Text = "About"
		Me.ToolTip1.SetToolTip(Me.ButtonAbout, "Display author details")
		Me.ButtonAbout.UseVisualStyleBackColor = True
		'
		'frmMain
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(426, 289)
		Me.Controls.Add(Me.ButtonAbout)
		Me.Controls.Add(Me.GroupBox2)
		Me.Controls.Add(Me.ButtonClose)
		Me.Controls.Add(Me.ButtonSolve)
		Me.Controls.Add(Me.ButtonBrowse)
		Me.Controls.Add(Me.TextImagePath)
		Me.Controls.Add(Me.Label4)
		Me.Controls.Add(Me.GroupBox1)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Location = New System.Drawing.Point(3, 29)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmMain"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
		Me.Text = "SkySolve"
		Me.GroupBox1.ResumeLayout(False)
		Me.GroupBox1.PerformLayout()
		Me.GroupBox2.ResumeLayout(False)
		Me.GroupBox2.PerformLayout()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
	Friend WithEvents TextTimeLimit As System.Windows.Forms.TextBox
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents TextDistanceThreshold As System.Windows.Forms.TextBox
	Friend WithEvents TextGeometryTolerance As System.Windows.Forms.TextBox
	Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents Label4 As System.Windows.Forms.Label
	Friend WithEvents TextImagePath As System.Windows.Forms.TextBox
	Friend WithEvents ButtonBrowse As System.Windows.Forms.Button
	Friend WithEvents ButtonSolve As System.Windows.Forms.Button
	Friend WithEvents ButtonClose As System.Windows.Forms.Button
	Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
	Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
	Friend WithEvents TextRefFov As System.Windows.Forms.TextBox
	Friend WithEvents Label6 As System.Windows.Forms.Label
	Friend WithEvents ButtonBrowseCatalog As System.Windows.Forms.Button
	Friend WithEvents TextCatalogPath As System.Windows.Forms.TextBox
	Friend WithEvents Label5 As System.Windows.Forms.Label
	Friend WithEvents ButtonCreateDatabase As System.Windows.Forms.Button
	Friend WithEvents OpenFileDialog2 As System.Windows.Forms.OpenFileDialog
	Friend WithEvents TextHighDec As System.Windows.Forms.TextBox
	Friend WithEvents Label8 As System.Windows.Forms.Label
	Friend WithEvents TextLowDec As System.Windows.Forms.TextBox
	Friend WithEvents Label7 As System.Windows.Forms.Label
	Friend WithEvents ButtonAbout As System.Windows.Forms.Button
	Friend WithEvents Label9 As System.Windows.Forms.Label
	Friend WithEvents ComboBoxCatalog As System.Windows.Forms.ComboBox
End Class
