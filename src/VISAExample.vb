Option Strict Off
Option Explicit On
Imports System.Text
Public Class VISAExample
	Public Sub New()
		MyBase.New()
		
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		
	End Sub
	
	''' <summary>
	''' Windows Forms needs a single-threaded apartment on the UI thread.
	''' </summary>
	<System.STAThread()> _
	Public Shared Sub Main()
		System.Windows.Forms.Application.Run(New VISAExample)
	End Sub
	
	Dim videfaultRM As Integer = 0
	Dim vi As Integer = 0
	Dim errorStatus As Integer
	Dim connected As Boolean = False
	Dim ReturnedData As String
	
	Private Sub VISAExample_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

	End Sub
	Private Sub RunProgram()
		'-------------------------------------------------------------------------
		' This subroutine opens and sets up the instrument, then takes and returns
		' the readings
		'-------------------------------------------------------------------------
		Try
			If Not connected Then
				If Not OpenPort() Then Exit Sub
			End If
			' Any exception below ends the process through End, so the button is only re-enabled
			' on the normal path.
			Execute.Enabled = False ' Disable Get Readings button just to make
			' sure that multiple clicks r not accepted
			Setup()
			GetReadings()
			Execute.Enabled = True
			EndProg.Focus()
			' If the instrument has queued any error, Check_Error reports it and then closes the
			' program.
			Check_Error("RunProgram")
			
		Catch eError As System.Exception
			MsgBox(eError.ToString)
			If connected Then End_Prog()
			End
		End Try
	End Sub
	Private Sub Setup()
		'-------------------------------------------------------------------------
		' This subroutine initializes and sets up the instrument
		'-------------------------------------------------------------------------
		Try
			Dim CmdString As String
			' new line character not required in last command since expected from
			' device by way of viScanf
			CmdString = "PRESET DIG;" & _
	  	"MFORMAT DINT;" & _
		  "OFORMAT ASCII;" & _
		  "MEM FIFO;" & _
		  "APER 6E-6;" & _
		  "TRIG AUTO;" & _
		  "NRDGS 4100,AUTO;" & _
		  "END ON;" & _
		  "TARM HOLD"
			SendCmd(CmdString)
			Check_Error("Setup")
		Catch eError As System.Exception
			MsgBox(eError.ToString)
			If connected Then End_Prog()
			End
		End Try
	End Sub
	
	Public Sub GetReadings()
		'-------------------------------------------------------------------------
		' This subroutine reads from the HP 3458A volt buffer and prints the
		' values onto the Output window of the GPIB_Example form.  The instrument
		' must first be armed and triggered before any data can be acquired.
		'-------------------------------------------------------------------------
		Try
			Dim STB As Short
			Dim i As Integer
			SendCmd("TARM SGL")
			' at this point, reading has been triggered and is being taken
			' Loop until measurement complete
			Do
				' Masking with 128 keeps only bit 7 of the status byte, so the loop ignores every
				' other status bit.
				errorStatus = viReadSTB(vi, STB)
				If errorStatus < 0 Then
					MsgBox("I/O Error")
					errorStatus = viClose(vi)
					End
				End If
				STB = STB And 128
			Loop Until STB = 128
			
			' Get number of readings in fifo
			SendCmd("MCOUNT?")
			ReturnedData = GetData()
			' Val returns 0 for text without a leading number, so the print loop below then runs
			' no times.
			Dim NumReadings As Integer = Val(ReturnedData)
			' This has indices 0 to 6000, which is 6001 values, more than the 4100 readings Setup
			' requests.
			Dim ReadingsArray(6000) As Double
			List1.Items.Clear()
			List1.Items.Add("Number readings taken: " & ReturnedData)
			List1.Items.Add("Returning readings; takes some time.")
			List1.Items.Add("")
			List1.Items.Add("Rdg#" & vbTab & "Readings")
			List1.Items.Add("---------" & vbTab & "------------------------------")
			' The handler runs on the UI thread, so the header would not be painted until the long
			' read below returns.
			List1.Refresh()
			' Return readings from fifo to controller
			errorStatus = viPrintf(vi, "RMEM 1," & Str(NumReadings) & vbLf)
			' LTrim drops that space because the count must follow "%," directly: 4100 gives
			' "%,4100lf", which reads 4100 comma-separated doubles.
			errorStatus = viScanf(vi, "%," & LTrim(Str(NumReadings)) & "lf", ReadingsArray)
			If errorStatus < 0 Then
				MsgBox("I/O Error")
				errorStatus = viClose(vi)
				End
			End If
			' Print the returned readings to screen
			For i = 0 To NumReadings - 1
				List1.Items.Add(Str(i + 1) & vbTab & Str(ReadingsArray(i)))
			Next
			Check_Error("GetReadings")
		Catch eError As System.Exception
			MsgBox(eError.ToString)
			If connected Then End_Prog()
			End
		End Try
	End Sub
	Public Function OpenPort() As Boolean
		'-------------------------------------------------------------------------
		' This subroutine opens a link between the computer and the instrument.
		' The return value will be true if the open was successful.
		'-------------------------------------------------------------------------
		Try
			' Closes any earlier session and resource manager first, so reselecting an address does
			' not leave the old handles open.
			If connected Then
				errorStatus = viClose(vi)
				errorStatus = viClose(videfaultRM)
			End If
			errorStatus = viOpenDefaultRM(videfaultRM)
			' form address string based on address in Text Box control
			errorStatus = viOpen(videfaultRM, UCase(ioType.Text) & "::INSTR", 0, 0, vi)
			If errorStatus < 0 Then
				errorStatus = viClose(videfaultRM)
				MsgBox("Unable to Open port; check address")
				ioType.Text = "GPIB0::22"
				ioType.Refresh()
				connected = False
				OpenPort = False
				Exit Function
			End If
			' Set I/O time out value for this session to 2 Seconds
			errorStatus = viSetAttribute(vi, &H3FFF001A, 2000)
			' Set END mode for WRITE (send EOI with last character).  Command string
			' will not be terminated with a new line character with viPrintf function.
			errorStatus = viSetAttribute(vi, &H3FFF0018, 13)
			' Set END mode for READ (terminate on EOI). New line character expected
			' at end of line for viScanf function.
			errorStatus = viSetAttribute(vi, &H3FFF0038, 1)
			SendCmd("ID?")
			ReturnedData = GetData()
			' IF instrument ID not correct then exit and reset button caption and flag
			If InStr(ReturnedData, "3458A") = 0 Then
				errorStatus = viClose(vi)
				errorStatus = viClose(videfaultRM)
				MsgBox("Incorrect instrument addressed; use the correct address.")
				ioType.Text = "GPIB0::22"
				ioType.Refresh()
				connected = False
				OpenPort = False
				Exit Function
			End If
			List1.Items.Clear()
			List1.Items.Add("Instrument ID is:")
			List1.Items.Add(ReturnedData)
			connected = True
			OpenPort = True
		Catch eError As System.Exception
			MsgBox(eError.ToString)
			If connected Then End_Prog()
			End
		End Try
	End Function
	Private Sub SendCmd(ByVal Cmds As String)
		'-------------------------------------------------------------------------
		' This subroutine sends a command string to the instrument
		'-------------------------------------------------------------------------
		Try
			errorStatus = viPrintf(vi, Cmds & vbLf)
			If errorStatus < 0 Then
				MsgBox("I/O Error")
				errorStatus = viClose(vi)
				End
			End If
		Catch eError As System.Exception
			MsgBox(eError.ToString)
			If connected Then End_Prog()
			End
		End Try
	End Sub
	Public Function GetData() As String
		'-------------------------------------------------------------------------
		' This function gets data from the instrument (could be anything) into an
		' string of size 2048.
		'-------------------------------------------------------------------------
		Dim viMsg As New StringBuilder(2048)
		Try
			' Reads up to 2048 characters, which matches the StringBuilder capacity.
			errorStatus = viScanf(vi, "%2048t", viMsg)
			If errorStatus < 0 Then
				MsgBox("I/O Error")
				errorStatus = viClose(vi)
				End
			End If
			Dim rtn As String = viMsg.ToString()
			' obtain position of first imbedded carriage return;
			' remove all characters from this point on
			If InStr(rtn, vbCr) <> 0 Then
				' InStr is 1-based. For "3458A" followed by CR LF, the length is 7 and the CR is
				' at 6, so Remove(5, 2) leaves "3458A".
				rtn = rtn.Remove(InStr(rtn, vbCr) - 1, Len(rtn) - InStr(rtn, vbCr) + 1)
			End If
			GetData = rtn
		Catch eError As System.Exception
			MsgBox(eError.ToString)
			If connected Then End_Prog()
			End
		End Try
	End Function
	Public Sub Check_Error(ByVal msg As String)
		'-------------------------------------------------------------------------
		' This subroutine checks the instrument error queue for error codes
		' and displays an error message if necessary.
		'-------------------------------------------------------------------------
		Try
			SendCmd("ERRSTR?")
			ReturnedData = GetData()
			' Val takes only the leading number of the reply; the loop keeps reading the error
			' queue until that number is 0.
			Dim errStatus As Short = CShort(Val(ReturnedData))
			If errStatus <> 0 Then
				Do While errStatus <> 0
					MsgBox("Error is: " & ReturnedData & vbLf & "In sub/function: " & msg)
					SendCmd("ERRSTR?")
					ReturnedData = GetData()
					errStatus = CShort(Val(ReturnedData))
				Loop
				End_Prog()
			End If
		Catch eError As System.Exception
			MsgBox(eError.ToString)
			If connected Then End_Prog()
			End
		End Try
	End Sub
	Public Sub End_Prog()
		' This subroutine closes the VISA devices
		'-------------------------------------------------------------------------
		If connected Then
			errorStatus = viClose(vi)
			errorStatus = viClose(videfaultRM)
		End If
		End
	End Sub
	
	Private Sub SelectIO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectIO.Click
		OpenPort()
	End Sub
	Private Sub Execute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Execute.Click
		List1.Items.Clear()
		RunProgram()
	End Sub
	Private Sub EndProg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EndProg.Click
		End_Prog()
	End Sub
	Private Sub ioType_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ioType.TextChanged
		
	End Sub
	
	Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click
		
	End Sub
End Class
