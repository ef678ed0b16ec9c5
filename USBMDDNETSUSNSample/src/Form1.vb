''' <summary>
''' Windows Forms front end for a cash drawer device object: a combo box picks one of four ports,
''' numbered 1 to 4, and the buttons open the device, open the drawer, read its state and close the
''' device. UpdateControls switches the form between a closed-device layout and an open-device
''' layout, and records which one is active in activeDevice. Status changes reach StatusUpdate
''' through AssignCallback. CheckBox1 re-registers that callback with True or False, and it is
''' registered with False again whenever the device closes or the form closes.
''' </summary>
Public Class Form1
	Inherits System.Windows.Forms.Form

	Dim mCashDrawer As New EvtaLor.USBMDDNETSUSN

	''' <summary>
	''' One-based port number passed to every device call; ComboBox index 0 maps to port 1.
	''' </summary>
	Dim activeIndex As Integer
	''' <summary>
	''' True while a device is open; ComboBox1 then refuses to change the port.
	''' </summary>
	Dim activeDevice As Boolean
	Dim message As String

	''' <summary>
	''' Carries a status string to the UI thread when StatusUpdate runs on another thread.
	''' </summary>
	Public Delegate Sub SetCallback(ByVal [status] As String)

	Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

		Initialize()
		mCashDrawer.AssignCallback(AddressOf Me.StatusUpdate, False)

	End Sub

	Private Sub Initialize()

		Dim index As Integer = 0
		Dim Name As String

		For index = 0 To 3
			Name = "USB" + (index + 1).ToString
			ComboBox1.Items.Insert(index, Name)
		Next

		activeIndex = 1
		' Setting SelectedIndex raises SelectedIndexChanged, which derives activeIndex again as 0
		' + 1 = 1 because no device is open yet.
		ComboBox1.SelectedIndex = 0
		UpdateControls(0)

	End Sub

	Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

		Dim code As Integer

		code = mCashDrawer.OpenDevice(activeIndex)

		' A code below 1 counts as failure; 1 or more switches to the open-device layout.
		If code < 1 Then
			message = "The 554 USB Device USB" + activeIndex.ToString + " cannot be found. "
			MessageBox.Show(message, "Contoso USBMDDNETSUSNSample", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			UpdateControls(0)
		Else
			UpdateControls(1)
		End If


	End Sub

	Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

		Dim rc As Integer = mCashDrawer.OpenDrawer(activeIndex)

		' -1 is reported as missing hardware and 0 as a failed open; 1 and any other value pass
		' silently.
		Select Case rc
			Case -1
				message = "Communication Failure - No Hardware: 554 USB Device USB" + activeIndex.ToString + ". "
				MessageBox.Show(message, "Contoso USBMDDNETSUSN Sample", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			Case 0
				message = "Open Drawer error: 554 USB Device USB" + activeIndex.ToString + ". "
				MessageBox.Show(message, "Contoso USBMDDNETSUSN Sample", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			Case 1
			Case Else
		End Select

	End Sub

	Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click

		Dim rc As Integer = mCashDrawer.DrawerStatus(activeIndex)

		Select Case rc
			Case -1
				message = "Communication Failure - No Hardware: 554 USB Device USB" + activeIndex.ToString + ". "
				MessageBox.Show(message, "Contoso USBMDDNETSUSN Sample", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			Case 0
				TextBox1.Text = "Closed"
			Case 1
				TextBox1.Text = "Open"
			Case Else
		End Select

	End Sub

	Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click

		mCashDrawer.CloseDevice(activeIndex)
		UpdateControls(0)

	End Sub

	Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged

		Dim status As Integer

		If CheckBox1.Checked = True Then

			mCashDrawer.AssignCallback(AddressOf Me.StatusUpdate, True)

			' Reads the state once so TextBox1 is filled at once; any value other than 1 or -1
			' shows Closed.
			status = mCashDrawer.DrawerStatus(activeIndex)

			If status = 1 Then
				TextBox1.Text = "Open"
			ElseIf status = -1 Then
				message = "Communication Failure - No Hardware: 554 USB Device USB" + activeIndex.ToString + ". "
				MessageBox.Show(message, "Contoso USBMDDNETSUSN Sample", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			Else
				TextBox1.Text = "Closed"
			End If
		Else
			mCashDrawer.AssignCallback(AddressOf Me.StatusUpdate, False)
		End If

	End Sub

	Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged

		' While a device is open the selection is pushed back to activeIndex - 1, so port 3
		' becomes index 2; that assignment raises this handler again, which sets the same index.
		If activeDevice = False Then
			activeIndex = ComboBox1.SelectedIndex + 1
		Else
			ComboBox1.SelectedIndex = activeIndex - 1
		End If

	End Sub

	Sub StatusUpdate(ByVal index As Integer, ByVal status As Integer)

		' Reports for other ports are ignored. Off the UI thread the text goes through Invoke and
		' DisplayStatus, and any status other than 1 shows Closed.
		If index = activeIndex Then

			If Me.TextBox1.InvokeRequired Then

				Dim mySC As New SetCallback(AddressOf DisplayStatus)

				If status = 1 Then
					Me.Invoke(mySC, New Object() {"Open"})
				Else
					Me.Invoke(mySC, New Object() {"Closed"})
				End If
			Else
				If status = 1 Then
					TextBox1.Text = "Open"
				Else
					TextBox1.Text = "Closed"
				End If

			End If

		End If

	End Sub

	Private Sub DisplayStatus(ByVal status As String)

		TextBox1.Text = status

	End Sub

	Private Sub UpdateControls(ByVal code As Integer)

		Select Case code

			Case 0
				mCashDrawer.AssignCallback(AddressOf Me.StatusUpdate, False)

				Button1.Enabled = True
				Button2.Enabled = False
				Button3.Enabled = False
				Button4.Enabled = False
				CheckBox1.Enabled = False
				' If CheckBox1 was checked, clearing it raises CheckedChanged, which registers the
				' callback with False again.
				CheckBox1.Checked = False
				TextBox1.Text = ""
				TextBox1.Enabled = False
				activeDevice = False

			Case 1

				Button1.Enabled = False
				Button2.Enabled = True
				Button3.Enabled = True
				Button4.Enabled = True
				CheckBox1.Enabled = True
				CheckBox1.Checked = False
				TextBox1.Text = ""
				TextBox1.Enabled = True
				activeDevice = True

		End Select

	End Sub

	Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

		mCashDrawer.AssignCallback(AddressOf Me.StatusUpdate, False)
		' Closes the port in activeIndex even if it was never opened.
		mCashDrawer.CloseDevice(activeIndex)

	End Sub
End Class
