' Sends two backup files, SETTINGS.BHB and then E_CONFIG.TXT, back to the instrument over USB from
' a folder under the application folder that is named after the serial number. After the user
' confirms, each file is read whole into FileData and written into Download.txt behind a 4-byte
' length and its 12-byte name. That packet is then read back into DownloadData and handed to
' USBPutFile. The form-level fields carry these buffers and the running length between steps, and
' the working directory stays in the serial-number folder until both files have been sent.
Option Strict Off
Option Explicit On

Friend Class frmManualRecovery
	Inherits System.Windows.Forms.Form

	Private Download_TempFile As String
	Private DownloadFilehandle As Short
	Private DownloadFileSize As Integer
	Private DownloadData() As Byte
	Private FileData() As Byte
	Private FirmwareLoadFlag As Short
	''' <summary>
	''' Bounds run from 0 to 12, but only 0 to 11 are filled, one byte per character; this fits both
	''' names, since SETTINGS.BHB and E_CONFIG.TXT are 12 characters each.
	''' </summary>
	Private Filename(12) As Byte
	Private lngVal As Integer
	Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
		Me.Close()
	End Sub

	Private Sub cmdRecover_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRecover.Click
		On Error GoTo cmdRecover_Click_Error

		Dim X As Integer
		Dim Index As Integer

		Dim szSerialNo As String
		Dim lReturn_Int As Short


		If IsNumeric((txtSerialNo.Text)) Then
			szSerialNo = Trim(txtSerialNo.Text)

			lReturn_Int = Error_OkCancel(7, szSerialNo)
			' Resetting the directory first makes the relative ChDir(szSerialNo) below resolve
			' under the application folder, whatever folder is current.
			ChDir(My.Application.Info.DirectoryPath)
			If lReturn_Int = vbOK Then
				ChDir(szSerialNo)
				'-----
				'System script
				'----
				'Open File Settings.bhb.
				'Read File Settings.bhb and save it in Download.txt
				prgBar_Download.Value = 10
				Download_TempFile = "SETTINGS.BHB"
				' Opening a missing file would create it empty, so a missing file is reported as a
				' missing backup.
				If Not My.Computer.FileSystem.FileExists(Download_TempFile) Then GoTo cmdRecover_Click_Error
				DownloadFilehandle = FreeFile()
				FileOpen(DownloadFilehandle, Download_TempFile, OpenMode.Binary, OpenAccess.Read)
				Index = 1
				lngVal = LOF(DownloadFilehandle)
				' An upper bound of lngVal makes the array one element longer than the file.
				ReDim FileData(lngVal) 'Need to resize array to fit the File
				FileGet(DownloadFilehandle, FileData, Index)
				FileClose(DownloadFilehandle)
				For X = 1 To 12
					Filename(X - 1) = Asc(Mid(Download_TempFile, X, 1))
				Next X
				'Write file to Download.txt
				prgBar_Download.Value = 20
				ReDim DownloadData(lngVal + 4 + 12)
				Download_TempFile = "Download.txt"
				DownloadFilehandle = FreeFile()
				FileOpen(DownloadFilehandle, Download_TempFile, OpenMode.Binary, OpenAccess.ReadWrite)
				Index = 1
				' The 4-byte Integer length counts the name and the data but not itself, so a
				' 100-byte file gives 112 here, and lngVal becomes 116 below.
				FilePut(DownloadFilehandle, lngVal + 12, Index)
				Index = Index + 4
				FilePut(DownloadFilehandle, Filename, Index)
				Index = Index + 12
				FilePut(DownloadFilehandle, FileData, Index)
				FileClose(DownloadFilehandle)
				lngVal = lngVal + 4 + 12
				prgBar_Download.Value = 30

				DownloadFilehandle = FreeFile()
				FileOpen(DownloadFilehandle, Download_TempFile, OpenMode.Binary, OpenAccess.ReadWrite)
				Index = 1
				' Reading the packet back from Download.txt means the bytes sent are exactly those
				' written above.
				FileGet(DownloadFilehandle, DownloadData, Index)
				FileClose(DownloadFilehandle)
				' USBPutFile receives the first element of DownloadData and the packet length; any
				' nonzero return counts as a failure.
				lReturn_Int = USBPutFile(DownloadData(0), lngVal)
				' A file the instrument refuses stops the recovery before the next is sent.
				If lReturn_Int <> 0 Then
					Errorhandler(50, "")
					Exit Sub
				End If
				prgBar_Download.Value = 50
				'----
				'User script
				'----
				Download_TempFile = "E_CONFIG.TXT"
				If Not My.Computer.FileSystem.FileExists(Download_TempFile) Then GoTo cmdRecover_Click_Error
				DownloadFilehandle = FreeFile()
				FileOpen(DownloadFilehandle, Download_TempFile, OpenMode.Binary, OpenAccess.Read)
				Index = 1
				lngVal = LOF(DownloadFilehandle)
				ReDim FileData(lngVal) 'Need to resize array to fit the File
				FileGet(DownloadFilehandle, FileData, Index)
				FileClose(DownloadFilehandle)
				For X = 1 To 12
					Filename(X - 1) = Asc(Mid(Download_TempFile, X, 1))
				Next X
				'Write file to Download.txt
				prgBar_Download.Value = 65
				ReDim DownloadData(lngVal + 4 + 12)
				Download_TempFile = "Download.txt"
				DownloadFilehandle = FreeFile()
				FileOpen(DownloadFilehandle, Download_TempFile, OpenMode.Binary, OpenAccess.ReadWrite)
				Index = 1
				FilePut(DownloadFilehandle, lngVal + 12, Index)
				Index = Index + 4
				FilePut(DownloadFilehandle, Filename, Index)
				Index = Index + 12
				FilePut(DownloadFilehandle, FileData, Index)
				FileClose(DownloadFilehandle)
				lngVal = lngVal + 4 + 12
				prgBar_Download.Value = 80

				DownloadFilehandle = FreeFile()
				FileOpen(DownloadFilehandle, Download_TempFile, OpenMode.Binary, OpenAccess.ReadWrite)
				Index = 1
				FileGet(DownloadFilehandle, DownloadData, Index)
				FileClose(DownloadFilehandle)
				lReturn_Int = USBPutFile(DownloadData(0), lngVal)
				If lReturn_Int <> 0 Then
					Errorhandler(50, "")
					Exit Sub
				End If
				prgBar_Download.Value = 100
				ChDir(My.Application.Info.DirectoryPath)
				Errorhandler(30, szSerialNo)
			End If
		Else
			Errorhandler(9, "")
		End If
		Exit Sub

		'----
		'Error handling
		'----
cmdRecover_Click_Error: 
		' Any runtime error or missing file arrives here and is reported as code 28 with the
		' serial number.
		Errorhandler(28, szSerialNo)
	End Sub

	Private Sub frmManualRecovery_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		' The form reports message 29 as soon as it loads.
		Call Errorhandler(29, "")
	End Sub
End Class
