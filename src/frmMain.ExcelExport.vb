' Copies the E_RECORD.TXT measurement file from the USB-connected instrument into the executable's
' folder, reads it back line by line and writes it into a new Excel worksheet. Both click handlers
' follow the same path: check USBConnect, read UnitVal with USBGetUnit, ask the size with
' USBGetFileSize, fill a byte buffer with USBGetFile, save it with FilePut, then reopen the copy
' for reading. cmdDataTransfer_Click builds a data listing whose cut, fill and height-difference
' columns depend on readings from earlier lines, held in running variables. Command1_Click builds
' a field book from the same file. Every length goes through UnitConversion with UnitVal before it
' reaches a cell. Option Strict Off lets the Object-typed Excel calls bind late and lets the code
' assign strings to numbers without explicit conversion.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports Excel = Microsoft.Office.Interop.Excel
Partial Friend Class frmMain
	Inherits System.Windows.Forms.Form
#Region "Code: Extract Data"
	''' <summary>
	''' Runs its outer Do loop once: DataTransferMode becomes 1 as soon as the file has content, and
	''' every other path leaves through Exit Sub.
	''' </summary>
	Private Sub cmdDataTransfer_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDataTransfer.Click
		
		'Declarartion of variable: Data export
		
		Dim ExportData() As String
		
		' ExportData uses slots 1 to 13 and leaves slot 0 unused. Slots 1 to 10 take the tab
		' fields of a line, slot 11 takes cut, slot 12 fill and slot 13 the height difference.
		Dim ByteArray() As Byte
		ReDim ExportData(13)
		' Only indexes 0 to 11 receive the twelve characters of the file name. Index 12 keeps its
		' default of zero.
		ReDim ByteArray(12)
		
		Dim DataSize As Integer
		Dim TempVar As Double
		Dim ConvValue As Double
		Dim FileSize As Object
		Dim TempArraySize As Integer
		
		'Declaration of variables: Excel output
		'Month, day and year
		Dim Month_Renamed As Short
		Dim Year_Renamed As Short
		Dim Day_Renamed As Short
		
		'Hour and Minute
		Dim Hour_Renamed As Short
		Dim Minute_Renamed As Short
		
		'Variables for additional analyses
		'Height BFFB
		Dim HeightBFFB As Double
		
		'Height Foresight
		Dim HeightFore As Double
		
		'Height Backsight
		Dim HeightBack As Double
		
		'Height BFan
		Dim HeightBFan As Double
		
		'Height FFan
		Dim HeightFFan As Double
		
		'Elevation
		Dim Elevation As Double
		
		'Design Elevation
		Dim DesignElv As Double
		
		'Last Mode
		Dim LastMode As String
		Dim LastHeading As String
		Dim LastRefElv As String
		
		' Without a connection the handler reports through Errorhandler and stops before any
		' instrument or file work.
		If USBConnect = 0 Then
			Errorhandler(21, "")
			Exit Sub
		End If
		
		' From here on a runtime error, such as CShort on a non-numeric field, skips to the next
		' statement instead of ending the handler. The slot it was meant to fill keeps its
		' previous value.
		On Error Resume Next
		
		Elevation = 0
		HeightBFFB = 0
		DesignElv = 0
		HeightBFan = 0
		HeightFFan = 0
		HeightBack = 0
		HeightFore = 0
		
		LastMode = ""
		LastHeading = ""
		LastRefElv = ""
		
		' The date and time are read once and reused for the caption and the sheet name. Parts are
		' not zero-padded, so 9:05 appears as "9h5".
		Month_Renamed = VB.Month(Today)
		Year_Renamed = VB.Year(Today)
		Day_Renamed = VB.Day(Today)
		Hour_Renamed = VB.Hour(Now)
		Minute_Renamed = VB.DateAndTime.Minute(Now)
		
		'  Directory change to executable directory
		ChDir(My.Application.Info.DirectoryPath)
		' Both the directory and the drive are changed, so the relative name E_RECORD.TXT resolves
		' in the application folder for the delete, the write and the read.
		ChDrive(My.Application.Info.DirectoryPath)
		
		'Declaration of variable: Sprinter
		'Variables to communicate with the instrument
		
		Dim Retry As Short
		
		Dim DataTransferMode As Short
		Dim ExportFileString As String
		
		Dim Loop1 As Short
		Dim Handle As Short
		Dim Response As String
		Dim RecordNumber As Integer
		
		'Variables to convert the data, export and elevation variables
		'change made on 10-7-2001, changed export filename to E_RECORD.TXT
		ExportFileString = "E_RECORD.TXT"
		DataTransferMode = 0
		
		Do While DataTransferMode = 0
			
			'Declaration of USB variables
			
			Dim FileData() As Byte
			
			'Connection
			Dim USBFile As String
			Dim SizeHelp As Integer
			Dim VarLoop As Integer
			Dim DialogBox As String
			
			'Handler for communication with PC
			
			USBGetUnit(UnitVal)
			
			' DialogBox accumulates the progress text. Each step appends a line and rewrites the
			' whole rich text box.
			DialogBox = "Requesting Datafile from instrument" & vbCrLf
			rtbDataExport.Text = DialogBox
			
			USBFile = "E_RECORD.TXT"
			
			' The name is exactly twelve characters long, so VarLoop 1 to 12 turns each character
			' into its ASCII code.
			For VarLoop = 1 To 12
				ByteArray(VarLoop - 1) = Asc(Mid(USBFile, VarLoop, 1))
			Next VarLoop
			
			' A size is accepted only if it is positive and not above 100000. Otherwise up to
			' eleven more requests are made, for Retry 0 to 10.
			SizeHelp = USBGetFileSize(ByteArray(0))
			
			If SizeHelp <= 0 Or SizeHelp > 100000 Then
				
				For Retry = 0 To 10
					
					SizeHelp = USBGetFileSize(ByteArray(0))
					
					If SizeHelp > 0 And SizeHelp < 100000 Then
						Retry = 99
					End If
					
				Next Retry
				
				' A successful retry sets Retry to 99, and Next then raises it to 100. If every
				' retry fails the loop ends with Retry at 11.
				If Retry < 99 Then
					Errorhandler(53, "")
					DialogBox = DialogBox & "No measurement Data / Filesize invalid" & vbCrLf
					DialogBox = DialogBox & "Data export cancelled" & vbCrLf
					rtbDataExport.Text = DialogBox
					Exit Sub
				End If
				
			End If
			
			' FileSize is an Object holding the accepted integer size, and it is used later as the
			' buffer length.
			FileSize = SizeHelp
			' The upper bound is FileSize - 1, so the array holds the FileSize bytes of the
			' transfer and FilePut writes all of them.
			ReDim FileData(FileSize - 1)
			
			DialogBox = DialogBox & "Transferring Data to PC" & vbCrLf
			rtbDataExport.Text = DialogBox
			'Deleting and transferring data file
			If My.Computer.FileSystem.FileExists(ExportFileString) Then
				' A Binary FilePut does not shorten an existing file. Deleting first stops bytes
				' of an older, longer copy from trailing the new data.
				My.Computer.FileSystem.DeleteFile(ExportFileString)
			End If
			' Lets the form repaint the progress text before the USB transfer blocks the thread.
			System.Windows.Forms.Application.DoEvents()
			' The name bytes and the buffer are passed through their first elements, and the
			' transfer fills FileData.
			SizeHelp = USBGetFile(ByteArray(0), FileData(0), FileSize)
			'Create filehandle and export to hard drive
			Handle = FreeFile()
			FileOpen(Handle, ExportFileString, OpenMode.Binary, OpenAccess.Write)
			RecordNumber = 1
			' RecordNumber 1 places the buffer at the first byte of the file.
			FilePut(Handle, FileData, RecordNumber)
			FileClose(Handle)
			
			If FileSize > 0 Then
				'Open transferred file and interpret it
				Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
				' Setting the mode to 1 makes this pass the last one of the outer loop.
				DataTransferMode = 1
				' Handle was freed by FileClose, so the same file number is reused to read the
				' copy back.
				FileOpen(Handle, ExportFileString, OpenMode.Binary, OpenAccess.Read)
				' The first line is the header. Fields 1 to 10 are split on tabs, and anything
				' past field 10 is dropped. For "a<TAB>b<TAB>c" the slots get a, b and c. Two tabs
				' in a row leave an empty slot.
				Response = LineInput(Handle)
				VarLoop = 1
				'After input of data, Extraction of elevation
				Loop1 = 1
				DialogBox = DialogBox & "Exporting Header to Excel" & vbCrLf
				rtbDataExport.Text = DialogBox
				Do While Loop1 <= 10
					' InStr returns 0 when no tab remains, so DataSize >= VarLoop fails and the
					' rest of the line becomes the last field. For "a<TAB>b", the tab at position
					' 2 yields "a" and VarLoop 3, then InStr returns 0 and "b" fills slot 2.
					DataSize = InStr(VarLoop, Response, vbTab)
					If DataSize >= VarLoop Then
						'Limit string
						ExportData(Loop1) = Mid(Response, VarLoop, DataSize - VarLoop)
						Loop1 = Loop1 + 1
						VarLoop = DataSize + 1
					Else
						'last portion in line
						ExportData(Loop1) = Mid(Response, VarLoop, Len(Response))
						
						' Setting Loop1 to 11 ends the split. Slots after the line's last field
						' are not cleared.
						Loop1 = 11
					End If
				Loop 
				'Creating Excel Objects, Finding out Time and Date, defining names
				'Write Header with information into Excel
				
				Dim ExcApp, ExcBook As Object
				Dim SheetName As String
				
				' ExcApp and ExcBook are Objects, so every Worksheets, Cells and Font call below
				' is resolved at run time.
				ExcApp = New Excel.Application
				ExcBook = ExcApp.Workbooks.Add
				
				ExcApp.Caption = "Sprinter: Excel Data Report, " & Day_Renamed & "-" & Month_Renamed & "-" & Year_Renamed & " " & Hour_Renamed & "h" & Minute_Renamed
				
				SheetName = Trim("Data-Report " & Day_Renamed & "-" & Month_Renamed & "-" & Year_Renamed & " " & Hour_Renamed & "h" & Minute_Renamed)
				
				' Worksheets.Add returns the new sheet, and it is named at once so later lookups
				' by SheetName find it.
				ExcApp.ActiveWorkbook.Worksheets.Add.Name = SheetName
				
				ExcApp.Worksheets(SheetName).Activate()
				ExcApp.Worksheets(SheetName).Cells(1, 1) = "Sprinter"
				ExcApp.Worksheets(SheetName).Cells(1, 2) = "Data"
				ExcApp.Worksheets(SheetName).Cells(1, 3) = "Listing"
				ExcApp.Worksheets(SheetName).Cells(1, 4) = "Report"
				
				
				ExcApp.Worksheets(SheetName).Cells(1, 1).Font.ColorIndex = 3
				ExcApp.Worksheets(SheetName).Cells(1, 2).Font.ColorIndex = 3
				ExcApp.Worksheets(SheetName).Cells(1, 3).Font.ColorIndex = 3
				ExcApp.Worksheets(SheetName).Cells(1, 4).Font.ColorIndex = 3
				
				ExcApp.Worksheets(SheetName).Cells(1, 1).Font.Bold = True
				ExcApp.Worksheets(SheetName).Cells(1, 2).Font.Bold = True
				ExcApp.Worksheets(SheetName).Cells(1, 3).Font.Bold = True
				ExcApp.Worksheets(SheetName).Cells(1, 4).Font.Bold = True
				'Note that these varables can be flexibly changed, it is just important
				'that the variables that are printed are printed one for one with the
				'variables adressed for additional calculations
				'Output of export variable
				
				VarLoop = 1
				
				'Writes Header into Excel
				Do While VarLoop <= 10
					' Header fields 1 to 10 go into row 3. Row 4 gets a unit label under columns
					' 3, 4, 9 and 10. UnitVal 0 to 3 pick the label, and any other value falls
					' back to metres.
					ExcApp.Worksheets(SheetName).Cells(3, VarLoop) = ExportData(VarLoop)
					
					If VarLoop = 3 Or VarLoop = 4 Or VarLoop = 9 Or VarLoop = 10 Then
						If UnitVal = 0 Then
							ExcApp.Worksheets(SheetName).Cells(4, VarLoop) = " [m]"
						ElseIf UnitVal = 1 Then 
							ExcApp.Worksheets(SheetName).Cells(4, VarLoop) = " [int. ft]"
						ElseIf UnitVal = 2 Then 
							ExcApp.Worksheets(SheetName).Cells(4, VarLoop) = " [us. ft]"
						ElseIf UnitVal = 3 Then 
							ExcApp.Worksheets(SheetName).Cells(4, VarLoop) = " [us. ft 1/16]"
						Else
							ExcApp.Worksheets(SheetName).Cells(4, VarLoop) = " [m]"
						End If
						ExcApp.Worksheets(SheetName).Cells(4, VarLoop).Font.ColorIndex = 3
						ExcApp.Worksheets(SheetName).Cells(4, VarLoop).Font.Bold = True
					End If
					VarLoop = VarLoop + 1
				Loop 
				' Overwrites the header title of column 9 and adds titles for the computed columns
				' 11 to 13. Column 10 keeps its header title.
				ExcApp.Worksheets(SheetName).Cells(3, 9) = "Elevation"
				ExcApp.Worksheets(SheetName).Cells(3, 11) = "Cut"
				ExcApp.Worksheets(SheetName).Cells(3, 12) = "Fill"
				ExcApp.Worksheets(SheetName).Cells(3, 13) = "Delta Height dH"
				
				If UnitVal = 0 Then
					ExcApp.Worksheets(SheetName).Cells(4, 11) = " [m]"
					ExcApp.Worksheets(SheetName).Cells(4, 12) = " [m]"
					ExcApp.Worksheets(SheetName).Cells(4, 13) = " [m]"
				ElseIf UnitVal = 1 Then 
					ExcApp.Worksheets(SheetName).Cells(4, 11) = " [int. ft]"
					ExcApp.Worksheets(SheetName).Cells(4, 12) = " [int. ft]"
					ExcApp.Worksheets(SheetName).Cells(4, 13) = " [int. ft]"
				ElseIf UnitVal = 2 Then 
					ExcApp.Worksheets(SheetName).Cells(4, 11) = " [us. ft]"
					ExcApp.Worksheets(SheetName).Cells(4, 12) = " [us. ft]"
					ExcApp.Worksheets(SheetName).Cells(4, 13) = " [us. ft]"
				ElseIf UnitVal = 3 Then 
					ExcApp.Worksheets(SheetName).Cells(4, 11) = " [us. ft 1/16]"
					ExcApp.Worksheets(SheetName).Cells(4, 12) = " [us. ft 1/16]"
					ExcApp.Worksheets(SheetName).Cells(4, 13) = " [us. ft 1/16]"
				Else
					ExcApp.Worksheets(SheetName).Cells(4, 11) = " [m]"
					ExcApp.Worksheets(SheetName).Cells(4, 12) = " [m]"
					ExcApp.Worksheets(SheetName).Cells(4, 13) = " [m]"
				End If
				
				ExcApp.Worksheets(SheetName).Cells(4, 11).Font.ColorIndex = 3
				ExcApp.Worksheets(SheetName).Cells(4, 11).Font.Bold = True
				ExcApp.Worksheets(SheetName).Cells(4, 12).Font.ColorIndex = 3
				ExcApp.Worksheets(SheetName).Cells(4, 12).Font.Bold = True
				ExcApp.Worksheets(SheetName).Cells(4, 13).Font.ColorIndex = 3
				ExcApp.Worksheets(SheetName).Cells(4, 13).Font.Bold = True
				
				'Define static variables
				
				TempArraySize = 5
				DialogBox = DialogBox & "Exporting Data to Excel" & vbCrLf
				rtbDataExport.Text = DialogBox
				On Error Resume Next
				Do While EOF(Handle) = False
					
					' The computed slots are cleared for each line, so a line that computes
					' nothing leaves cut, fill and dH blank.
					ExportData(11) = ""
					ExportData(12) = ""
					ExportData(13) = ""
					
					Response = LineInput(Handle)
					
					' Lines of ten characters or fewer are skipped entirely and write no row.
					If Len(Response) > 10 Then
						
						'After input of data, changes of file content
						VarLoop = 1
						'After input of data, Extraction of elevation
						Loop1 = 1
						Do While Loop1 <= 10
							DataSize = InStr(VarLoop, Response, vbTab)
							' Same split as for the header. A line with fewer fields than the one
							' before leaves that line's values in the trailing slots.
							If DataSize >= VarLoop Then
								'Limit string
								ExportData(Loop1) = Mid(Response, VarLoop, DataSize - VarLoop)
								Loop1 = Loop1 + 1
								VarLoop = DataSize + 1
							Else
								'last portion in line
								ExportData(Loop1) = Mid(Response, VarLoop, Len(Response))
								Loop1 = 11
							End If
						Loop 
						
						'Interpretation
						If CShort(ExportData(7)) = 3 And CShort(ExportData(8)) = 0 Then
							LastMode = "Ht-Delta"
							ExportData(7) = "Target"
							TempVar = Elevation - ExportData(3)
							ExportData(13) = TempVar
						ElseIf CShort(ExportData(7)) = 2 And CShort(ExportData(8)) = 1 Then 
							LastMode = "Ht-Delta"
							ExportData(7) = "Ref"
							Elevation = ExportData(3)
						ElseIf CShort(ExportData(7)) = 2 And CShort(ExportData(8)) = 0 Then 
							LastMode = "Ht/Dist"
							ExportData(7) = ""
						ElseIf CShort(ExportData(7)) = 41 Or CShort(ExportData(7)) = 42 And CShort(ExportData(8)) = 1 Then 
							' Continuous back
							' Or
							' Continuous forward
							LastMode = "BF"
							
							' Code 41 stores the backsight. Any other code in this branch is
							' treated as a foresight, and dH becomes HeightBack minus HeightFore.
							' For example, 1.800 and 1.250 give 0.550. These heights persist
							' across lines and across modes.
							If CShort(ExportData(7)) = 41 Then
								ExportData(7) = "B"
								HeightBack = ExportData(3)
							Else
								ExportData(7) = "F"
								HeightFore = ExportData(3)
								TempVar = HeightBack - HeightFore
								ExportData(13) = TempVar
							End If
						ElseIf CShort(ExportData(7)) = 51 Or CShort(ExportData(7)) = 52 Or CShort(ExportData(7)) = 53 Or CShort(ExportData(7)) = 54 Or CShort(ExportData(7)) = 55 Then 
							' Mean
							
							LastMode = "BFFB"
							
							' Codes 51 to 54 store four readings, and 55 combines them. Code 53 is
							' stored in HeightBFan and labelled F, while 54 is stored in
							' HeightFFan and labelled B.
							If CShort(ExportData(7)) = 51 Then
								ExportData(7) = "B"
								HeightBack = ExportData(3)
							ElseIf CShort(ExportData(7)) = 52 Then 
								ExportData(7) = "F"
								HeightFore = ExportData(3)
							ElseIf CShort(ExportData(7)) = 53 Then 
								ExportData(7) = "F"
								HeightBFan = ExportData(3)
							ElseIf CShort(ExportData(7)) = 54 Then 
								ExportData(7) = "B"
								HeightFFan = ExportData(3)
							ElseIf CShort(ExportData(7)) = 55 Then 
								ExportData(7) = "BFFB-Mean"
								' Equals ((HeightBack + HeightFFan) - (HeightFore + HeightBFan)) /
								' 2. With B 1.500, F 1.200, 53 at 1.202 and 54 at 1.498, the
								' result is (2.998 - 2.402) / 2 = 0.298. Fields 3 and 4 are
								' blanked so the mean row shows no reading or distance.
								HeightBFFB = (HeightFore + HeightBFan - (HeightBack + HeightFFan)) / -2
								ExportData(3) = ""
								ExportData(4) = ""
								ExportData(13) = HeightBFFB
							End If
						ElseIf CShort(ExportData(7)) = 61 Or CShort(ExportData(7)) = 62 Or CShort(ExportData(7)) = 63 Then 
							LastMode = "BIF"
							' Code 61 stores the backsight. Code 62 (foresight) and code 63
							' (intermediate) each produce a dH against that same backsight. The
							' intermediate reading reuses HeightBFan, the variable BFFB mode also
							' uses.
							If CShort(ExportData(7)) = 61 Then
								ExportData(7) = "B"
								HeightBack = ExportData(3)
							ElseIf CShort(ExportData(7)) = 62 Then 
								ExportData(7) = "F"
								HeightFore = ExportData(3)
								TempVar = HeightBack - HeightFore
								ExportData(13) = TempVar
							ElseIf CShort(ExportData(7)) = 63 Then 
								ExportData(7) = "I"
								HeightBFan = ExportData(3)
								TempVar = HeightBack - HeightBFan
								ExportData(13) = TempVar
							End If
						ElseIf CShort(ExportData(7)) = 101 Or CShort(ExportData(7)) = 102 Or CShort(ExportData(7)) = 103 Then 
							' Staff Value
							If CShort(ExportData(8)) = 1 Then 'this indicates that the value is a reference value from an automatic measurement
								LastMode = "CF-Ref"
								LastRefElv = ExportData(10)
							Else 'this is a new value measured at a given site either fine / coarse
								If StrComp(ExportData(10), LastRefElv) <> 0 Then
									LastMode = "CF_D_Elv"
									LastRefElv = ExportData(10)
								Else
									LastMode = "CF"
								End If
							End If
							
							If CShort(ExportData(7)) = 101 Then
								ExportData(7) = "CF-Ref"
							ElseIf CShort(ExportData(7)) = 102 Then 
								ExportData(7) = "CF-D.Elv"
							ElseIf CShort(ExportData(7)) = 103 Then 
								ExportData(7) = "CF"
							End If
							
							' Cut or fill is design elevation (field 10) minus measured elevation
							' (field 9). A negative result goes to cut as a magnitude, and zero or
							' positive goes to fill. For example, design 100.20 against measured
							' 100.50 gives -0.30, so cut is 0.30.
							Elevation = ExportData(9)
							DesignElv = ExportData(10)
							TempVar = DesignElv - Elevation
							If TempVar < 0 Then
								ExportData(11) = Math.Abs(TempVar)
							Else
								ExportData(12) = Math.Abs(TempVar)
							End If
							
						End If
						
						' A heading row is written whenever LastMode changes. LastHeading starts
						' empty, so the first line that sets a mode gets a heading. A line
						' matching no branch keeps the previous mode.
						If LastMode <> LastHeading Then
							ExcApp.Worksheets(SheetName).Cells(TempArraySize, 1) = LastMode
							LastHeading = LastMode
							TempArraySize = TempArraySize + 1
						End If
						
						' Field 5 is shown as a word: 1 is Inverted, 2 is Upright, and any other
						' value is Auto.
						If CShort(ExportData(5)) = 1 Then
							
							ExportData(5) = "Inverted"
							
						ElseIf CShort(ExportData(5)) = 2 Then 
							
							ExportData(5) = "Upright"
						Else
							
							ExportData(5) = "Auto"
							
						End If
						
						' Only non-empty fields are converted, so the blanked fields of a
						' BFFB-Mean row stay blank.
						If Len(ExportData(3)) > 0 Then
							ConvValue = ExportData(3)
							ExportData(3) = UnitConversion(ConvValue, UnitVal)
						End If
						
						If Len(ExportData(4)) > 0 Then
							ConvValue = ExportData(4)
							ExportData(4) = UnitConversion(ConvValue, UnitVal)
						End If
						
						If Len(ExportData(9)) > 0 Then
							ConvValue = ExportData(9)
							ExportData(9) = UnitConversion(ConvValue, UnitVal)
						End If
						
						' Column 10 shows a converted design elevation only on CF_D_Elv and CF
						' rows. Every other row, CF-Ref included, shows it blank.
						If LastMode = "CF-Ref" Then
							ExportData(10) = ""
						ElseIf LastMode = "CF_D_Elv" Or LastMode = "CF" Then 
							ConvValue = ExportData(10)
							ExportData(10) = UnitConversion(ConvValue, UnitVal)
						Else
							ExportData(10) = ""
						End If
						
						' On CF-Ref rows the computed columns are blanked. On other rows they are
						' converted only when a value was computed.
						If Len(ExportData(11)) > 0 And LastMode <> "CF-Ref" Then
							ConvValue = ExportData(11)
							ExportData(11) = UnitConversion(ConvValue, UnitVal)
						ElseIf LastMode = "CF-Ref" Then 
							ExportData(11) = ""
						End If
						
						If Len(ExportData(12)) > 0 And LastMode <> "CF-Ref" Then
							ConvValue = ExportData(12)
							ExportData(12) = UnitConversion(ConvValue, UnitVal)
						ElseIf LastMode = "CF-Ref" Then 
							ExportData(12) = ""
						End If
						
						If Len(ExportData(13)) > 0 And LastMode <> "CF-Ref" Then
							ConvValue = ExportData(13)
							ExportData(13) = UnitConversion(ConvValue, UnitVal)
						ElseIf LastMode = "CF-Ref" Then 
							ExportData(13) = ""
						End If
						
						VarLoop = 1
						' All 13 slots are written, so the sheet columns match the slot numbers
						' one for one.
						Do While VarLoop <= 13
							
							ExcApp.Worksheets(SheetName).Cells(TempArraySize, VarLoop) = ExportData(VarLoop)
							ExcApp.Worksheets(SheetName).Cells(TempArraySize, VarLoop).LeftPadding()
							VarLoop = VarLoop + 1
						Loop 
						
						'Write data line into Excel
						TempArraySize = TempArraySize + 1
						
					End If
				Loop 
				' Formatting runs once, after all rows exist, over columns 1 to 13.
				FileClose(Handle)
				VarLoop = 1
				
				
				Do While VarLoop <= 13
					ExcApp.Worksheets(SheetName).Columns(VarLoop).HorizontalAlignment = 4
					' Row 4, which holds the unit labels, gets a bottom border that separates the
					' titles from the data.
					ExcApp.Worksheets(SheetName).Cells(4, VarLoop).Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
					ExcApp.Worksheets(SheetName).Cells(4, VarLoop).Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = 3
					ExcApp.Worksheets(SheetName).Cells(4, VarLoop).Borders(Excel.XlBordersIndex.xlEdgeBottom).Color = RGB(255, 0, 0)
					ExcApp.Worksheets(SheetName).Columns(VarLoop).AutoFit()
					' Length columns get more decimals in metres than in feet: 4 for metres, 3 for
					' UnitVal 1 and 2, and 2 for UnitVal 3 and above. Column 4 gets one decimal
					' fewer in metres, or 2 otherwise.
					If VarLoop = 3 Or VarLoop = 9 Or VarLoop = 10 Or VarLoop = 11 Or VarLoop = 12 Or VarLoop = 13 Then
						If UnitVal = 0 Then
							ExcApp.Worksheets(SheetName).Columns(VarLoop).NumberFormat = "0.0000"
						ElseIf UnitVal < 3 Then 
							ExcApp.Worksheets(SheetName).Columns(VarLoop).NumberFormat = "0.000"
						Else
							ExcApp.Worksheets(SheetName).Columns(VarLoop).NumberFormat = "0.00"
						End If
					ElseIf VarLoop = 4 Then 
						If UnitVal = 0 Then
							ExcApp.Worksheets(SheetName).Columns(VarLoop).NumberFormat = "0.000"
						Else
							ExcApp.Worksheets(SheetName).Columns(VarLoop).NumberFormat = "0.00"
						End If
					End If
					VarLoop = VarLoop + 1
				Loop 
				
				' Shows Excel to the user. Setting the references to Nothing afterwards leaves
				' Excel running with the workbook open for the user.
				ExcBook.Application.Visible = True
				ExcBook.Windows(1).Visible = True
				
				ExcBook = Nothing
				ExcApp = Nothing
				
				Me.Cursor = System.Windows.Forms.Cursors.Default
				
			Else
				Exit Sub
			End If
		Loop 
		
	End Sub
	''' <summary>
	''' Copies E_RECORD.TXT from the instrument like cmdDataTransfer_Click and writes its levelling lines
	''' to a new Excel worksheet as a field book: one row a reading, under Backsight, Intermediate or
	''' Foresight by its mode code, with its distance and elevation. Other records are left out.
	''' </summary>
	Private Sub Command1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command1.Click
		Dim ByteArray(12) As Byte
		Dim FileData() As Byte
		Dim ExportData() As String
		Dim FileSize As Integer
		Dim VarLoop As Integer
		Dim Handle As Short
		Dim RecordNumber As Integer
		Dim Column As Short
		Dim RowNumber As Integer
		Dim ConvValue As Double
		Dim UnitLabel As String
		Dim DialogBox As String
		Dim ExcApp, ExcBook As Object
		Dim SheetName As String
		
		If USBConnect = 0 Then
			Errorhandler(21, "")
			Exit Sub
		End If
		
		On Error Resume Next
		
		ChDir(My.Application.Info.DirectoryPath)
		ChDrive(My.Application.Info.DirectoryPath)
		
		USBGetUnit(UnitVal)
		DialogBox = "Requesting Datafile from instrument" & vbCrLf
		rtbDataExport.Text = DialogBox
		For VarLoop = 1 To 12
			ByteArray(VarLoop - 1) = Asc(Mid("E_RECORD.TXT", VarLoop, 1))
		Next VarLoop
		' Unlike the listing, this handler asks for the size once and stops at the first invalid
		' answer.
		FileSize = USBGetFileSize(ByteArray(0))
		If FileSize <= 0 Or FileSize > 100000 Then
			Errorhandler(53, "")
			DialogBox = DialogBox & "No measurement Data / Filesize invalid" & vbCrLf
			DialogBox = DialogBox & "Data export cancelled" & vbCrLf
			rtbDataExport.Text = DialogBox
			Exit Sub
		End If
		
		ReDim FileData(FileSize - 1)
		DialogBox = DialogBox & "Transferring Data to PC" & vbCrLf
		rtbDataExport.Text = DialogBox
		If My.Computer.FileSystem.FileExists("E_RECORD.TXT") Then
			My.Computer.FileSystem.DeleteFile("E_RECORD.TXT")
		End If
		System.Windows.Forms.Application.DoEvents()
		USBGetFile(ByteArray(0), FileData(0), FileSize)
		Handle = FreeFile()
		FileOpen(Handle, "E_RECORD.TXT", OpenMode.Binary, OpenAccess.Write)
		RecordNumber = 1
		FilePut(Handle, FileData, RecordNumber)
		FileClose(Handle)
		
		Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
		FileOpen(Handle, "E_RECORD.TXT", OpenMode.Binary, OpenAccess.Read)
		' The titles of the point fields (1 and 2) and of the distance (4) come from the header line.
		ExportData = Split(LineInput(Handle), vbTab)
		
		ExcApp = New Excel.Application
		ExcBook = ExcApp.Workbooks.Add
		SheetName = Trim("Field-Book " & VB.Day(Today) & "-" & VB.Month(Today) & "-" & VB.Year(Today) & " " & VB.Hour(Now) & "h" & VB.DateAndTime.Minute(Now))
		ExcApp.Caption = "Sprinter: Excel " & SheetName
		ExcApp.ActiveWorkbook.Worksheets.Add.Name = SheetName
		ExcApp.Worksheets(SheetName).Activate()
		ExcApp.Worksheets(SheetName).Cells(1, 1) = "Sprinter"
		ExcApp.Worksheets(SheetName).Cells(1, 2) = "Field"
		ExcApp.Worksheets(SheetName).Cells(1, 3) = "Book"
		
		' One label serves all length columns, 3 to 7. Values outside 1 to 3 fall back to metres,
		' as in the listing.
		Select Case UnitVal
			Case 1
				UnitLabel = " [int. ft]"
			Case 2
				UnitLabel = " [us. ft]"
			Case 3
				UnitLabel = " [us. ft 1/16]"
			Case Else
				UnitLabel = " [m]"
		End Select
		ExcApp.Worksheets(SheetName).Cells(3, 1) = ExportData(0)
		ExcApp.Worksheets(SheetName).Cells(3, 2) = ExportData(1)
		ExcApp.Worksheets(SheetName).Cells(3, 3) = "Backsight"
		ExcApp.Worksheets(SheetName).Cells(3, 4) = "Intermediate"
		ExcApp.Worksheets(SheetName).Cells(3, 5) = "Foresight"
		ExcApp.Worksheets(SheetName).Cells(3, 6) = ExportData(3)
		ExcApp.Worksheets(SheetName).Cells(3, 7) = "Elevation"
		For Column = 3 To 7
			ExcApp.Worksheets(SheetName).Cells(4, Column) = UnitLabel
		Next Column
		
		DialogBox = DialogBox & "Exporting Field-Book to Excel" & vbCrLf
		rtbDataExport.Text = DialogBox
		' Data starts in row 5, below the titles in row 3 and the unit labels in row 4. Each
		' written reading advances RowNumber by one.
		RowNumber = 5
		Do While EOF(Handle) = False
			ExportData = Split(LineInput(Handle), vbTab)
			' A line needs at least nine fields so that index 8, the elevation, exists. Shorter
			' lines are skipped.
			If UBound(ExportData) >= 8 Then
				' The B, I and F codes of the BF, BFFB and BIF modes, as the Data Listing reads them.
				Select Case Val(ExportData(6))
					Case 41, 51, 54, 61
						Column = 3
					Case 63
						Column = 4
					Case 42, 52, 53, 62
						Column = 5
					Case Else
						Column = 0
				End Select
				If Column > 0 Then
					ExcApp.Worksheets(SheetName).Cells(RowNumber, 1) = ExportData(0)
					ExcApp.Worksheets(SheetName).Cells(RowNumber, 2) = ExportData(1)
					' The reading goes only into the column picked by its code, so each row has
					' exactly one of Backsight, Intermediate or Foresight filled.
					ConvValue = ExportData(2)
					ExcApp.Worksheets(SheetName).Cells(RowNumber, Column) = UnitConversion(ConvValue, UnitVal)
					ConvValue = ExportData(3)
					ExcApp.Worksheets(SheetName).Cells(RowNumber, 6) = UnitConversion(ConvValue, UnitVal)
					ConvValue = ExportData(8)
					ExcApp.Worksheets(SheetName).Cells(RowNumber, 7) = UnitConversion(ConvValue, UnitVal)
					RowNumber = RowNumber + 1
				End If
			End If
		Loop
		' The read handle is closed before Excel is shown, so the copied file is no longer held
		' open.
		FileClose(Handle)
		
		ExcBook.Application.Visible = True
		ExcBook.Windows(1).Visible = True
		ExcBook = Nothing
		ExcApp = Nothing
		Me.Cursor = System.Windows.Forms.Cursors.Default
	End Sub
#End Region 
End Class
