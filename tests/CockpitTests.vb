Imports Data_Loader
Imports Xunit

''' <summary>
''' Each test opens the main form on a newly made instrument and drives it as a user would. The
''' assertions expect Saved to hold one key=value per line, separated by line feeds.
''' </summary>
Public Class CockpitTests
    ''' <summary>
    ''' The message that a finished update shows; the scripts below answer it after any warning the
    ''' update raises first.
    ''' </summary>
    Private Const Completed As String = "Setting of Instrument completed"

    <Fact>
    Public Sub UpdateSendsTheSettingsAndAReconnectShowsThem()
        Dim Instrument As String = NewInstrument()
        WithMainForm(Sub(Form)
                         Connect(Form)
                         ' The choices map to stored values as the assertion below expects: unit
                         ' option 2 gives Unit=2, rounding entry 1 gives Rounding=4, staff entry 1
                         ' gives InverseStaff=1 and German gives Language=2.
                         Form._optUnit_2.Checked = True
                         Form.cboLanguageSelect.SelectedIndex = Form.cboLanguageSelect.FindStringExact("German")
                         Form.cboStaffPosition.SelectedIndex = 1
                         Form.cboRounding.SelectedIndex = 1
                         Form.txtAverageNo.Text = "25"
                         Form.cboContrast.SelectedIndex = Form.cboContrast.FindStringExact("70")
                         Call New Script().Answer(Completed).Run(AddressOf Form.cmdUpdateInstrument.PerformClick)
                         ' Contains matches the whole block, so the keys must be written in
                         ' exactly this order with nothing between them.
                         Assert.Contains("Unit=2" & vbLf & "Rounding=4" & vbLf & "AverageNr=25" & vbLf & "InverseStaff=1" & vbLf & "Language=2" & vbLf & "Contrast=70", Saved(Instrument))

                         ' Moving to the next instrument clears the form, so the second Connect
                         ' can only show these values if it reads them back from the instrument.
                         Form.cmdNextInstrument.PerformClick()
                         Connect(Form)
                         Assert.True(Form._optUnit_2.Checked)
                         Assert.Equal("German", Form.cboLanguageSelect.Text)
                         Assert.Equal(1, Form.cboStaffPosition.SelectedIndex)
                         Assert.Equal(1, Form.cboRounding.SelectedIndex)
                         Assert.Equal("25", Form.txtAverageNo.Text)
                         Assert.Equal("70", Form.cboContrast.Text)
                     End Sub)
    End Sub

    <Fact>
    Public Sub NextInstrumentClearsTheWindow()
        ' Settings away from the defaults, so that each reset asserted below is seen to change
        ' something.
        NewInstrument("Unit=1;Rounding=4;InverseStaff=2")
        WithMainForm(Sub(Form)
                         Connect(Form)
                         Form.cmdNextInstrument.PerformClick()
                         ' The four identity boxes are joined so that one comparison proves all of
                         ' them empty.
                         Assert.Equal("", Form.txtSerialNo.Text & Form.txtProductType.Text & Form.txtProductName.Text & Form.txtFirmwareVer.Text)
                         Assert.Equal(0, Form.FontView.Nodes.Count + Form.LayoutView.Nodes.Count)
                         Assert.True(Form._optUnit_0.Checked)
                         ' -1 means no entry is selected at all, not the first entry.
                         Assert.Equal({-1, -1, -1}, {Form.cboLanguageSelect.SelectedIndex, Form.cboRounding.SelectedIndex, Form.cboStaffPosition.SelectedIndex})
                         Assert.Equal("1", Form.txtAverageNo.Text)
                         ' USBConnect falls back to 0 along with the controls.
                         Assert.Equal(0, USBConnect)
                     End Sub)
    End Sub

    <Fact>
    Public Sub JapaneseOnlyTakesMetres()
        Dim Instrument As String = NewInstrument()
        WithMainForm(Sub(Form)
                         Connect(Form)
                         ' Japanese allows only metres, so unit 1 with Japanese must raise the
                         ' warning, switch to unit option 0 and still complete the update with
                         ' Unit=0 and Language=12.
                         Form._optUnit_1.Checked = True
                         Form.cboLanguageSelect.SelectedIndex = Form.cboLanguageSelect.FindStringExact("Japanese")
                         Call New Script().Answer("For Japanese Unit Setting can only be [m]").Answer(Completed).Run(AddressOf Form.cmdUpdateInstrument.PerformClick)
                         Assert.True(Form._optUnit_0.Checked)
                         Assert.Contains("Unit=0", Saved(Instrument))
                         Assert.Contains("Language=12", Saved(Instrument))
                     End Sub)
    End Sub

    <Fact>
    Public Sub AverageMustBeANumberFrom1To99()
        Dim Instrument As String = NewInstrument()
        WithMainForm(Sub(Form)
                         Connect(Form)
                         Form.txtAverageNo.Text = "100"
                         ' Both 100, one past the range, and a non-number raise their warning
                         ' while the update still completes; the stored AverageNr=3 shows that
                         ' neither typed value was sent.
                         Call New Script().Answer("Number of Measurements per Point should be in range [1,99]").Answer(Completed).Run(AddressOf Form.cmdUpdateInstrument.PerformClick)
                         Form.txtAverageNo.Text = "x"
                         Call New Script().Answer("Actual Value is not a number!").Answer(Completed).Run(AddressOf Form.cmdUpdateInstrument.PerformClick)
                         Assert.Contains("AverageNr=3", Saved(Instrument))
                     End Sub)
    End Sub

    <Fact>
    Public Sub UpdateWithoutAnInstrumentSendsNothing()
        Dim Instrument As String = NewInstrument()
        Dim Before As String = Saved(Instrument)
        WithMainForm(Sub(Form)
                         Connect(Form)
                         ' Without a connected instrument the update shows the failure message,
                         ' and the stored settings are compared with their state from before the
                         ' form opened.
                         Form.cmdNextInstrument.PerformClick()
                         ' A unit change is made so that any write would make the file differ from
                         ' Before.
                         Form._optUnit_3.Checked = True
                         Call New Script().Answer("Communication with Instrument not successfull").Run(AddressOf Form.cmdUpdateInstrument.PerformClick)
                         Assert.Equal(Before, Saved(Instrument))
                     End Sub)
    End Sub
End Class
