''' <summary>
''' A test's own working directory, where the sample keeps its configuration file, and its own
''' drawer folder for the stand-in in stubs/: one file per plugged-in drawer, named by its ID and
''' holding "open" or "closed".
''' </summary>
Public NotInheritable Class Drawers
	Implements IDisposable

	Public Const ConfigFile As String = "C:\RENLAVIO\USBMDDNETCONFIG.xml"

	Private ReadOnly previousDirectory As String = Directory.GetCurrentDirectory()
	Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "drawers-" + Guid.NewGuid().ToString("N"))

	Public Sub New()
		Directory.CreateDirectory(Folder)
		Environment.SetEnvironmentVariable("HIDSTUB_DRAWERS", Folder)
		Directory.SetCurrentDirectory(root)
	End Sub

	Private ReadOnly Property Folder As String
		Get
			Return Path.Combine(root, "drawers")
		End Get
	End Property

	Public Sub Plug(ByVal id As Integer, Optional ByVal state As String = "closed")
		File.WriteAllText(Path.Combine(Folder, id.ToString), state + vbLf)
	End Sub

	Public Sub Unplug(ByVal id As Integer)
		File.Delete(Path.Combine(Folder, id.ToString))
	End Sub

	Public Function State(ByVal id As Integer) As String
		Return File.ReadAllText(Path.Combine(Folder, id.ToString)).Trim()
	End Function

	''' <summary>Pumps the form's messages until the condition holds, for 5 s at most.</summary>
	Public Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
		Dim finish As DateTime = DateTime.Now.AddSeconds(5)
		While DateTime.Now < finish
			Application.DoEvents()
			If condition() Then Return True
			Threading.Thread.Sleep(10)
		End While
		Return condition()
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		Directory.SetCurrentDirectory(previousDirectory)
		Directory.Delete(root, True)
	End Sub

End Class

''' <summary>
''' While it lives, answers each message box that the thread's message loop shows, and keeps
''' their texts.
''' </summary>
Public NotInheritable Class MessageBoxes
	Implements IDisposable

	Private Shared ReadOnly boxType As Type = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic)

	Private WithEvents timer As New Timer With {.Interval = 50}

	Public ReadOnly Texts As New List(Of String)

	Public Sub New()
		timer.Start()
	End Sub

	Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Tick
		For Each form As Form In New ArrayList(Application.OpenForms)
			If form.GetType() Is boxType AndAlso form.DialogResult = DialogResult.None Then
				Texts.Add(CStr(boxType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)))
				form.DialogResult = DialogResult.OK
			End If
		Next
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		timer.Dispose()
	End Sub

End Class
