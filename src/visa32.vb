' Declares functions from the VISA library visa32.dll for opening a resource manager and
' instrument sessions, setting attributes, writing and reading text, reading the status byte and
' closing handles. Sessions are Integer handles returned by reference from viOpenDefaultRM and
' viOpen, then passed by value to the other calls.
Option Strict Off
Option Explicit On
Imports System.Text
Module visa32
	
	Public Declare Function viOpenDefaultRM Lib "visa32.dll" (ByRef vi As Integer) As Integer
	Public Declare Function viRead Lib "visa32.dll" (ByVal vi As Integer, ByVal bufText As String, ByVal bufsize As Integer, ByRef retcount As Integer) As Integer
	Public Declare Function viWrite Lib "visa32.dll" (ByVal vi As Integer, ByVal bufText As String, ByVal bufsize As Integer, ByRef retcount As Integer) As Integer
	Public Declare Function viClose Lib "visa32.dll" (ByVal vi As Integer) As Integer
	Public Declare Function viOpen Lib "visa32.dll" (ByVal sesn As Integer, ByVal rsrcName As String, ByVal accessMode As Integer, ByVal timeout As Integer, ByRef vi As Integer) As Integer
	Public Declare Function viClear Lib "visa32.dll" (ByVal vi As Integer) As Integer
	Public Declare Function viSetAttribute Lib "visa32.dll" (ByVal vi As Integer, ByVal attrib As Integer, ByVal attrvalue As Integer) As Integer
	Public Declare Function viReadSTB Lib "visa32.dll" (ByVal vi As Integer, ByRef stb As Short) As Integer
	
	''' <summary>
	''' The command text itself is the format string, so any % in it is read as a directive.
	''' </summary>
	Public Declare Function viPrintf Lib "visa32.dll" (ByVal vi As Integer, ByVal writeFmt As String) As Integer
	''' <summary>
	''' The StringBuilder's capacity should cover the width in the format, such as 2048 for
	''' "%2048t".
	''' </summary>
	Public Declare Function viScanf Lib "visa32.dll" (ByVal vi As Integer, ByVal readfmt As String, ByVal returnStr As StringBuilder) As Integer
	''' <summary>
	''' Overload that fills a Double array for a comma-separated list format such as "%,4100lf".
	''' </summary>
	Public Declare Function viScanf Lib "visa32.dll" (ByVal vi As Integer, ByVal readfmt As String, ByVal returnArray() As Double) As Integer
End Module
