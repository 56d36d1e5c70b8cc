Imports Microsoft.VisualBasic.Compatibility

Module modPubVariables
    Public glngColOff As Integer
    Public glngStartPix As Integer
    Public dblOptScale As Double
    Public dblOptOff As Double
    Public dblPixOff As Double
    Public gintLen As Short
    Public gblnOK As Boolean
    Public gblnR232 As Boolean

    Public gMenu As Short
    Public gDir As String

    ''' <summary>
    ''' Arc seconds per radian (180 × 3600 / π), so 1 mrad is about 206.3 arc seconds.
    ''' </summary>
    Public Const rad2sec As Double = 206264.80648278826
    Public gPass As String
    ''' <summary>
    ''' ANSI Win32 call. The caller must fill lpReturnedString to nSize characters beforehand, and
    ''' the return value is the number of characters copied.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    '------------------------------------------------------
    ' Global variables & types for Datalogger function
    '------------------------------------------------------

    ' input data arrays
    Public gintImage(1280) As Short

    ' Global variables for badness elimination
    Public Const Array_Nr As Short = 10

    'MenuIDS
    '1=Info
    '2=Test Datalogger
    '3=Test R32
    '4=Setup
    '5=Config
    '6=Read CC Config

    'Global Variables to be written to config file
    Public Fileversion As Single 'this variable is the latest fileversion for all future additions
    Public Far_Height_Ref As Single
    Public Far_Height_Tol As Single
    Public Near_Height_Ref As Single
    Public Near_Height_Tol As Single
    Public Far_Distance_Ref As Single
    Public Far_Distance_Tol As Single
    Public Near_Distance_Ref As Single
    Public Near_Distance_Tol As Single
    Public Sprinter_Height_Ref As Single
    Public Sprinter_Height_Tol As Single
    Public Sprinter_Distance_Ref As Single
    Public Sprinter_Distance_Tol As Single
    Structure CC_Status
        Dim LOS_Status As Short
        Dim Loading_Status As Short
        Dim Config_Status As Short
    End Structure
    ''' <summary>
    ''' Always exactly 50 characters, so the password takes a fixed-width slot in the saved file.
    ''' </summary>
    Public ScreenPassword As New VB6.FixedLengthString(50) '50 is the maximum password length
    ' select storage directory for configfile
    Public strStorageDirectory As New VB6.FixedLengthString(200)
    ''' <summary>
    ''' Each version field is always 20 characters wide, which keeps later file offsets constant.
    ''' </summary>
    Public Standard_Product_Version As New VB6.FixedLengthString(20)
    Public Variant_Product_Version As New VB6.FixedLengthString(20)
    Public Standard_FW_Version As New VB6.FixedLengthString(20)
    Public Variant_FW_Version As New VB6.FixedLengthString(20)
    Public OpticalLOS As Single
    Public SettingAccuracy As Single
    ''' <summary>
    ''' SaveIni does not write this, so it is not part of the saved file.
    ''' </summary>
    Public Outgoing_Status As CC_Status

    Public FileIniHandle As Short
    Public Version As String
    Public Filename As String

    Public Sub SaveIniFile(ByRef Filename As String)
        'This file will open the file and write the global parameters defined in modPubVariables module
        'Check if the configfile is already open
        If FileIniHandle = 0 Then

            ' *** Assign file number
            Dim NewHandle As Short = FreeFile()

            ' *** Open file for binary read/write access; the number is kept only once it is open
            FileOpen(NewHandle, Filename, OpenMode.Binary, OpenAccess.ReadWrite)
            FileIniHandle = NewHandle
        End If

        ' Only the write and close are trapped, so an error from FileOpen reaches the caller.
        On Error GoTo Trap_err

        SaveIni(FileIniHandle)

        ' Zeroing the handle after closing makes the next call open the file again.
        FileClose(FileIniHandle)
        'file closed, handle deleted
        FileIniHandle = 0

        Exit Sub
Trap_err:
        Call Trap_err_Handler(Filename)


    End Sub
    ''' <summary>
    ''' The field order here is the file format, so inserting or resizing a field moves every later
    ''' offset. FilePut overwrites in place and does not shorten a longer existing file.
    ''' </summary>
    Public Sub SaveIni(ByRef Filehandle As Short)
        'Write Fileversion variable

        Dim NumBytes As Integer
        Dim i As Short

        ' Positions are 1-based. Fifteen 4-byte Singles fill positions 1 to 60.
        NumBytes = 1
        FilePut(Filehandle, Fileversion, NumBytes)
        NumBytes = NumBytes + Len(Fileversion)
        'Write global variables
        FilePut(Filehandle, Far_Height_Ref, NumBytes)
        NumBytes = NumBytes + Len(Far_Height_Ref)
        FilePut(Filehandle, Far_Height_Tol, NumBytes)
        NumBytes = NumBytes + Len(Far_Height_Tol)

        FilePut(Filehandle, Near_Height_Ref, NumBytes)
        NumBytes = NumBytes + Len(Near_Height_Ref)
        FilePut(Filehandle, Near_Height_Tol, NumBytes)
        NumBytes = NumBytes + Len(Near_Height_Tol)

        FilePut(Filehandle, Far_Distance_Ref, NumBytes)
        NumBytes = NumBytes + Len(Far_Distance_Ref)
        FilePut(Filehandle, Far_Distance_Tol, NumBytes)
        NumBytes = NumBytes + Len(Far_Distance_Tol)

        FilePut(Filehandle, Near_Distance_Ref, NumBytes)
        NumBytes = NumBytes + Len(Near_Distance_Ref)
        FilePut(Filehandle, Near_Distance_Tol, NumBytes)
        NumBytes = NumBytes + Len(Near_Distance_Tol)

        FilePut(Filehandle, Sprinter_Height_Ref, NumBytes)
        NumBytes = NumBytes + Len(Sprinter_Height_Ref)
        FilePut(Filehandle, Sprinter_Height_Tol, NumBytes)
        NumBytes = NumBytes + Len(Sprinter_Height_Tol)

        FilePut(Filehandle, Sprinter_Distance_Ref, NumBytes)
        NumBytes = NumBytes + Len(Sprinter_Distance_Ref)
        FilePut(Filehandle, Sprinter_Distance_Tol, NumBytes)
        NumBytes = NumBytes + Len(Sprinter_Distance_Tol)

        FilePut(Filehandle, OpticalLOS, NumBytes)
        NumBytes = NumBytes + Len(OpticalLOS)
        FilePut(Filehandle, SettingAccuracy, NumBytes)
        NumBytes = NumBytes + Len(SettingAccuracy)
        ' Strings start at position 61 and advance by their fixed lengths (50, 200, then 20 four
        ' times), ending at 391.
        FilePut(Filehandle, ScreenPassword.Value, NumBytes, False)
        NumBytes = NumBytes + Len(ScreenPassword.Value)
        FilePut(Filehandle, strStorageDirectory.Value, NumBytes, False)
        NumBytes = NumBytes + Len(strStorageDirectory.Value)
        FilePut(Filehandle, Standard_Product_Version.Value, NumBytes, False)
        NumBytes = NumBytes + Len(Standard_Product_Version.Value)
        FilePut(Filehandle, Variant_Product_Version.Value, NumBytes, False)
        NumBytes = NumBytes + Len(Variant_Product_Version.Value)
        FilePut(Filehandle, Standard_FW_Version.Value, NumBytes, False)
        NumBytes = NumBytes + Len(Standard_FW_Version.Value)
        FilePut(Filehandle, Variant_FW_Version.Value, NumBytes, False)
        NumBytes = NumBytes + Len(Variant_FW_Version.Value)

        Dim dummy As Short

        dummy = 0
        'bacause of the open source version only setting accuracy is used as variable, the rest are dummies
        For i = 0 To Array_Nr - 1

            ' Array_Nr zero Shorts of 2 positions each fill 391 to 410 when Array_Nr is 10.
            FilePut(Filehandle, dummy, NumBytes)
            NumBytes = NumBytes + Len(dummy)

        Next i

        Dim dummy2 As Integer

        ' The trailer stores its own start position (411 with these sizes), so its value changes
        ' whenever any earlier field does.
        dummy2 = NumBytes
        FilePut(Filehandle, dummy2, NumBytes)
        NumBytes = NumBytes + Len(dummy2)

    End Sub

End Module
