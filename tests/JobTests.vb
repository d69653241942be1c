Option Strict Off
Option Explicit On
''' <summary>
''' One test a job of the program, each run in a child process (Cases) because End ends the process.
''' </summary>
Public Class JobTests
	Private ExitCode As Integer

	' Runs the program with the steps of Cases and returns what it printed.
	Private Function Run(ByVal ParamArray steps() As String) As String
		Dim info As New ProcessStartInfo("mono", """" & New Uri(GetType(Cases).Assembly.CodeBase).LocalPath & """ " & String.Join(" ", steps))
		info.UseShellExecute = False
		info.RedirectStandardOutput = True
		Using child As Process = Process.Start(info)
			Dim output = child.StandardOutput.ReadToEndAsync()
			If Not child.WaitForExit(300000) Then child.Kill()
			child.WaitForExit()
			ExitCode = child.ExitCode
			Return output.Result
		End Using
	End Function

	<Fact>
	Public Sub StartShowsTheWindow()
		Dim output = Run()
		Assert.Equal(0, ExitCode)
		Assert.Contains("Title: VISA Example", output)
		For Each shown In {"Enter the GPIB address", "GPIB0::22", "Select Address", "Get Readings", "Exit"}
			Assert.Contains("Control: " & shown, output)
		Next
	End Sub

	<Fact>
	Public Sub SelectAddressShowsTheInstrumentId()
		' A lower-case address, then the same address selected again over the open session.
		Dim output = Run("gpib0::22", "select", "GPIB0::22", "select")
		Assert.DoesNotContain("MsgBox", output)
		Assert.Contains("List: Instrument ID is:" & vbLf & "List: HP3458A" & vbLf & "Session", output)
		Assert.Contains("Title:", output)
		' The form closes with the last session still open; the one selected before it was closed.
		Assert.Contains("Session closed: False" & vbLf & "Resource manager closed: False" & vbLf & "Sessions left open: 0", output)
	End Sub

	<Theory>
	<InlineData("GPIB0::5", "Unable to Open port; check address")>
	<InlineData("GPIB0::23", "Incorrect instrument addressed; use the correct address.")>
	Public Sub SelectAddressRejectsAWrongAddress(ByVal address As String, ByVal message As String)
		Dim output = Run(address, "select")
		Assert.Contains("MsgBox: " & message, output)
		Assert.Contains("Control: GPIB0::22" & vbLf, output)
		Assert.DoesNotContain("List:", output)
		Assert.Contains("Session closed: True" & vbLf & "Resource manager closed: True" & vbLf & "Sessions left open: 0", output)
	End Sub

	<Fact>
	Public Sub GetReadingsListsTheBurst()
		' No Select Address first: Get Readings opens the port itself.
		Dim output = Run("readings")
		Assert.DoesNotContain("MsgBox", output)
		Assert.Contains("Enabled: True", output)
		Dim list = output.Split(vbLf).Where(Function(line) line.StartsWith("List: ")).ToList()
		Assert.Equal(5 + 4100, list.Count)
		Assert.Equal("List: Number readings taken: 4100", list(0))
		Assert.Equal("List: Rdg#" & vbTab & "Readings", list(3))
		' Reading k of the 1 V, 1 kHz sine sampled every 6 us.
		For Each k In {1, 42, 4100}
			Dim fields = list(4 + k).Substring(6).Split(vbTab)
			Assert.Equal(k, Val(fields(0)))
			Assert.Equal(Math.Sin(2 * Math.PI * 1000 * (k - 1) * 0.000006), Val(fields(1)), 6)
		Next
	End Sub

	<Fact>
	Public Sub ErrorReportShowsEachErrorAndEnds()
		' The first check finds the queue empty and returns; the second reports both unknown commands.
		Dim output = Run("select", "check", "unknown", "check")
		Assert.Equal(0, ExitCode)
		Assert.Single(output.Split(vbLf).Where(Function(line) line = "Check_Error returned"))
		Assert.Contains("MsgBox: Error is: 1,""UNDEFINED COMMAND BOGUS""" & vbLf & "In sub/function: Test", output)
		Assert.Contains("MsgBox: Error is: 1,""UNDEFINED COMMAND WRONG""" & vbLf & "In sub/function: Test", output)
		Assert.Contains("Session closed: True" & vbLf & "Resource manager closed: True", output)
		Assert.DoesNotContain("Title:", output)
	End Sub

	<Fact>
	Public Sub FailedReadShowsIOErrorAndEnds()
		' A read with no reply pending times out.
		Dim output = Run("select", "read")
		Assert.Equal(0, ExitCode)
		Assert.Contains("MsgBox: I/O Error", output)
		Assert.Contains("Session closed: True", output)
		Assert.DoesNotContain("Title:", output)
	End Sub

	<Fact>
	Public Sub ExitClosesTheSessionsAndEnds()
		Dim output = Run("select", "exit")
		Assert.Equal(0, ExitCode)
		Assert.Contains("Session closed: True" & vbLf & "Resource manager closed: True", output)
		Assert.DoesNotContain("Title:", output)
		' With no session open, Exit ends the program all the same.
		output = Run("exit")
		Assert.Equal(0, ExitCode)
		Assert.DoesNotContain("Title:", output)
	End Sub
End Class
