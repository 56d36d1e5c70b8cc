' Shared constants, global state and helper routines for the Data Loader tool: numbered message
' boxes, reports for trapped runtime file errors, writing the language INI file, and reading
' version fields from the tail of a loaded file. The Num* counts and the 1-based name and path
' arrays are shared state that Write_INI_File serialises as 40-character slots and fixed-width
' records. GetVersion_Instr works on a byte buffer and a size passed in, then closes the shared
' Filehandle and resets it to 0. Trap_err_Handler reads the pending Err object, so it is meant to
' be called from an On Error handler, as Write_INI_File does.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Compatibility

Module ModGeneral

    ''' <summary>
    ''' Number of description fields GetVersion_Instr fills, one for each row of its RevPtr table;
    ''' arrays declared with bound 6 have indices 0 to 6, so slots 1 to 6 take these fields.
    ''' </summary>
    Public Const No_File_Properties As Short = 6
    Public Const strFile As String = "ManufacturerConfirmation.doc"
    Public Const INI_FileName As String = "LanguageSetup.ini"
    Public Const INI_FileVersion As String = "Fileversion: 1.00"
    ''' <summary>
    ''' Width of each fixed slot in the INI file and of the short fixed char fields below; changing
    ''' it moves every offset in the file layout.
    ''' </summary>
    Public Const StrDefLength As Short = 40
    ''' <summary>
    ''' Worked example: 100 m gives 328.0833 with this factor and 328.08399 with the international
    ''' factor below, so the two constants are not interchangeable.
    ''' </summary>
    Public Const METER_TO_US_FEET As Double = 3.2808333333333333
    Public Const METER_TO_INT_FEET As Double = 3.2808399
    Public Const strVersion As String = "1.10"

    ''' <summary>
    ''' Shared handle that GetVersion_Instr closes and resets to 0 when it finishes.
    ''' </summary>
    Public Filehandle As Short
    Public FontLoadHandle As Short
    Public LayoutLoadHandle As Short
    Public FileLogHandle As Short
    ''' <summary>
    ''' Set again from FreeFile on each call to Write_INI_File.
    ''' </summary>
    Public INI_FileHandle As Short

    Public FontData() As Byte
    Public LayoutData() As Byte


    ''' <summary>
    ''' A bound of 6 gives 7 elements, indices 0 to 6, matching the 1-based use with
    ''' No_File_Properties = 6.
    ''' </summary>
    Public Font_Array(6) As String
    Public Layout_Array(6) As String
    Public FontLoad_Array(6) As String
    Public LayoutLoad_Array(6) As String
    Public ArrayNum As Short
    ''' <summary>
    ''' A FixedLengthString pads short values with spaces and cuts long ones, so Value always has 40
    ''' characters.
    ''' </summary>
    Public strInputValue As New VB6.FixedLengthString(StrDefLength)


    Public Structure Download_Type
        Dim Filename As String
        Dim Filesize As Integer
        Dim FileData() As Byte
    End Structure

    Public strucDownload As Download_Type
    Public NumLanguages As Short
    Public NumTypes As Short
    Public NumManufacturers As Short
    Public NumPaths As Short
    Public NumFirmwares As Short
    Public NumFirmwarePaths As Short
    ''' <summary>
    ''' Write_INI_File reads these arrays from index 1 up to the matching Num* count; it never
    ''' writes index 0.
    ''' </summary>
    Public strLanguages() As String
    Public strTypes() As String
    Public strManufacturers() As String
    Public strFirmwares() As String
    ''' <summary>
    ''' Write_INI_File writes records 1 to NumPaths of tpePath and records 1 to NumFirmwarePaths of
    ''' firmpath.
    ''' </summary>
    Public tpePath() As Font_Layout_Path
    Public firmpath() As Firmware_Path
    ''' <summary>
    ''' VBFixedString sets the width FilePut writes for each char field, so one record is 3 x 40 +
    ''' 255 = 375 characters; MarshalAs gives the same widths when the structure is marshalled.
    ''' </summary>
    Structure Font_Layout_Path
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=StrDefLength), VBFixedString(StrDefLength)> Public strManufacturers() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=StrDefLength), VBFixedString(StrDefLength)> Public strLanguages() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=StrDefLength), VBFixedString(StrDefLength)> Public strTypes() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=255), VBFixedString(255)> Public strPath() As Char
    End Structure
    ''' <summary>
    ''' Same fixed-width scheme: 40 + 255 = 295 characters per record.
    ''' </summary>
    Structure Firmware_Path
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=StrDefLength), VBFixedString(StrDefLength)> Public strFirmwares() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=255), VBFixedString(255)> Public strPath() As Char
    End Structure
    ''' <summary>
    ''' Field order and Short types follow the Win32 SYSTEMTIME layout, so the fields must not be
    ''' reordered.
    ''' </summary>
    Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short 'always 0 sun to 6 sat 
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure
    Public DownloadFonts As Short
    Public DownloadItem As String
    Public DownloadCancel As Short
    Public KeyInvalid As Short
    Public CodeResult As Integer
    Public IsPlus As Short
    Public InstrPlus As Short
    Public USBConnect As Short
    ''' <summary>
    ''' A bound of 30 gives 31 entries, indices 0 to 30.
    ''' </summary>
    Public LanguageSelection(30) As LanguageType

    ''' <summary>
    ''' The two text fields have fixed widths of 30 and 20 characters for file writing and
    ''' marshalling.
    ''' </summary>
    Structure EventType
        Dim EventNr As Short
        Dim Eventtime As SYSTEMTIME
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=30), VBFixedString(30)> Public EventTxt1() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20), VBFixedString(20)> Public EventTxt2() As Char
    End Structure

    Public Structure LanguageType
        Public intIndex As Integer                    'number of the language file
        Public strLanguage As String              'language name
    End Structure
    ''' <summary>
    ''' Maps a numeric code to a fixed exclamation message box; msg is used only where the text
    ''' names a serial number or instrument.
    ''' </summary>
    Public Function Errorhandler(ByRef Error_Renamed As Short, ByRef msg As String) As Short

        Dim intErrormsg As Short
        ' There is no Case Else, so a code outside 0 to 56 shows nothing and the function returns
        ' 0.
        Select Case Error_Renamed
            Case 0
                intErrormsg = MsgBox("New Log File created", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 1
                intErrormsg = MsgBox("No File specified" & vbCrLf & vbCrLf & "Please open a file first in order to proceed!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 2
                intErrormsg = MsgBox("Required Device Driver is nor Found or Wrong Address specified" & vbCrLf & vbCrLf & "Please check the Device Driver and its Address!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 3
                intErrormsg = MsgBox("Specification File is corrupted!" & vbCrLf & vbCrLf & "Please load a different File", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 4
                intErrormsg = MsgBox("File Handling Error Detected!" & vbCrLf & vbCrLf & "Please check the existence of the File", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 5
                intErrormsg = MsgBox("Ini File does not exist or is corrupted !" & vbCrLf & vbCrLf & "Please create new ini-file by specifying set-up parameters!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 6
                intErrormsg = MsgBox("Useraccess Administration is corrupted or missing!" & vbCrLf & vbCrLf & "Inform System administrator immediately!!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 7
                intErrormsg = MsgBox("Access Denied!" & vbCrLf & vbCrLf & " ", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 8
                intErrormsg = MsgBox("Retyping of New Password not correct!" & vbCrLf & vbCrLf & "No changes to Password made! ", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 9
                intErrormsg = MsgBox("Actual Value is not a number!" & vbCrLf & vbCrLf & "Please enter a valid number! ", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 10
                intErrormsg = MsgBox("Rate out of bounds!" & vbCrLf & vbCrLf & "Rate must be within Range [0.5 <= x <= 25000]" & vbCrLf & vbCrLf & "Please enter a valid number! ", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 11
                intErrormsg = MsgBox("One of the Parameters is not a number!" & vbCrLf & vbCrLf & "Please enter a valid number! ", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 12
                intErrormsg = MsgBox("No Measurement data Available" & vbCrLf & vbCrLf & "Please open a Measurement file and Analysis Calculator first! ", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 13
                intErrormsg = MsgBox("You specified a non valid Password Entry: Please enter a text string for your Password", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 14
                intErrormsg = MsgBox("Can only delete last Item in the list!" & vbCrLf & vbCrLf & "Action denied!" & vbCrLf & vbCrLf, MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 15
                intErrormsg = MsgBox("Selection Not Compatible with Instrument Type!" & vbCrLf & vbCrLf & "Action denied!" & vbCrLf & vbCrLf, MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 16
                intErrormsg = MsgBox("Warning Instrument Type Not Defined!" & vbCrLf & vbCrLf & "Please Set the Instrument Type!" & vbCrLf & vbCrLf, MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 17
                intErrormsg = MsgBox("Serial number, Product name or Material Number Not Defined!" & vbCrLf & vbCrLf & "Printing Not Allowed!" & vbCrLf & vbCrLf, MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 18
                intErrormsg = MsgBox("Settings are saved!" & vbCrLf & vbCrLf & "Reconnecting Instrument for Verification!" & vbCrLf & vbCrLf, MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 19
                intErrormsg = MsgBox("Instrument name already set!" & vbCrLf & vbCrLf & "Continue with Updating the Units!" & vbCrLf & vbCrLf, MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 20
                intErrormsg = MsgBox("Units have not been set!" & vbCrLf & vbCrLf & "Updating Aborted!" & vbCrLf & vbCrLf, MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 21
                intErrormsg = MsgBox("USB Connection not valid" & vbCrLf & vbCrLf & "Please Connect USB!" & vbCrLf & vbCrLf, MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 22
                intErrormsg = MsgBox("Selection Not Found!" & vbCrLf & vbCrLf & "Possibly Incompatible Types or Setup Specification Wrong!" & vbCrLf & vbCrLf, MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 23
                intErrormsg = MsgBox("No Download Option Selected!" & vbCrLf & vbCrLf & "Please Select Download Option!" & vbCrLf & vbCrLf, MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 24
                intErrormsg = MsgBox("The Maximum Value is LESSER than the Minimum Value!" & vbCrLf & vbCrLf & "Please correct Maximum or Minimum level", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 25
                intErrormsg = MsgBox("Error The Line Of Sight Inspection Failed!" & vbCrLf & vbCrLf & "Please correct the Line of Sight!", MsgBoxStyle.Exclamation, "Data Loader:")
            Case 26
                intErrormsg = MsgBox("Please Switch OFF & ON the Instrument!" & vbCrLf & vbCrLf & "If upgrading to Sprinter Plus, Wait for double Beeps and switch OFF & ON again" & vbCrLf & vbCrLf & "Wait for USB Connect and Press <OK> for filesystem cleanup!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 27
                intErrormsg = MsgBox("Please Select a Path Option Checkbox!" & vbCrLf & vbCrLf & "Command Aborted!", MsgBoxStyle.Exclamation, "Data Loader:")
            Case 28
                ' Codes 28, 30, 39, 40, 41 and 42 insert msg into the text; every other code
                ' ignores it.
                intErrormsg = MsgBox("Backup of Instrument " & msg & " was not found" & vbCrLf & vbCrLf & "Please check serial number & backup subdirectory", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 29
                intErrormsg = MsgBox("Please enter the serialnumber of the instrument" & vbCrLf & vbCrLf & "You can find the serialnumber on the label at the bottom of the telescope", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 30
                intErrormsg = MsgBox("Configuration of instrument " & msg & " has been reloaded! " & vbCrLf & vbCrLf & "Please switch the instrument OFF & ON and reconnect the USB", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 31
                intErrormsg = MsgBox("Invalid Path " & vbCrLf & vbCrLf & " path must be in a sub folder of the application path! ", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 32
                intErrormsg = MsgBox("Please switch OFF & ON your Instrument for the changes to take effect" & vbCrLf & vbCrLf & " Wait for the USB to connect before proceding! ", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 33
                intErrormsg = MsgBox("Please press OK upon reconnect of the USB", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 34
                intErrormsg = MsgBox("Serial Number is not valid!" & vbCrLf & vbCrLf & "Downloading aborted!" & vbCrLf & vbCrLf & "Try manual recovery of the instrument", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 35
                intErrormsg = MsgBox("Selected Font/Layout file type is not compatible with Firmware Version in the instrument" & vbCrLf & vbCrLf & "Downloading aborted!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 36
                intErrormsg = MsgBox("Downloading of Firmware Completed" & vbCrLf & vbCrLf & "Please remember to switch OFF/ON your instrument" & vbCrLf & vbCrLf & "prior to downloading of Fonts/Layouts!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 37
                intErrormsg = MsgBox("Invalid Release Code for this Instrument" & vbCrLf & vbCrLf & "Please try Again!" & vbCrLf & vbCrLf & "If problem persists, please contact your Dealer or Alrinor Service!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 38
                intErrormsg = MsgBox("Downloading of Sprinter+ Firmware in to" & vbCrLf & vbCrLf & "Standard Type instrument not released, loading aborted!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 39
                intErrormsg = MsgBox("Please enter the release code for instrument: " & msg, MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 40
                intErrormsg = MsgBox("instrument: " & msg & vbCrLf & vbCrLf & "could not be released!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 41
                intErrormsg = MsgBox("Reconfiguring Instrument: " & msg & vbCrLf & vbCrLf & "Please Wait!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 42
                intErrormsg = MsgBox("instrument: " & msg & vbCrLf & vbCrLf & "has already been released!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 43
                intErrormsg = MsgBox("Downloading of Sprinter Plus Firmware Completed", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 44
                intErrormsg = MsgBox("Please note that when downgrading, you need to correct the Point Reference ID", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 45
                intErrormsg = MsgBox("No valid Language selected, Please use the language selector to select a valid Language", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 46
                intErrormsg = MsgBox("No valid Staff Position selected, Please use the Staff position selector to select a position", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 47
                intErrormsg = MsgBox("Number of Measurements per Point should be in range [1,99], Please enter a number in this range", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 48
                intErrormsg = MsgBox("Function not implemented for non Sprinter Plus Instrument", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 49
                intErrormsg = MsgBox("Instrument is not a Sprinter 50/Sprinter150/Sprinter250" & vbCrLf & vbCrLf & "Instrument Cockpit not available", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 50
                intErrormsg = MsgBox("Communication with Instrument not successfull" & vbCrLf & vbCrLf & "Transaction cancelled", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 51
                intErrormsg = MsgBox("Setting of Instrument completed" & vbCrLf & vbCrLf & "Instrument can be switched off safely", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 52
                intErrormsg = MsgBox("Setting of Instrument failed", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 53
                intErrormsg = MsgBox("No Data Available to export", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 54
                intErrormsg = MsgBox("Function not available for this instrument type", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 55
                intErrormsg = MsgBox("For Japanese Unit Setting can only be [m]", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 56
                intErrormsg = MsgBox("No Contrast Setting, Please use the Contrast selector to select a valid Contrast", MsgBoxStyle.Exclamation, "Data Loader: ")

        End Select
        ' Every box here has only an OK button, so after a box is shown the result is
        ' MsgBoxResult.Ok (1); 0 means no box was shown.
        Errorhandler = intErrormsg
    End Function
    ''' <summary>
    ''' There is no As clause, so the result is returned as Object holding the MsgBoxResult; callers
    ''' must compare it against the button set of the case they asked for.
    ''' </summary>
    Public Function Error_OkCancel(ByRef Msg_nr As Short, ByRef msg As String)
        Select Case Msg_nr
            Case 0
                ' Yes/No with DefaultButton2, so pressing Enter picks No; cases 1 to 8 return OK
                ' or Cancel instead.
                Error_OkCancel = MsgBox("Overwrite existing file?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, "Data Loader: ")
            Case 1
                Error_OkCancel = MsgBox("File already exists!" & vbCrLf & vbCrLf & "Overwrite the existing File?", MsgBoxStyle.OkCancel, "Data Loader: ")
            Case 2
                Error_OkCancel = MsgBox("     Do You really want to leave this Sheet?    " & vbCrLf & vbCrLf & "     ALL THE CHANGES WILL BE LOST!", MsgBoxStyle.OkCancel, "Data Loader: ")
            Case 3
                Error_OkCancel = MsgBox("     Measurement File alreay Opened!!    " & vbCrLf & vbCrLf & "     Do You want to open a new file " & vbCrLf & vbCrLf & " (OK opens new File) !", MsgBoxStyle.OkCancel, "Data Loader: ")
            Case 4
                Error_OkCancel = MsgBox("     On-Line Excel File is already open!!   " & vbCrLf & vbCrLf & "  Changing this parameter will close the online Excel link !!   ", MsgBoxStyle.OkCancel, "Data Loader: ")
            Case 5
                Error_OkCancel = MsgBox("     Application is already running!!   " & vbCrLf & vbCrLf & "  Do you want to create an other instance?   ", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical, "Data Loader: ")
            Case 6
                Error_OkCancel = MsgBox("Warning ! The Line of Sight (LOS) of this instrument has not been checked!" & vbCrLf & vbCrLf & "Do you want to check it? ", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical + MsgBoxStyle.Question, "Data Loader: ")
            Case 7
                ' Cases 7 and 8 insert msg as the serial number; other cases ignore it.
                Error_OkCancel = MsgBox("Warning !" & vbCrLf & vbCrLf & "Instrument Serial Number: " & msg & vbCrLf & vbCrLf & "Do you really want to recover the configuration & calibration", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical + MsgBoxStyle.Question, "Data Loader: ")
            Case 8
                Error_OkCancel = MsgBox("Warning !" & vbCrLf & vbCrLf & "Instrument Serial Number: " & msg & vbCrLf & vbCrLf & "You have selected to downgrade from Sprinter Plus to Sprinter M" & vbCrLf & vbCrLf & "Please press OK to proceed", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical + MsgBoxStyle.Question, "Data Loader: ")
            ' Any other number, including negatives, gets this generic Yes/No question, again with
            ' No as the default.
            Case Else
                Error_OkCancel = MsgBox("Unidentified Problem!, Continue?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, "Data Loader: ")
        End Select

    End Function
    ''' <summary>
    ''' Reads Err.Number instead of taking an error value, so it must run while the error is still
    ''' pending, inside an On Error handler before Resume or Err.Clear; with no pending error the
    ''' number is 0 and the Case Else text appears.
    ''' </summary>
    Public Sub Trap_err_Handler(ByRef Filename As String)
        Dim error_number As Integer
        error_number = Err.Number
        ' Each case only shows a message; the error is neither cleared nor raised again, so the
        ' caller decides how to go on.
        Select Case error_number
            Case 54
                MsgBox("File has zero length while trying to read. " & Filename & ": not opened!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 3025
                MsgBox("can't open anymore files. " & Filename & ": not opened!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 3026
                MsgBox(" not enough space on disk.", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 3040
                MsgBox("Disk I/O error during read.", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 3043
                MsgBox("disk or network error.", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 3051
                MsgBox("could not open file: " & Filename, MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 3055
                MsgBox(Filename & ": not a valid filename!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case 5142
                MsgBox("Printer is not available!", MsgBoxStyle.Exclamation, "Data Loader: ")
            Case Else
                MsgBox("Error encountered while trying to open file, please retry.", MsgBoxStyle.Exclamation, "Data Loader: ")
        End Select
    End Sub

    ''' <summary>
    ''' Layout written: a 40-character version slot, CrLf, then for each section a 40-character
    ''' header slot, its items back to back, and a CrLf. The layout sections carry no trailing CrLf.
    ''' </summary>
    Public Sub Write_INI_File()

        Dim intOffset As Integer                                                            'Offset pointer to actual write position
        Dim I As Short
        Dim strTemp As New VB6.FixedLengthString(StrDefLength)              'Structure to allocatate elements for writing to INI file

        ' Any failure while opening or writing jumps to Err_Handler, which closes the file and
        ' reports the error.
        On Error GoTo Err_Handler
        ' ChDir alone does not switch the current drive, so ChDrive follows it and takes the drive
        ' letter from the same path; the relative INI_FileName then resolves inside the
        ' application folder.
        ChDir(My.Application.Info.DirectoryPath)                                        'Location of INI_File in the application folder
        ChDrive(My.Application.Info.DirectoryPath)
        INI_FileHandle = FreeFile()

        ' Binary mode does not shorten an existing file, so the old file is deleted first; else
        ' bytes beyond the last position written here would stay in place.
        If My.Computer.FileSystem.FileExists(INI_FileName) Then
            ' DeleteFile raises an error if the file is locked, which sends control to Err_Handler
            ' before FileOpen runs.
            My.Computer.FileSystem.DeleteFile(INI_FileName)
        End If
        ' In Binary mode FilePut writes strings with no length prefix, so each slot takes exactly
        ' its character count and the offsets below add up to plain positions.
        FileOpen(INI_FileHandle, INI_FileName, OpenMode.Binary)
        ' FilePut positions are 1-based.
        intOffset = 1
        strTemp.Value = INI_FileVersion                                                 'Define actual syntax to be written equal to actual offset value to be used
        FilePut(INI_FileHandle, strTemp.Value, intOffset)
        ' strTemp is 40 characters wide, so the version fills its slot and the offset moves by 40.
        intOffset = intOffset + Len(strTemp.Value)
        ' Worked offsets: the version fills positions 1 to 40, CrLf takes 41 and 42, the
        ' "[Languages]" slot starts at 43 and the first language at 83.
        FilePut(INI_FileHandle, vbCrLf, intOffset)
        intOffset = intOffset + Len(vbCrLf)

        strTemp.Value = "[Languages]"
        FilePut(INI_FileHandle, strTemp.Value, intOffset)
        intOffset = intOffset + Len(strTemp.Value)
        ' With NumLanguages = 0 the loop is skipped and the header slot is followed directly by
        ' the CrLf.
        For I = 1 To NumLanguages
            strTemp.Value = strLanguages(I)
            FilePut(INI_FileHandle, strTemp.Value, intOffset)
            intOffset = intOffset + Len(strTemp.Value)
        Next I
        FilePut(INI_FileHandle, vbCrLf, intOffset)
        intOffset = intOffset + Len(vbCrLf)

        strTemp.Value = "[Types]"
        FilePut(INI_FileHandle, strTemp.Value, intOffset)
        intOffset = intOffset + Len(strTemp.Value)
        For I = 1 To NumTypes
            strTemp.Value = strTypes(I)
            FilePut(INI_FileHandle, strTemp.Value, intOffset)
            intOffset = intOffset + Len(strTemp.Value)
        Next I
        FilePut(INI_FileHandle, vbCrLf, intOffset)
        intOffset = intOffset + Len(vbCrLf)

        strTemp.Value = "[Manufacturers]"
        FilePut(INI_FileHandle, strTemp.Value, intOffset)
        intOffset = intOffset + Len(strTemp.Value)
        For I = 1 To NumManufacturers
            ' The CrLf is added before the value is forced to 40 characters, so it sits right
            ' after the name and spaces fill the rest. A name of 38 characters or fewer keeps both
            ' CR and LF, a 39-character name keeps only CR, and a longer name keeps neither.
            strTemp.Value = strManufacturers(I) & vbCrLf
            FilePut(INI_FileHandle, strTemp.Value, intOffset)
            intOffset = intOffset + Len(strTemp.Value)
        Next I
        FilePut(INI_FileHandle, vbCrLf, intOffset)
        intOffset = intOffset + Len(vbCrLf)

        strTemp.Value = "[Firmware]"
        FilePut(INI_FileHandle, strTemp.Value, intOffset)
        intOffset = intOffset + Len(strTemp.Value)
        For I = 1 To NumFirmwares
            ' Same 40-character slot rule as the manufacturers: the CrLf stays only if the
            ' firmware name is short enough.
            strTemp.Value = strFirmwares(I) & vbCrLf
            FilePut(INI_FileHandle, strTemp.Value, intOffset)
            intOffset = intOffset + Len(strTemp.Value)
        Next I
        FilePut(INI_FileHandle, vbCrLf, intOffset)
        intOffset = intOffset + Len(vbCrLf)

        strTemp.Value = "[Firmware Paths]"
        FilePut(INI_FileHandle, strTemp.Value, intOffset)
        intOffset = intOffset + Len(strTemp.Value)
        For I = 1 To NumFirmwarePaths
            ' Whole records are written with their fields at VBFixedString widths, and the offset
            ' moves on by Len of the record so the next record starts right after it.
            FilePut(INI_FileHandle, firmpath(I), intOffset)
            intOffset = intOffset + Len(firmpath(I))
        Next I
        FilePut(INI_FileHandle, vbCrLf, intOffset)
        intOffset = intOffset + Len(vbCrLf)

        strTemp.Value = "[Layout Paths]"
        FilePut(INI_FileHandle, strTemp.Value, intOffset)
        intOffset = intOffset + Len(strTemp.Value)
        For I = 1 To NumPaths
            ' The layout path records close the file with no CrLf after the last record.
            FilePut(INI_FileHandle, tpePath(I), intOffset)
            intOffset = intOffset + Len(tpePath(I))
        Next I

        FileClose(INI_FileHandle)
        ' Keeps the normal path from falling into the handler and closing the file a second time.
        Exit Sub
Err_Handler:
        ' The file is closed first so the handle is released; Err.Number still holds the original
        ' error when Trap_err_Handler reads it.
        FileClose(INI_FileHandle)
        Trap_err_Handler(INI_FileName)
    End Sub
    ''' <summary>
    ''' Finds the last line feed (byte 10) near the end of FileData, starting 4 bytes before
    ''' Filesize, and turns the bytes from 3 past it to Filesize into a string. Six fixed substrings
    ''' of that string fill Descr_Array(1) to Descr_Array(6), which must have room up to index 6.
    ''' </summary>
    Public Function GetVersion_Instr(ByRef FileData() As Byte, ByRef Filesize As Integer, ByRef Descr_Array() As String) As Short

        Dim RevPtr(6, 2) As Short
        Dim I As Integer
        Dim DataVal As Byte
        Dim intPtr As Integer
        Dim Seq As Integer
        Dim LinFeedPtr As Integer
        Dim strTempVal As String
        'Initialize variables to be used 
        GetVersion_Instr = 0

        intPtr = Filesize - 4
        LinFeedPtr = intPtr
        ' This first read lets the loop be skipped at once when the byte at Filesize - 4 is
        ' already a line feed; LinFeedPtr then stays at that position.
        DataVal = FileData(LinFeedPtr)                                                  'Get pointer value to File

        Seq = 0
        ' Seq caps the backward scan at 100 reads, so a tail with no line feed stops the search
        ' instead of running to the start of the buffer.
        While DataVal <> 10 And Seq < 100
            ' The byte is read before the pointer moves down, so the loop ends with LinFeedPtr one
            ' below the line feed. Example: Filesize 200 and a line feed at 120 give LinFeedPtr =
            ' 119, so the string is built from indices 123 to 200.
            DataVal = FileData(LinFeedPtr)
            Seq = Seq + 1
            intPtr = intPtr - 1
            LinFeedPtr = intPtr
        End While

        strTempVal = ""
        For I = LinFeedPtr + 4 To Filesize
            ' Chr turns each byte into a character using the system ANSI code page.
            strTempVal = strTempVal & Chr(FileData(I))
        Next I
        'Define start positions and length of the sub structures

        RevPtr(1, 1) = 10
        RevPtr(1, 2) = 5

        RevPtr(2, 1) = 15
        RevPtr(2, 2) = 6

        RevPtr(3, 1) = 21
        RevPtr(3, 2) = 8

        RevPtr(4, 1) = 29
        RevPtr(4, 2) = 20

        RevPtr(5, 1) = 49
        RevPtr(5, 2) = 3

        RevPtr(6, 1) = 52
        RevPtr(6, 2) = 15

        'Fill Out all array's  

        For I = 1 To No_File_Properties
            ' Mid returns a shorter or empty string when the tail is shorter than the field's end,
            ' so a short tail gives truncated or empty fields and raises no error.
            Descr_Array(I) = Mid(strTempVal, RevPtr(I, 1), RevPtr(I, 2))        'String provides Instrument Type to Change GUI accordingly
        Next I

        ' Closes the module-level Filehandle, not a handle opened here, and resets it to 0 so the
        ' closed handle is not reused by mistake.
        FileClose(Filehandle)
        Filehandle = 0

        ' There is no error handler, so any failure raises an exception to the caller; a normal
        ' return always gives 1, and the earlier 0 never reaches the caller.
        GetVersion_Instr = 1
    End Function


End Module
