''' <summary>
''' Each test runs against a freshly shown Form1 and its own drawer folder and working directory,
''' with every message box answered automatically and its text recorded. The fields are initialized
''' in declaration order, so Drawers sets the folder variable and the current directory before Form1
''' is constructed. Tests reach the form's non-public controls and its mCashDrawer field through
''' reflection. They click buttons and pump messages after each click so that handlers finish before
''' the asserts. Dispose closes the form before the message box timer and the temporary folder are
''' released.
''' </summary>
Public Class Form1Tests
	Implements IDisposable

	Private ReadOnly drawers As New Drawers
	Private ReadOnly messageBoxes As New MessageBoxes
	Private ReadOnly form As New USBMDDNETSUSNSample.Form1

	Public Sub New()
		' Showing the form and pumping once lets its load handling fill ComboBox1 and set the
		' controls before any test reads them.
		form.Show()
		Application.DoEvents()
	End Sub

	Private Function GetControl(Of T)(ByVal name As String) As T
		' Controls are looked up by name as non-public instance properties, so a misspelled name
		' makes GetProperty return Nothing and the call throws.
		Return CType(GetType(USBMDDNETSUSNSample.Form1).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), T)
	End Function

	Private ReadOnly Property CashDrawer As EvtaLor.USBMDDNETSUSN
		Get
			Return CType(GetType(USBMDDNETSUSNSample.Form1).GetField("mCashDrawer", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), EvtaLor.USBMDDNETSUSN)
		End Get
	End Property

	Private Sub ClickOn(ByVal button As String)
		GetControl(Of Button)(button).PerformClick()
		Application.DoEvents()
	End Sub

	''' <summary>
	''' The result lists the enabled controls in this fixed order, joined by single spaces, for
	''' example "Button2 Button3 Button4 CheckBox1" after a successful open.
	''' </summary>
	Private Function Enabled() As String
		Dim names As New List(Of String)
		For Each name As String In {"Button1", "Button2", "Button3", "Button4", "CheckBox1"}
			If GetControl(Of Control)(name).Enabled Then names.Add(name)
		Next
		Return String.Join(" ", names)
	End Function

	Private Sub OpenDevice(ByVal port As Integer)
		' Port numbers are one-based, so OpenDevice(2) selects index 1, which shows "USB2".
		GetControl(Of ComboBox)("ComboBox1").SelectedIndex = port - 1
		ClickOn("Button1")
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		form.Close()
		form.Dispose()
		messageBoxes.Dispose()
		drawers.Dispose()
	End Sub

	<Fact>
	Public Sub S1_Start_OffersTheFourPortsWithOnlyOpenDeviceEnabled()
		Dim ports As New List(Of String)
		For Each item As Object In GetControl(Of ComboBox)("ComboBox1").Items
			ports.Add(CStr(item))
		Next

		Assert.Equal({"USB1", "USB2", "USB3", "USB4"}, ports)
		Assert.Equal("USB1", GetControl(Of ComboBox)("ComboBox1").Text)
		Assert.Equal("Button1", Enabled())
	End Sub

	<Fact>
	Public Sub S2_OpenDevice_OpensTheDrawerOrSaysItCannotBeFound()
		OpenDevice(2)
		Assert.Equal({"The 554 USB Device USB2 cannot be found. "}, messageBoxes.Texts)
		Assert.Equal("Button1", Enabled())

		drawers.Plug(5)
		OpenDevice(2)
		Assert.Equal("Button2 Button3 Button4 CheckBox1", Enabled())
		Assert.Contains("<HIDID UPort=""USB2"" ID=""5""/>", File.ReadAllText(Drawers.ConfigFile))
	End Sub

	<Fact>
	Public Sub S3_OpenDrawer_OpensQuietlyAndWarnsWithoutHardware()
		drawers.Plug(5)
		OpenDevice(1)

		ClickOn("Button2")
		Assert.Equal("open", drawers.State(5))
		Assert.Empty(messageBoxes.Texts)

		drawers.Unplug(5)
		' The unplug is only seen asynchronously, so the test waits for status -1 before it
		' expects the no-hardware warning.
		Assert.True(Drawers.WaitFor(Function() CashDrawer.DrawerStatus(1) = -1))
		ClickOn("Button2")
		Assert.Equal({"Communication Failure - No Hardware: 554 USB Device USB1. "}, messageBoxes.Texts)

		drawers.Plug(5)
		Assert.True(Drawers.WaitFor(Function() CashDrawer.DrawerStatus(1) = 0))
	End Sub

	<Fact>
	Public Sub S4_DrawerStatus_ShowsOpenOrClosed()
		drawers.Plug(5, "open")
		OpenDevice(1)
		Dim status As TextBox = GetControl(Of TextBox)("TextBox1")

		ClickOn("Button3")
		Assert.Equal("Open", status.Text)

		drawers.Plug(5, "closed")
		' The poll clicks Button3 on every pass because, without CheckBox1 checked, TextBox1 only
		' changes when the status is requested.
		Assert.True(Drawers.WaitFor(Function()
										ClickOn("Button3")
										Return status.Text = "Closed"
									End Function))
	End Sub

	<Fact>
	Public Sub S5_StatusDelegate_TextFollowsTheDrawer()
		drawers.Plug(5)
		OpenDevice(1)
		Dim status As TextBox = GetControl(Of TextBox)("TextBox1")

		GetControl(Of CheckBox)("CheckBox1").Checked = True
		Assert.Equal("Closed", status.Text)

		drawers.Plug(5, "open")
		Assert.True(Drawers.WaitFor(Function() status.Text = "Open"))
		drawers.Plug(5, "closed")
		Assert.True(Drawers.WaitFor(Function() status.Text = "Closed"))
	End Sub

	<Fact>
	Public Sub S6_CloseDevice_ReleasesTheDrawerAndResetsTheControls()
		drawers.Plug(5)
		OpenDevice(1)

		ClickOn("Button4")
		Assert.Equal("Button1", Enabled())
		drawers.Unplug(5)
		' With the device closed, unplugging must leave DrawerStatus(1) at 0 instead of -1 as in
		' S3; the pause gives such a change time to appear.
		Threading.Thread.Sleep(300)
		Assert.Equal(0, CashDrawer.DrawerStatus(1))

		drawers.Plug(5)
		OpenDevice(1)
		Assert.Equal("Button2 Button3 Button4 CheckBox1", Enabled())
	End Sub

	<Fact>
	Public Sub S7_PortChoice_SnapsBackWhileADeviceIsOpen()
		drawers.Plug(5)
		OpenDevice(1)

		GetControl(Of ComboBox)("ComboBox1").SelectedIndex = 2
		' Choosing index 2 while a device is open snaps back to index 0, and Button2 still opens
		' drawer 5.
		Assert.Equal(0, GetControl(Of ComboBox)("ComboBox1").SelectedIndex)
		ClickOn("Button2")
		Assert.Equal("open", drawers.State(5))
	End Sub

	<Fact>
	Public Sub S8_ClosingTheWindow_ClosesTheDevice()
		drawers.Plug(5)
		OpenDevice(1)

		form.Close()
		drawers.Unplug(5)
		Threading.Thread.Sleep(300)
		Assert.Equal(0, CashDrawer.DrawerStatus(1))
	End Sub

End Class
