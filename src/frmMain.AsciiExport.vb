' Downloads a measurement file from a USB-connected instrument and rewrites it as a tab-separated
' text report at a path the user picks. cmdAsciiExport_Click runs the whole flow. It reads the
' file size and bytes over USB and stores them as E_RECORD.TXT in the application folder. It then
' reads that file back line by line, derives mode labels, cut, fill and height differences, and
' passes length fields through UnitConversion before writing each row. Values carried from record
' to record (reference elevation, back and fore heights, last mode and heading) let later rows use
' earlier readings, so the order of records in the download matters.
#Region "Imports"

Imports VB = Microsoft.VisualBasic

#End Region

Partial Friend Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns Input_Val, read as millimetres, as text in the unit chosen by Units. Code 0 and any
    ''' unknown code give metres rounded to 6 places, 1 gives international feet and 2 gives US
    ''' feet, both rounded to 3 places. Code 3 gives a "feet*inches*sixteenths" string with
    ''' two-digit inches and sixteenths. Both parameters are ByRef, but neither is assigned here, so
    ''' the caller's variables keep their values. Example: 1234.5 with Units 0 gives 1.2345.
    ''' </summary>
    Private Function UnitConversion(ByRef Input_Val As Double, ByRef Units As Integer) As String
        Dim Converted_Val As Double
        Dim in_part As Integer
        Dim dInt_part As Integer

        Dim inch_part As Short
        Dim height_string As String, Correct_String As String

        If Units = 0 Then
            'Convert from mm to m
            Converted_Val = Input_Val / 1000
            ' Six decimals of a metre keep a thousandth of a millimetre, so no input digit of a
            ' whole-millimetre reading is lost.
            Converted_Val = System.Math.Round(Converted_Val, 6)
            ' Assigning the Double to a String uses the culture-dependent number format that the
            ' caller's later CDbl calls read back.
            Correct_String = Converted_Val
        ElseIf Units = 1 Then ' international foot
            'Convert from mm to m, convert from m to feet
            Converted_Val = (Input_Val / 1000) * METER_TO_INT_FEET
            Converted_Val = System.Math.Round(Converted_Val, 3)
            Correct_String = Converted_Val
        ElseIf Units = 2 Then ' US-foot 
            'Convert from mm to m, convert from m to feet
            Converted_Val = (Input_Val / 1000) * METER_TO_US_FEET
            Converted_Val = System.Math.Round(Converted_Val, 3)
            Correct_String = Converted_Val
        ElseIf Units = 3 Then ' US-foot in 1/16 inches
            'Convert from mm to m, convert from m to feet
            Converted_Val = (Input_Val / 1000) * METER_TO_US_FEET
            ' Feet are truncated toward zero. Inches and sixteenths come from the absolute
            ' remainder, so the sign lives only in the feet, written -0 for a negative value under
            ' one foot. Example: 1000 mm is 3.28083 ft, giving 3 ft, 3.37 in, and 0.37 * 16 = 5.92
            ' sixteenths.
            dInt_part = VB.Fix(Converted_Val)
            Converted_Val = (System.Math.Abs(Converted_Val - dInt_part) * 12)
            in_part = Fix(Converted_Val)
            Converted_Val = (System.Math.Abs(Converted_Val - in_part) * 16)
            ' Keeping two decimals with Fix before rounding stops tiny floating-point tails from
            ' tipping the result. Example: 5.92 becomes 592, then 5.92, then rounds to 6, so 1000
            ' mm is written "3*03*06".
            Converted_Val = Fix(Converted_Val * 100)
            Converted_Val = Converted_Val / 100
            ' Math.Round rounds halves to even, so 2.5 sixteenths becomes 2 and 3.5 becomes 4.
            inch_part = System.Math.Round(Converted_Val)
            ' A rounded 16 carries into inches, and 12 inches carry into feet. The foot carry adds
            ' 1 to the feet of a positive value and subtracts 1 from those of a negative one.
            If inch_part >= 16 Then
                ' After this carry, inches stay in 0 to 11 and sixteenths in 0 to 15, which the
                ' two-digit padding below relies on.
                inch_part = inch_part - 16 : in_part = in_part + 1
                If in_part >= 12 Then
                    in_part = in_part - 12
                    If Input_Val > 0 Then
                        dInt_part = dInt_part + 1
                    Else
                        dInt_part = dInt_part - 1
                    End If
                End If
            End If
            height_string = CStr(dInt_part) & "*"
            ' Example: -100 mm is -0.328 US ft, whose feet truncate to 0, so the minus sign is
            ' added here to give "-0*03*15".
            If Input_Val < 0 And dInt_part = 0 Then height_string = "-" & height_string
            ' Inches and sixteenths are padded to two digits so every field of the string has a
            ' fixed width after the feet.
            If in_part < 10 Then
                height_string = height_string & "0" & CStr(in_part) & "*"
            Else
                height_string = height_string & CStr(in_part) & "*"
            End If
            If inch_part < 10 Then
                height_string = height_string & "0" & CStr(inch_part)
            Else
                height_string = height_string & inch_part
            End If
            Correct_String = height_string
        Else
            ' Unknown unit codes fall back to metres, matching the " [m]" label the export writes
            ' for them.
            Converted_Val = Input_Val / 1000
            Converted_Val = System.Math.Round(Converted_Val, 6)
            Correct_String = Converted_Val
        End If

        UnitConversion = Correct_String
    End Function

    ''' <summary>
    ''' Exports the instrument's record file to a user-chosen text file. Each pass of the outer loop
    ''' either leaves the Sub or sets OutputFl to 1, so the loop body runs once per click. Progress
    ''' is reported by appending to MyMsg and rewriting rtbDataExport. UnitVal picks both the unit
    ''' labels and the conversions for the whole file.
    ''' </summary>
    Private Sub cmdAsciiExport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAsciiExport.Click
        Dim ref_elv As Double
        Dim DesignElv As Double
        Dim HeightBack As Double
        Dim HeightFFan As Double
        Dim cDay As Short
        Dim cMonth As Short
        Dim cYear As Short
        Dim cHour As Short
        Dim cMin As Short
        Dim header(13) As String
        Dim Header_byte(12) As Byte
        Dim temp_byte() As Byte
        Dim temp_Integer As Integer
        Dim temp_Long As Integer
        Dim temp_Double As Double
        Dim Delta_Hgt As Double
        Dim Input_Val As Double

        Dim HeightFore As Double
        Dim AsciiFl As Short
        Dim HeightBFan As Double

        Dim File_selected As String
        Dim OutputFl As Short
        Dim iFileSize As Integer, iCount As Integer
        Dim count3 As Short, count2 As Integer
        Dim Retry As Short, Str_len As Short
        Dim sAppend As String, sLine As String, LastMode As String
        Dim LastRefElv As String
        Dim MyMsg As Object, Myline As String
        Dim LastHeading As String
        Dim FileNo As Short
        Dim fileName As String


        ' Without a USB connection the handler reports error 21 and returns before any dialog or
        ' file is touched.
        If USBConnect = False Then
            Call Errorhandler(21, "")
            Exit Sub
        End If

        ' From here, a statement that raises an error is skipped and execution goes on with the
        ' next one, so failing conversions, file calls or USB calls do not end the export.
        On Error Resume Next


        ' The carried values start at zero on every click, so a target or fore record seen before
        ' its reference or back record is computed against 0.
        ref_elv = 0
        Delta_Hgt = 0
        DesignElv = 0
        HeightBFan = 0
        HeightFFan = 0
        HeightBack = 0
        HeightFore = 0
        LastMode = ""
        LastHeading = ""
        LastRefElv = ""

        ' Date and time parts go into the suggested file name without padding, so day 5 and month
        ' 3 are written as "53".
        cMonth = VB.Month(Today)
        cYear = VB.Year(Today)
        cDay = VB.Day(Today)
        cHour = Hour(VB.Now)
        cMin = Minute(VB.Now)
        ' E_RECORD.TXT is a relative name, so setting the current directory and drive places the
        ' downloaded copy in the application folder.
        ChDir(My.Application.Info.DirectoryPath)
        ChDrive(My.Application.Info.DirectoryPath)
        fileName = "E_RECORD.TXT"

        OutputFl = 0
        Do While OutputFl = 0
            cmDialog1Open.Filter = ("ASCII data files (*.txt)|*.txt")
            cmDialog1Save.Filter = ("ASCII data files (*.txt)|*.txt")
            cmDialog1Open.FilterIndex = 2
            cmDialog1Save.FilterIndex = 2
            ' Only the Open dialog is shown. With CheckFileExists off, a new name can be typed
            ' there, and its result is copied into the Save dialog's FileName.
            cmDialog1Open.FileName = "ASCII_" & cDay & cMonth & cYear & " " & cHour & "h" & cMin & ".txt"
            cmDialog1Save.FileName = "ASCII_" & cDay & cMonth & cYear & " " & cHour & "h" & cMin & ".txt"
            cmDialog1Save.CreatePrompt = True
            cmDialog1Open.CheckFileExists = False
            cmDialog1Open.CheckPathExists = False
            cmDialog1Save.CheckPathExists = False
            If cmDialog1Open.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            cmDialog1Save.FileName = cmDialog1Open.FileName
            ' A returned name of four characters or fewer, such as ".txt", ends the export without
            ' downloading.
            If Len(cmDialog1Open.FileName) > 4 Then
                File_selected = cmDialog1Open.FileName
            Else
                Exit Sub
            End If

            ' UnitVal is passed to USBGetUnit before it serves as the unit code for every label
            ' and conversion below.
            USBGetUnit(UnitVal)
            MyMsg = "Requesting Datafile from instrument" & vbCrLf
            rtbDataExport.Text = MyMsg

            ' The 12 characters of the instrument file name become ASCII bytes. The 13th array
            ' element is left at 0, and the USB calls receive the array through its first element.
            sLine = "E_RECORD.TXT"
            For count2 = 1 To 12
                Header_byte(count2 - 1) = Asc(Mid$(sLine, count2, 1))
            Next count2
            iFileSize = USBGetFileSize(Header_byte(0))
            ' The first read accepts sizes from 1 to 100000. The retries accept only 1 to 99999.
            If (iFileSize <= 0) Or (iFileSize > 100000) Then
                For Retry = 0 To 10
                    iFileSize = USBGetFileSize(Header_byte(0))
                    If iFileSize > 0 And iFileSize < 100000 Then
                        ' Setting Retry to 99 ends the For loop early. Next leaves it at 100 after
                        ' a hit and at 11 when every retry failed, so only the latter reports
                        ' error 53.
                        Retry = 99
                    End If
                Next Retry
                If Retry < 99 Then
                    Call Errorhandler(53, "")
                    MyMsg = MyMsg + "No measurement Data / Filesize invalid" + vbCr + vbLf
                    MyMsg = MyMsg + "Data export cancelled" + vbCr + vbLf
                    rtbDataExport.Text = MyMsg
                    Exit Sub
                End If
            End If
            ' iCount keeps the requested size because iFileSize is overwritten by the return of
            ' USBGetFile below.
            iCount = iFileSize
            ' Upper bound iCount - 1 gives the iCount bytes of the requested transfer.
            ReDim temp_byte(iCount - 1)

            MyMsg = MyMsg + "Transferring Data to PC" + vbCr + vbLf
            rtbDataExport.Text = MyMsg

            If My.Computer.FileSystem.FileExists(fileName) Then
                My.Computer.FileSystem.DeleteFile(fileName)
            End If
            ' Pending window messages are processed so the progress text is painted before the
            ' transfer call runs.
            System.Windows.Forms.Application.DoEvents()
            ' The buffer is passed by its first element so USBGetFile can fill all iCount bytes.
            iFileSize = USBGetFile(Header_byte(0), temp_byte(0), iCount)
            FileNo = FreeFile()
            FileOpen(FileNo, fileName, OpenMode.Binary, OpenAccess.Write)
            temp_Long = 1
            ' The whole iCount-byte array is written from byte position 1 of the freshly deleted
            ' file, so the raw copy is exactly the buffer.
            FilePut(FileNo, temp_byte, temp_Long)
            FileClose(FileNo)


            If iCount > 0 Then
                Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
                ' An existing export file is deleted first, as the download is, so that none of its
                ' bytes stay past the end of the new one.
                If My.Computer.FileSystem.FileExists(File_selected) Then
                    My.Computer.FileSystem.DeleteFile(File_selected)
                End If
                AsciiFl = FreeFile()
                ' temp_Long is the 1-based write position in the report. Each FilePut of a string
                ' is followed by adding its length, so the pieces are laid end to end.
                FileOpen(AsciiFl, File_selected, OpenMode.Binary, OpenAccess.Write)
                temp_Long = 1
                OutputFl = 1
                FileNo = FreeFile()
                FileOpen(FileNo, fileName, OpenMode.Binary, OpenAccess.Read)
                ' The first line of the download holds the column names. They are split on tabs
                ' into header(1) to header(10), and header(0) is never used.
                Dim headText As String = LineInput(FileNo)

                count2 = 1
                count3 = 1
                MyMsg = MyMsg + "Exporting Header to Ascii Export File" + vbCr + vbLf
                rtbDataExport.Text = MyMsg
                ' Each tab-ended name fills the next slot. When no tab follows, the rest of the
                ' line fills the current slot and the loop stops. Slots that are not reached keep
                ' their previous contents.
                Do While count3 <= 10
                    temp_Integer = InStr(count2, headText, vbTab)
                    If temp_Integer >= count2 Then
                        header(count3) = Mid$(headText, count2, temp_Integer - count2)
                        count3 = count3 + 1
                        count2 = temp_Integer + 1
                    Else
                        header(count3) = Mid$(headText, count2, Len(headText))
                        count3 = 11
                    End If
                Loop
                ' The report opens with a title line stamped with the export date and time,
                ' followed by a blank line.
                sAppend = "Sprinter: Ascii Data Report, " & cDay & "-" & cMonth & "-" & cYear & " " & cHour & "h" & cMin & vbCrLf & vbCrLf
                Str_len = Len(sAppend)
                FilePut(AsciiFl, sAppend, temp_Long)
                temp_Long = temp_Long + Str_len
                sAppend = ""
                For count2 = 1 To 10
                    ' Column 9 is titled "Elevation" whatever the download calls it. Three derived
                    ' columns, Cut, Fill and Delta Height dH, follow the ten source columns.
                    If count2 = 9 Then
                        sAppend = sAppend & "Elevation" & vbTab
                    Else
                        sAppend = sAppend & header(count2) & vbTab
                    End If
                Next count2
                sAppend = sAppend & "Cut" & vbTab
                sAppend = sAppend & "Fill" & vbTab
                sAppend = sAppend & "Delta Height dH" & vbCrLf
                Str_len = Len(sAppend)
                FilePut(AsciiFl, sAppend, temp_Long)
                temp_Long = temp_Long + Str_len
                sAppend = ""
                ' The units row puts a unit label under columns 3, 4, 9 and 10 and under the three
                ' derived columns, and leaves the other cells empty.
                For count2 = 1 To 10
                    If count2 = 3 Or count2 = 4 Or count2 = 9 Or count2 = 10 Then
                        If UnitVal = 0 Then
                            sAppend = sAppend & " [m]" & vbTab
                        ElseIf UnitVal = 1 Then
                            sAppend = sAppend & " [int. ft]" & vbTab
                        ElseIf UnitVal = 2 Then
                            sAppend = sAppend & " [us. ft]" & vbTab
                        ElseIf UnitVal = 3 Then
                            sAppend = sAppend & " [us. ft 1/16]" & vbTab
                        Else
                            sAppend = sAppend & " [m]" & vbTab
                        End If
                    Else
                        sAppend = sAppend & vbTab
                    End If
                Next count2
                If UnitVal = 0 Then
                    sAppend = sAppend & " [m]" & vbTab
                    sAppend = sAppend & " [m]" & vbTab
                    sAppend = sAppend & " [m]" & vbCrLf
                ElseIf UnitVal = 1 Then
                    sAppend = sAppend & " [int. ft]" & vbTab
                    sAppend = sAppend & " [int. ft]" & vbTab
                    sAppend = sAppend & " [int. ft]" & vbCrLf
                ElseIf UnitVal = 2 Then
                    sAppend = sAppend & " [us. ft]" & vbTab
                    sAppend = sAppend & " [us. ft]" & vbTab
                    sAppend = sAppend & " [us. ft]" & vbCrLf
                ElseIf UnitVal = 3 Then
                    sAppend = sAppend & " [us. ft 1/16]" & vbTab
                    sAppend = sAppend & " [us. ft 1/16]" & vbTab
                    sAppend = sAppend & " [us. ft 1/16]" & vbCrLf
                Else
                    sAppend = sAppend & " [m]" & vbTab
                    sAppend = sAppend & " [m]" & vbTab
                    sAppend = sAppend & " [m]" & vbCrLf
                End If
                Str_len = Len(sAppend)
                FilePut(AsciiFl, sAppend, temp_Long)
                temp_Long = temp_Long + Str_len
                sAppend = ""

                MyMsg = MyMsg + "Exporting Data to the Ascii File" + vbCr + vbLf
                rtbDataExport.Text = MyMsg
                On Error Resume Next

                Do While Not EOF(FileNo)
                    ' Columns 11 to 13 are cleared for each record because only some modes fill
                    ' them. Columns 1 to 10 are overwritten by the split below.
                    header(11) = ""
                    header(12) = ""
                    header(13) = ""
                    Myline = LineInput(FileNo)
                    ' Lines of 10 characters or fewer are skipped, so blank lines produce no row.
                    If Len(Myline) > 10 Then
                        count2 = 1
                        count3 = 1
                        ' Each tab-ended field is copied, an empty one as empty. When no tab
                        ' follows, the rest of the line goes into the current field and splitting
                        ' stops, and later fields keep the previous record's values.
                        Do While count3 <= 10
                            temp_Integer = InStr(count2, Myline, vbTab)
                            If temp_Integer >= count2 Then
                                header(count3) = Mid$(Myline, count2, temp_Integer - count2)
                                count3 = count3 + 1
                                count2 = temp_Integer + 1
                            Else
                                header(count3) = Mid$(Myline, count2, Len(Myline))
                                count3 = 11
                            End If
                        Loop
                        ' Field 7 is a record code and field 8 a flag. Code 3 with flag 0 is
                        ' labelled Target, and its dH is the last reference height minus this
                        ' reading. Example: a reference of 1500 and a target of 1200 give 300,
                        ' written as 0.3 in metres.
                        If CShort(header(7)) = 3 And CShort(header(8)) = 0 Then
                            LastMode = "Ht-Delta"
                            header(7) = "Target"
                            temp_Double = ref_elv - CDbl(header(3))
                            header(13) = CStr(temp_Double)
                        ElseIf CShort(header(7)) = 2 And CShort(header(8)) = 1 Then
                            LastMode = "Ht-Delta"
                            header(7) = "Ref"
                            ' Code 2 with flag 1 stores the reading as the reference that later
                            ' Target rows are measured against.
                            ref_elv = CDbl(header(3))
                        ElseIf CShort(header(7)) = 2 And CShort(header(8)) = 0 Then
                            LastMode = "Ht/Dist"
                            header(7) = ""
                        ElseIf CShort(header(7)) = 41 Or CShort(header(7)) = 42 And CShort(header(8)) = 1 Then
                            LastMode = "BF"
                            If CShort(header(7)) = 41 Then
                                header(7) = "B"
                                HeightBack = CDbl(header(3))
                            Else
                                header(7) = "F"
                                HeightFore = CDbl(header(3))
                                ' dH is back minus fore. Example: back 1500 and fore 1200 give
                                ' 300.
                                temp_Double = HeightBack - HeightFore
                                header(13) = CStr(temp_Double)

                            End If
                        ElseIf CShort(header(7)) = 51 Or CShort(header(7)) = 52 Or CShort(header(7)) = 53 Or CShort(header(7)) = 54 Or CShort(header(7)) = 55 Then
                            LastMode = "BFFB"
                            If CShort(header(7)) = 51 Then
                                header(7) = "B"
                                HeightBack = CDbl(header(3))
                            ElseIf CShort(header(7)) = 52 Then
                                header(7) = "F"
                                HeightFore = CDbl(header(3))
                            ElseIf CShort(header(7)) = 53 Then
                                header(7) = "F"
                                ' Code 53 is labelled F but kept in HeightBFan, and code 54 is
                                ' labelled B but kept in HeightFFan. The mean row adds each to its
                                ' matching back or fore reading.
                                HeightBFan = CDbl(header(3))
                            ElseIf CShort(header(7)) = 54 Then
                                header(7) = "B"
                                HeightFFan = CDbl(header(3))
                            ElseIf CShort(header(7)) = 55 Then
                                header(7) = "BFFB-Mean"
                                ' The mean is ((back + second back) - (fore + second fore)) / 2.
                                ' Example: 1500, 1505, 1200 and 1210 give (3005 - 2410) / 2 =
                                ' 297.5. Fields 3 and 4 are blanked because this row has no single
                                ' reading.
                                Delta_Hgt = (((HeightFore + HeightBFan - (HeightBack + HeightFFan)) / (-2)))
                                header(3) = ""
                                header(4) = ""
                                header(13) = CStr(Delta_Hgt)
                            End If
                        ElseIf CShort(header(7)) = 61 Or CShort(header(7)) = 62 Or CShort(header(7)) = 63 Then
                            LastMode = "BIF"
                            If CShort(header(7)) = 61 Then
                                header(7) = "B"
                                HeightBack = CDbl(header(3))
                            ElseIf CShort(header(7)) = 62 Then
                                header(7) = "F"
                                HeightFore = CDbl(header(3))
                                ' In this mode both the fore and the intermediate reading are
                                ' differenced from the same stored back reading.
                                temp_Double = HeightBack - HeightFore
                                header(13) = CStr(temp_Double)
                            ElseIf CShort(header(7)) = 63 Then
                                header(7) = "I"
                                HeightBFan = CDbl(header(3))
                                temp_Double = HeightBack - HeightBFan
                                header(13) = CStr(temp_Double)
                            End If
                        ElseIf CShort(header(7)) = 101 Or CShort(header(7)) = 102 Or CShort(header(7)) = 103 Then
                            ' LastRefElv holds field 10 of the last CF record. Field 8 equal to 1
                            ' starts a CF-Ref group, and a changed field 10 starts a CF_D_Elv
                            ' group, each getting its own section heading.
                            If CShort(header(8)) = 1 Then
                                LastMode = "CF-Ref"
                                LastRefElv = header(10)
                            ElseIf StrComp(header(10), LastRefElv) <> 0 Then
                                LastMode = "CF_D_Elv"
                                LastRefElv = header(10)
                            Else
                                LastMode = "CF"
                            End If
                            If CShort(header(7)) = 101 Then
                                header(7) = "CF-Ref"
                            ElseIf CShort(header(7)) = 102 Then
                                header(7) = "CF-D.Elv"
                            ElseIf CShort(header(7)) = 103 Then
                                header(7) = "CF"
                            End If
                            ' Field 9 is the measured elevation and field 10 the design elevation.
                            ' ref_elv is replaced here, so a later code-3 Target is computed from
                            ' this value. A negative design-minus-measured goes to Cut and zero or
                            ' positive to Fill. Example: measured 1500 and design 1450 give -50,
                            ' so Cut is 50.
                            ref_elv = CDbl(header(9))
                            DesignElv = CDbl(header(10))
                            temp_Double = DesignElv - ref_elv
                            If temp_Double < 0 Then
                                header(11) = CStr(System.Math.Abs(temp_Double))
                            Else
                                header(12) = CStr(System.Math.Abs(temp_Double))
                            End If
                        End If
                        ' LastMode is not reset per record, so a record whose code matches no mode
                        ' stays under the previous heading and keeps that mode's column rules.
                        If LastMode <> LastHeading Then
                            ' A heading line with the mode name is written only when the mode
                            ' differs from the last heading written, so consecutive records of one
                            ' mode share a heading.
                            LastHeading = LastMode
                            sAppend = LastMode & vbCrLf
                            Str_len = Len(sAppend)
                            FilePut(AsciiFl, sAppend, temp_Long)
                            temp_Long = temp_Long + Str_len
                        End If
                        ' Field 5 codes become text: 1 is Inverted, 2 is Upright, and any other
                        ' value is Auto.
                        If CShort(header(5)) = 1 Then
                            header(5) = "Inverted"
                        ElseIf CShort(header(5)) = 2 Then
                            header(5) = "Upright"
                        Else
                            header(5) = "Auto"
                        End If

                        ' Only non-empty fields are converted, so missing readings stay empty
                        ' cells.
                        If Len(header(3)) > 0 Then
                            Input_Val = CDbl(header(3))
                            header(3) = UnitConversion(Input_Val, UnitVal)
                        End If
                        If Len(header(4)) > 0 Then
                            Input_Val = CDbl(header(4))
                            header(4) = UnitConversion(Input_Val, UnitVal)
                        End If
                        If Len(header(9)) > 0 Then
                            Input_Val = CDbl(header(9))
                            header(9) = UnitConversion(Input_Val, UnitVal)
                        End If

                        ' The design elevation in column 10 is shown only in CF_D_Elv and CF rows.
                        ' CF-Ref rows and rows of every other mode leave it blank.
                        If LastMode = "CF-Ref" Then
                            header(10) = ""
                        ElseIf LastMode = "CF_D_Elv" Or LastMode = "CF" Then
                            If Len(header(10)) > 0 Then
                                Input_Val = CDbl(header(10))
                                header(10) = UnitConversion(Input_Val, UnitVal)
                            End If
                        Else
                            header(10) = ""
                        End If

                        ' CF-Ref rows blank Cut, Fill and dH. In the other modes, any of these set
                        ' above is converted to the export unit.
                        If Len(header(11)) > 0 And Not LastMode = "CF-Ref" Then
                            Input_Val = CDbl(header(11))
                            header(11) = UnitConversion(Input_Val, UnitVal)
                        ElseIf LastMode = "CF-Ref" Then
                            header(11) = ""
                        End If

                        If Len(header(12)) > 0 And Not LastMode = "CF-Ref" Then
                            Input_Val = CDbl(header(12))
                            header(12) = UnitConversion(Input_Val, UnitVal)
                        ElseIf LastMode = "CF-Ref" Then
                            header(12) = ""
                        End If

                        If Len(header(13)) > 0 And Not LastMode = "CF-Ref" Then
                            Input_Val = CDbl(header(13))
                            header(13) = UnitConversion(Input_Val, UnitVal)
                        ElseIf LastMode = "CF-Ref" Then
                            header(13) = ""
                        End If

                        ' Columns 3 and 9 to 13 are rounded to 4 places in metres, 3 in either
                        ' foot unit and 2 for unit code 3. Column 4 is rounded to 3 places in
                        ' metres and 2 otherwise. For unit code 3 and for empty cells, CDbl raises
                        ' an error, so the assignment is skipped and the cell keeps its text.
                        sAppend = ""
                        For count2 = 1 To 13
                            If count2 = 3 Or count2 = 9 Or count2 = 10 Or count2 = 11 Or count2 = 12 Or count2 = 13 Then
                                If UnitVal = 0 Then
                                    header(count2) = CStr(System.Math.Round(CDbl(header(count2)), 4))
                                Else
                                    If UnitVal < 3 Then
                                        header(count2) = CStr(System.Math.Round(CDbl(header(count2)), 3))
                                    Else
                                        header(count2) = CStr(System.Math.Round(CDbl(header(count2)), 2))
                                    End If
                                End If
                            ElseIf count2 = 4 Then
                                If UnitVal = 0 Then
                                    header(count2) = CStr(System.Math.Round(CDbl(header(count2)), 3))
                                Else
                                    header(count2) = CStr(System.Math.Round(CDbl(header(count2)), 2))
                                End If
                            End If
                            ' Every one of the 13 cells is followed by a tab, so each row ends
                            ' with a tab before its line break.
                            sAppend = sAppend & header(count2) & vbTab
                        Next count2
                        sAppend = sAppend & vbCrLf
                        Str_len = Len(sAppend)
                        FilePut(AsciiFl, sAppend, temp_Long)
                        temp_Long = temp_Long + Str_len
                    End If
                Loop
                ' Both files are closed and the cursor restored only when the read loop finishes.
                ' Each of the three early exits above returns before either file is opened.
                FileClose(FileNo)
                FileClose(AsciiFl)
                Me.Cursor = System.Windows.Forms.Cursors.Default
                MyMsg = MyMsg + "Export to Ascii File completed" + vbCr + vbLf
                rtbDataExport.Text = MyMsg

            Else
                Exit Sub
            End If


        Loop

    End Sub

End Class
