Partial Class VISAExample
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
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
	Friend WithEvents List1 As System.Windows.Forms.ListBox
	Friend WithEvents EndProg As System.Windows.Forms.Button
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents ioType As System.Windows.Forms.TextBox
	Friend WithEvents SelectIO As System.Windows.Forms.Button
	Friend WithEvents Execute As System.Windows.Forms.Button
	
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.List1 = New System.Windows.Forms.ListBox
		Me.Execute = New System.Windows.Forms.Button
		Me.EndProg = New System.Windows.Forms.Button
		Me.Label1 = New System.Windows.Forms.Label
		Me.ioType = New System.Windows.Forms.TextBox
		Me.SelectIO = New System.Windows.Forms.Button
		Me.SuspendLayout()
		'
		'List1
		'
		Me.List1.Location = New System.Drawing.Point(36, 136)
		Me.List1.Name = "List1"
		Me.List1.Size = New System.Drawing.Size(208, 173)
		Me.List1.TabIndex = 0
		'
		'Execute
		'
		Me.Execute.Location = New System.Drawing.Point(92, 88)
		Me.Execute.Name = "Execute"
		Me.Execute.Size = New System.Drawing.Size(96, 32)
		Me.Execute.TabIndex = 0
		Me.Execute.Text = "Get Readings"
		'
		'EndProg
		'
		Me.EndProg.Location = New System.Drawing.Point(92, 320)
		Me.EndProg.Name = "EndProg"
		Me.EndProg.Size = New System.Drawing.Size(96, 32)
		Me.EndProg.TabIndex = 1
		Me.EndProg.Text = "Exit"
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(12, 0)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(256, 32)
		Me.Label1.TabIndex = 2
		Me.Label1.Text = "Enter the GPIB address (e.g., GPIB0:22), click on 'Select Address', and then cli" & _
		"ck on 'Get Readings'."
		'
		'ioType
		'
		Me.ioType.Location = New System.Drawing.Point(52, 48)
		Me.ioType.Name = "ioType"
		Me.ioType.Size = New System.Drawing.Size(64, 20)
		Me.ioType.TabIndex = 3
		Me.ioType.Text = "GPIB0::22"
		'
		'SelectIO
		'
		Me.SelectIO.Location = New System.Drawing.Point(132, 40)
		Me.SelectIO.Name = "SelectIO"
		Me.SelectIO.Size = New System.Drawing.Size(96, 32)
		Me.SelectIO.TabIndex = 4
		Me.SelectIO.Text = "Select Address"
		'
		'VISAExample
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(280, 357)
		Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.SelectIO, Me.ioType, Me.Label1, Me.EndProg, Me.Execute, Me.List1})
		Me.Name = "VISAExample"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "VISA Example"
		Me.ResumeLayout(False)

	End Sub
End Class
