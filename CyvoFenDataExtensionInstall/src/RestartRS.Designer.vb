Imports System.ComponentModel

Partial Class RestartRS
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents lblStatus As System.Windows.Forms.Label
	Friend WithEvents btOK As System.Windows.Forms.Button

	'Required by the Windows Form Designer
	Private components As IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(RestartRS))
		Me.Label1 = New System.Windows.Forms.Label()
		Me.lblStatus = New System.Windows.Forms.Label()
		Me.btOK = New System.Windows.Forms.Button()
		Me.SuspendLayout()
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(24, 8)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(40, 16)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "Status:"
		'
		'lblStatus
		'
		Me.lblStatus.Location = New System.Drawing.Point(24, 32)
		Me.lblStatus.Name = "lblStatus"
		Me.lblStatus.Size = New System.Drawing.Size(416, 16)
		Me.lblStatus.TabIndex = 1
		'
		'btOK
		'
		Me.btOK.Enabled = False
		Me.btOK.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btOK.Location = New System.Drawing.Point(336, 56)
		Me.btOK.Name = "btOK"
		Me.btOK.Size = New System.Drawing.Size(104, 24)
		Me.btOK.TabIndex = 2
		Me.btOK.Text = "&Done"
		'
		'RestartRS
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(450, 88)
		Me.Controls.Add(Me.btOK)
		Me.Controls.Add(Me.lblStatus)
		Me.Controls.Add(Me.Label1)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "RestartRS"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Restarting Reporting Services"
		Me.ResumeLayout(False)

	End Sub

End Class
