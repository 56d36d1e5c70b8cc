' Reads string settings from ccOutgoing.ini in the application folder through the Win32
' private-profile API; the other declarations expose further kernel32, gdi32, user32 and winmm
' calls to the program.
Option Strict Off
Option Explicit On

Module ModFileSettings

	Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
	Declare Function GetPrivateProfileInt Lib "kernel32" Alias "GetPrivateProfileIntA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer
	Declare Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal lpAppName As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

	Declare Function GetDeviceCaps Lib "gdi32"  (ByVal hdc As Integer, ByVal nIndex As Integer) As Integer


	Declare Function GetProp Lib "user32"  Alias "GetPropA" (ByVal hwnd As Integer, ByVal lpString As String) As Integer

	Declare Function timeKillEvent Lib "winmm.dll" (ByVal uID As Integer) As Integer
	Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal uPeriod As Integer) As Integer
	Declare Function timeEndPeriod Lib "winmm.dll" (ByVal uPeriod As Integer) As Integer
	Declare Function timeGetTime Lib "winmm.dll" () As Integer
	Declare Function timeSetEvent Lib "winmm.dll" (ByVal uDelay As Integer, ByVal uResolution As Integer, ByVal lpFunction As Integer, ByVal dwUser As Integer, ByVal uFlags As Integer) As Integer

	Public Sub ReadSettingData(ByVal strSection As String, ByVal strKey As String, ByRef strValue As String)

		Dim tmpStr As String
		Dim X As Integer
		' With a 255-character buffer and nSize set to 255, at most 254 characters of a value come
		' back.
		tmpStr = New String(Chr(0), 255)
		X = GetPrivateProfileString(strSection, strKey, "", tmpStr, 255, My.Application.Info.DirectoryPath & "\ccOutgoing.ini")
		' X counts the copied characters, so a value COM3 gives X = 4 and strValue = "COM3"; a
		' missing key or an empty value gives 0 and leaves the caller's strValue as it was.
		If X <> 0 Then strValue = Left(tmpStr, X)
	End Sub
End Module
