Module ModUSB

    ''' <summary>
    ''' Identity of the connected instrument, as InitInstrument read it. Empty while none is connected.
    ''' </summary>
    Public gstrSerNo As String
    Public gstrProdType As String
    Public gstrProdName As String
    Public gstrFWversion As String
    ''' <summary>
    ''' Identity of the previous instrument, written back to one that connects without a serial number.
    ''' </summary>
    Public backupstrSerNo As String
    Public backupstrProdType As String
    Public backupstrProdName As String
    Public backupstrFWversion As String
    ''' <summary>
    ''' True once InitInstrument has opened the driver, until CloseUSB.
    ''' </summary>
    Public gblnInit As Boolean

    '------------------------------------------------------
    ' Instrument driver. Every call returns 0 on success, but for the file size and the file read,
    ' which return a byte count. File names and buffers are passed as their first byte.
    '------------------------------------------------------
    Public Declare Function USBOpen Lib "LevelUSB.dll" () As Integer
    Public Declare Function CloseUSB Lib "LevelUSB.dll" () As Integer
    ''' <summary>
    ''' Identity reads write the text and a zero byte, at most 21 bytes.
    ''' </summary>
    Public Declare Function USBGetSerialNo Lib "LevelUSB.dll" (ByRef Buffer As Byte) As Integer
    Public Declare Function USBGetProductType Lib "LevelUSB.dll" (ByRef Buffer As Byte) As Integer
    Public Declare Function USBGetProductName Lib "LevelUSB.dll" (ByRef Buffer As Byte) As Integer
    Public Declare Function USBGetFirmwareVersion Lib "LevelUSB.dll" (ByRef Buffer As Byte) As Integer
    ''' <summary>
    ''' Identity writes take 12 bytes of name, 8 of type and 8 of serial number.
    ''' </summary>
    Public Declare Function USBSetProductName Lib "LevelUSB.dll" (ByRef Buffer As Byte) As Integer
    Public Declare Function USBSetProductType Lib "LevelUSB.dll" (ByRef Buffer As Byte) As Integer
    Public Declare Function USBSetSerialNo Lib "LevelUSB.dll" (ByRef Buffer As Byte) As Integer
    Public Declare Function USBGetUnit Lib "LevelUSB.dll" (ByRef Unit As Integer) As Integer
    Public Declare Function USBSetUnit Lib "LevelUSB.dll" (ByVal Unit As Integer) As Integer
    Public Declare Function USBGetRounding Lib "LevelUSB.dll" (ByRef Rounding As Integer) As Integer
    Public Declare Function USBSetRounding Lib "LevelUSB.dll" (ByVal Rounding As Integer) As Integer
    Public Declare Function USBGetAverageNr Lib "LevelUSB.dll" (ByRef AverageNr As Integer) As Integer
    Public Declare Function USBSetAverageNr Lib "LevelUSB.dll" (ByVal AverageNr As Integer) As Integer
    Public Declare Function USBGetInverseStaff Lib "LevelUSB.dll" (ByRef StaffPos As Integer) As Integer
    Public Declare Function USBSetInverseStaff Lib "LevelUSB.dll" (ByVal StaffPos As Integer) As Integer
    Public Declare Function USBGetLanguage Lib "LevelUSB.dll" (ByRef Language As Integer) As Integer
    Public Declare Function USBSetLanguage Lib "LevelUSB.dll" (ByVal Language As Integer) As Integer
    Public Declare Function USBGetContrast Lib "LevelUSB.dll" (ByRef Contrast As Integer) As Integer
    Public Declare Function USBSetContrast Lib "LevelUSB.dll" (ByVal Contrast As Integer) As Integer
    Public Declare Function USBSaveSettings Lib "LevelUSB.dll" () As Integer
    Public Declare Function USBGetFileSize Lib "LevelUSB.dll" (ByRef FileName As Byte) As Integer
    Public Declare Function USBGetFile Lib "LevelUSB.dll" (ByRef FileName As Byte, ByRef FileData As Byte, ByVal FileSize As Integer) As Integer
    ''' <summary>
    ''' Sends one frame: a 4-byte length of name and data, the 12-byte name, then the data.
    ''' </summary>
    Public Declare Function USBPutFile Lib "LevelUSB.dll" (ByRef Frame As Byte, ByVal FrameSize As Integer) As Integer
    Public Declare Function USBGetReleasedFlag Lib "LevelUSB.dll" (ByRef Released As Integer) As Integer
    Public Declare Function USBCompareCode Lib "LevelUSB.dll" (ByVal Code As Integer) As Integer
    Public Declare Function GetKey Lib "LevelUSB.dll" (ByVal SerialNo As Integer, ByRef Code As Integer) As Short

    ''' <summary>
    ''' Opens the driver and reads the instrument's identity into the globals. Returns 1 and sets
    ''' gblnInit, or returns 0 and leaves gblnInit False where no instrument answers.
    ''' </summary>
    Public Function InitInstrument() As Short
        Dim Buffer(20) As Byte

        InitInstrument = 0
        gblnInit = False
        If USBOpen() <> 0 Then Exit Function

        USBGetSerialNo(Buffer(0))
        gstrSerNo = BufferText(Buffer)
        USBGetProductType(Buffer(0))
        gstrProdType = BufferText(Buffer)
        USBGetProductName(Buffer(0))
        gstrProdName = BufferText(Buffer)
        USBGetFirmwareVersion(Buffer(0))
        gstrFWversion = BufferText(Buffer)

        gblnInit = True
        InitInstrument = 1
    End Function

    ''' <summary>
    ''' The text in a buffer up to its first zero byte. The buffer is cleared for the next read.
    ''' </summary>
    Private Function BufferText(ByRef Buffer() As Byte) As String
        Dim I As Short

        BufferText = ""
        For I = 0 To UBound(Buffer)
            If Buffer(I) = 0 Then Exit For
            BufferText = BufferText & Chr(Buffer(I))
        Next I
        Array.Clear(Buffer, 0, Buffer.Length)
    End Function

End Module
