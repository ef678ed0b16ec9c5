<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
		Me.label2 = New System.Windows.Forms.Label
		Me.label1 = New System.Windows.Forms.Label
		Me.CheckBox1 = New System.Windows.Forms.CheckBox
		Me.TextBox1 = New System.Windows.Forms.TextBox
		Me.Button4 = New System.Windows.Forms.Button
		Me.Button3 = New System.Windows.Forms.Button
		Me.Button2 = New System.Windows.Forms.Button
		Me.Button1 = New System.Windows.Forms.Button
		Me.ComboBox1 = New System.Windows.Forms.ComboBox
		Me.GroupBox1 = New System.Windows.Forms.GroupBox
		Me.GroupBox1.SuspendLayout()
		Me.SuspendLayout()
		'
		'label2
		'
		Me.label2.AutoSize = True
		Me.label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.label2.Location = New System.Drawing.Point(10, 218)
		Me.label2.Name = "label2"
		Me.label2.Size = New System.Drawing.Size(57, 12)
		Me.label2.TabIndex = 26
		Me.label2.Text = "Version 1.00"
		'
		'label1
		'
		Me.label1.AutoSize = True
		Me.label1.Location = New System.Drawing.Point(10, 14)
		Me.label1.Name = "label1"
		Me.label1.Size = New System.Drawing.Size(87, 13)
		Me.label1.TabIndex = 25
		Me.label1.Text = "USB 554 Device"
		'
		'CheckBox1
		'
		Me.CheckBox1.AutoSize = True
		Me.CheckBox1.Location = New System.Drawing.Point(5, 186)
		Me.CheckBox1.Name = "CheckBox1"
		Me.CheckBox1.Size = New System.Drawing.Size(138, 17)
		Me.CheckBox1.TabIndex = 24
		Me.CheckBox1.Text = "Enable Status Delegate"
		Me.CheckBox1.UseVisualStyleBackColor = True
		'
		'TextBox1
		'
		Me.TextBox1.Location = New System.Drawing.Point(25, 115)
		Me.TextBox1.Multiline = True
		Me.TextBox1.Name = "TextBox1"
		Me.TextBox1.Size = New System.Drawing.Size(96, 25)
		Me.TextBox1.TabIndex = 23
		'
		'Button4
		'
		Me.Button4.Location = New System.Drawing.Point(25, 149)
		Me.Button4.Name = "Button4"
		Me.Button4.Size = New System.Drawing.Size(96, 27)
		Me.Button4.TabIndex = 22
		Me.Button4.Text = "Close Device"
		Me.Button4.UseVisualStyleBackColor = True
		'
		'Button3
		'
		Me.Button3.Location = New System.Drawing.Point(25, 88)
		Me.Button3.Name = "Button3"
		Me.Button3.Size = New System.Drawing.Size(96, 27)
		Me.Button3.TabIndex = 21
		Me.Button3.Text = "Drawer Status"
		Me.Button3.UseVisualStyleBackColor = True
		'
		'Button2
		'
		Me.Button2.Location = New System.Drawing.Point(25, 57)
		Me.Button2.Name = "Button2"
		Me.Button2.Size = New System.Drawing.Size(96, 27)
		Me.Button2.TabIndex = 20
		Me.Button2.Text = "Open Drawer"
		Me.Button2.UseVisualStyleBackColor = True
		'
		'Button1
		'
		Me.Button1.Location = New System.Drawing.Point(25, 20)
		Me.Button1.Name = "Button1"
		Me.Button1.Size = New System.Drawing.Size(96, 27)
		Me.Button1.TabIndex = 19
		Me.Button1.Text = "Open Device"
		Me.Button1.UseVisualStyleBackColor = True
		'
		'ComboBox1
		'
		Me.ComboBox1.FormattingEnabled = True
		Me.ComboBox1.ItemHeight = 13
		Me.ComboBox1.Location = New System.Drawing.Point(11, 32)
		Me.ComboBox1.MaxDropDownItems = 10
		Me.ComboBox1.Name = "ComboBox1"
		Me.ComboBox1.Size = New System.Drawing.Size(114, 21)
		Me.ComboBox1.TabIndex = 18
		'
		'GroupBox1
		'
		Me.GroupBox1.Controls.Add(Me.Button1)
		Me.GroupBox1.Controls.Add(Me.Button2)
		Me.GroupBox1.Controls.Add(Me.Button3)
		Me.GroupBox1.Controls.Add(Me.CheckBox1)
		Me.GroupBox1.Controls.Add(Me.TextBox1)
		Me.GroupBox1.Controls.Add(Me.Button4)
		Me.GroupBox1.Location = New System.Drawing.Point(140, 11)
		Me.GroupBox1.Name = "GroupBox1"
		Me.GroupBox1.Size = New System.Drawing.Size(146, 215)
		Me.GroupBox1.TabIndex = 27
		Me.GroupBox1.TabStop = False
		Me.GroupBox1.Text = " Cash Drawer "
		'
		'Form1
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(302, 239)
		Me.Controls.Add(Me.GroupBox1)
		Me.Controls.Add(Me.label2)
		Me.Controls.Add(Me.label1)
		Me.Controls.Add(Me.ComboBox1)
		Me.Name = "Form1"
		Me.Text = "Contoso USBMDDNETSU VB Sample"
		Me.GroupBox1.ResumeLayout(False)
		Me.GroupBox1.PerformLayout()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Private WithEvents label2 As System.Windows.Forms.Label
	Private WithEvents label1 As System.Windows.Forms.Label
	Private WithEvents CheckBox1 As System.Windows.Forms.CheckBox
	Private WithEvents TextBox1 As System.Windows.Forms.TextBox
	Private WithEvents Button4 As System.Windows.Forms.Button
	Private WithEvents Button3 As System.Windows.Forms.Button
	Private WithEvents Button2 As System.Windows.Forms.Button
	Private WithEvents Button1 As System.Windows.Forms.Button
	Private WithEvents ComboBox1 As System.Windows.Forms.ComboBox
	Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox

End Class
