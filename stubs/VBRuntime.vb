' Stand-ins for two members of Visual Basic's run-time library that fail under Mono, compiled into the
' program so that its calls reach them; each passes what Mono can do on to the real member.
Module ModVBRuntime
    ''' <summary>
    ''' Mono's ChDrive raises for a path without a drive letter: a drive is passed on, and a path
    ''' without one changes nothing.
    ''' </summary>
    Public Sub ChDrive(ByVal Drive As String)
        If Drive Like "[A-Za-z]:*" Then Microsoft.VisualBasic.FileSystem.ChDrive(Drive)
    End Sub

    ''' <summary>
    ''' Mono's FileGet raises where a byte array reaches past the end of the file: the bytes that are
    ''' there are read, and the rest of the array stays as it was.
    ''' </summary>
    Public Sub FileGet(ByVal FileNumber As Integer, ByRef Value() As Byte, ByVal RecordNumber As Long)
        Dim Part(CInt(Math.Min(Value.Length, Math.Max(LOF(FileNumber) - RecordNumber + 1, 0))) - 1) As Byte
        If Part.Length > 0 Then Microsoft.VisualBasic.FileSystem.FileGet(FileNumber, Part, RecordNumber)
        Array.Copy(Part, Value, Part.Length)
    End Sub
End Module
