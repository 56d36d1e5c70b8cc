Imports System.IO
Imports System.Windows.Forms
Imports Data_Loader
Imports Xunit

Public Class MenuTests
    ''' <summary>
    ''' The recovery finds a backup in a folder named after the serial inside the program's folder,
    ''' which is where NewBackup lays it out.
    ''' </summary>
    Private Shared ReadOnly Backups As String = Data_Loader.My.MyProject.Application.Info.DirectoryPath

    Private Shared Sub Recover(ByVal Form As frmMain, ByVal SerialNo As String, ParamArray ByVal Messages() As String)
        ' A recovery goes in this order: the serial prompt, then the recovery dialog with the
        ' serial typed and Recover clicked, then each expected message, and last Close, because
        ' the dialog stays open after a recovery.
        Dim Steps As Script = New Script().Answer("Please enter the serialnumber of the instrument").Dialog("frmManualRecovery",
            Sub(Dialog)
                DirectCast(Dialog, frmManualRecovery).txtSerialNo.Text = SerialNo
                ClickButton(Dialog, "Recover")
            End Sub)
        For Each Message As String In Messages
            Steps.Answer(Message)
        Next Message
        Steps.Dialog("frmManualRecovery", Sub(Dialog) ClickButton(Dialog, "Close")).Run(AddressOf Form._mnuManualRecovery_0.PerformClick)
    End Sub

    ''' <summary>
    ''' The backup of the sample instrument, made anew: E_CONFIG.TXT and, where given, SETTINGS.BHB.
    ''' </summary>
    Private Shared Function NewBackup(Optional ByVal Settings() As Byte = Nothing) As String
        Dim Backup As String = Path.Combine(Backups, "12345678")
        ' Removing an older backup first means that a test giving no settings really has no
        ' SETTINGS.BHB.
        If Directory.Exists(Backup) Then Directory.Delete(Backup, True)
        Directory.CreateDirectory(Backup)
        If Settings IsNot Nothing Then File.WriteAllBytes(Path.Combine(Backup, "SETTINGS.BHB"), Settings)
        ' E_CONFIG.TXT is always written, so a backup made without settings differs from a
        ' complete one only by SETTINGS.BHB.
        File.WriteAllText(Path.Combine(Backup, "E_CONFIG.TXT"), "CONFIG=1" & vbCrLf)
        Return Backup
    End Function

    Private Shared Function TypeCode(ByVal Code As String) As Action(Of Form)
        Return Sub(Dialog)
                   DirectCast(Dialog, frmCodeKey).txtKeyCode.Text = Code
                   ' An empty code cancels the dialog; any other code is confirmed with OK.
                   ClickButton(Dialog, If(Code = "", "Cancel", "OK"))
               End Sub
    End Function

    <Fact>
    Public Sub MenuItemsOpenTheirDialogs()
        NewInstrument()
        WithMainForm(Sub(Form)
                         ' Before Connect, the menu stops at the connection check and opens no
                         ' dialog.
                         Call New Script().Answer("USB Connection not valid").Run(AddressOf Form._mnuManualRecovery_0.PerformClick)
                         Connect(Form)
                         Call New Script().Answer("Please enter the serialnumber").Dialog("frmManualRecovery", Sub(Dialog) ClickButton(Dialog, "Close")).Run(AddressOf Form._mnuManualRecovery_0.PerformClick)
                         ' The prompt names the connected instrument's serial, and the empty code
                         ' then cancels.
                         Call New Script().Answer("Please enter the release code for instrument: 12345678").Dialog("frmCodeKey", TypeCode("")).Run(AddressOf Form._mnuReleaseInstrument_0.PerformClick)
                     End Sub)
    End Sub

    <Fact>
    Public Sub RecoverSendsTheBackupToTheInstrument()
        Dim Instrument As String = NewInstrument()
        Dim Settings(299) As Byte
        ' A fixed seed gives the same 300 bytes on every run, so any byte lost or changed on the
        ' way shows in the comparison.
        Call New Random(1).NextBytes(Settings)
        Dim Backup As String = NewBackup(Settings)
        WithMainForm(Sub(Form)
                         Connect(Form)
                         Recover(Form, "12345678", "Warning !", "Configuration of instrument 12345678 has been reloaded!")
                     End Sub)
        ' The backup is removed before asserting, so a failing assertion does not leave it behind.
        Directory.Delete(Backup, True)
        Assert.Equal(Settings, File.ReadAllBytes(Path.Combine(Instrument, "SETTINGS.BHB")))
        Assert.Equal("CONFIG=1" & vbCrLf, File.ReadAllText(Path.Combine(Instrument, "E_CONFIG.TXT")))
    End Sub

    <Fact>
    Public Sub RecoverNeedsANumberWithABackup()
        Dim Instrument As String = NewInstrument()
        Dim Backup As String = NewBackup()
        WithMainForm(Sub(Form)
                         Connect(Form)
                         ' 12AB fails the number check before any lookup, and 99999999 has no
                         ' backup folder. 12345678 has a folder, but without SETTINGS.BHB it also
                         ' counts as not found, and neither file reaches the instrument.
                         Recover(Form, "12AB", "Actual Value is not a number!")
                         Recover(Form, "99999999", "Warning !", "Backup of Instrument 99999999 was not found")
                         Recover(Form, "12345678", "Warning !", "Backup of Instrument 12345678 was not found")
                     End Sub)
        Directory.Delete(Backup, True)
        Assert.False(File.Exists(Path.Combine(Instrument, "SETTINGS.BHB")))
        Assert.False(File.Exists(Path.Combine(Instrument, "E_CONFIG.TXT")))
    End Sub

    <Fact>
    Public Sub RecoverStopsAtAFileTheInstrumentRefuses()
        Dim Instrument As String = NewInstrument()
        Dim Backup As String = NewBackup({1, 2, 3})
        ' A folder where the instrument would store a file makes it refuse that file.
        Directory.CreateDirectory(Path.Combine(Instrument, "SETTINGS.BHB"))
        WithMainForm(Sub(Form)
                         Connect(Form)
                         ' SETTINGS.BHB is sent first: once the instrument refuses it, the
                         ' recovery stops and E_CONFIG.TXT is never written.
                         Recover(Form, "12345678", "Warning !", "Communication with Instrument not successfull")
                         Assert.False(File.Exists(Path.Combine(Instrument, "E_CONFIG.TXT")))
                         Directory.Delete(Path.Combine(Instrument, "SETTINGS.BHB"))
                         ' Blocking E_CONFIG.TXT instead lets SETTINGS.BHB through, so its three
                         ' bytes are on the instrument at the end even though the recovery fails.
                         Directory.CreateDirectory(Path.Combine(Instrument, "E_CONFIG.TXT"))
                         Recover(Form, "12345678", "Warning !", "Communication with Instrument not successfull")
                     End Sub)
        Directory.Delete(Backup, True)
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, File.ReadAllBytes(Path.Combine(Instrument, "SETTINGS.BHB")))
    End Sub

    <Fact>
    Public Sub NoCodeReleasesTheInstrument()
        Dim Instrument As String = NewInstrument()
        WithMainForm(Sub(Form)
                         Connect(Form)
                         ' A wrong code and a non-number each bring the dialog back after their
                         ' message, and the empty code, which clicks Cancel, ends the loop.
                         Call New Script().Answer("Please enter the release code").Dialog("frmCodeKey", TypeCode("4711")).
                             Answer("Invalid Release Code for this Instrument").Dialog("frmCodeKey", TypeCode("abc")).
                             Answer("Actual Value is not a number!").Dialog("frmCodeKey", TypeCode("")).Run(AddressOf Form._mnuReleaseInstrument_0.PerformClick)
                         ' Still not released, so the code is asked for again.
                         Call New Script().Answer("Please enter the release code").Dialog("frmCodeKey", TypeCode("")).Run(AddressOf Form._mnuReleaseInstrument_0.PerformClick)
                     End Sub)
        ' No code was accepted, so the instrument keeps Released=0.
        Assert.Contains("Released=0", Saved(Instrument))
    End Sub

    <Fact>
    Public Sub ReleasedInstrumentIsNotAskedForACode()
        NewInstrument("Released=1")
        WithMainForm(Sub(Form)
                         Connect(Form)
                         ' With Released=1 only this message appears, and the script has no dialog
                         ' step for a code.
                         Call New Script().Answer("instrument: 12345678" & vbCrLf & vbCrLf & "has already been released!").Run(AddressOf Form._mnuReleaseInstrument_0.PerformClick)
                     End Sub)
    End Sub
End Class
