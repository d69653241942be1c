Option Strict Off
Option Explicit On
''' <summary>
''' The child process of the tests: starts the program through its Sub Main, runs the steps named by the
''' arguments on the shown form, one a timer tick, and prints what the program showed. End in the program
''' ends this process, so the last lines are printed only when the steps all return.
''' </summary>
Module Cases
	Function Main(ByVal args() As String) As Integer
		Dim steps As New Queue(Of String)(args)
		Dim busy As Boolean
		Dim form As VISAExample = Nothing
		Dim timer As New Timer With {.Interval = 200}
		AddHandler timer.Tick, Sub()
			' MsgBox runs a modal loop in which this timer still ticks, so each message box is read and closed here.
			For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
				If Not TypeOf f Is VISAExample Then
					Console.WriteLine("MsgBox: " & f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
					' Under Mono, an owned form left to the finalizers when End shuts the process down can crash it.
					f.Owner = Nothing
					f.Close()
				End If
			Next
			If busy Then Exit Sub
			busy = True
			form = Application.OpenForms(0)
			form.BeginInvoke(Sub()
				RunStep(form, If(steps.Count = 0, "close", steps.Dequeue()))
				busy = False
			End Sub)
		End Sub
		' After End_Prog, a closed session is no longer known to VISA.
		AddHandler AppDomain.CurrentDomain.ProcessExit, Sub()
			If form Is Nothing Then Exit Sub
			Console.WriteLine("Session closed: " & (viClose(Field(form, "vi")) < 0))
			Console.WriteLine("Resource manager closed: " & (viClose(Field(form, "videfaultRM")) < 0))
			' Any other session the program opened and did not close (the stand-in hands out 1 to 64).
			Console.WriteLine("Sessions left open: " & Enumerable.Range(1, 64).Count(Function(i) viClose(i) >= 0))
		End Sub
		timer.Start()
		VISAExample.Main()
		Return 0
	End Function

	Private Function Field(ByVal form As VISAExample, ByVal name As String) As Integer
		Return GetType(VISAExample).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
	End Function

	Private Sub RunStep(ByVal form As VISAExample, ByVal name As String)
		Select Case name
			Case "select"
				form.SelectIO.PerformClick()
			Case "readings"
				form.Execute.PerformClick()
			Case "exit"
				form.EndProg.PerformClick()
			Case "check"
				form.Check_Error("Test")
				Console.WriteLine("Check_Error returned")
			Case "read"
				form.GetData()
			Case "unknown"
				' Two commands the meter does not know, sent on a session of its own to the same address.
				Dim rm, session As Integer
				viOpenDefaultRM(rm)
				viOpen(rm, "GPIB0::22::INSTR", 0, 0, session)
				viPrintf(session, "BOGUS;WRONG" & vbLf)
				viClose(session)
				viClose(rm)
			Case "close"
				Console.WriteLine("Title: " & form.Text)
				For Each c As Control In form.Controls
					Console.WriteLine("Control: " & c.Text)
				Next
				Console.WriteLine("Enabled: " & form.Execute.Enabled)
				For Each item In form.List1.Items
					Console.WriteLine("List: " & item)
				Next
				form.Close()
			Case Else
				form.ioType.Text = name
		End Select
	End Sub
End Module
