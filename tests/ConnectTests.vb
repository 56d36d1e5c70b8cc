Imports Data_Loader
Imports Xunit

''' <summary>
''' The string given to NewInstrument sets instrument keys, separated by semicolons; keys left out
''' keep the sample values asserted below, such as serial 12345678, type Variant, name Sprinter150
''' and firmware P02.05.03.
''' </summary>
Public Class ConnectTests
    <Fact>
    Public Sub StartFillsTheLanguageTable()
        WithMainForm(Sub(Form)
                         ' The table counts from 1, and its positions are the Language values
                         ' stored on the instrument: in the other tests 2 is German, 3 is French
                         ' and 12 is Japanese.
                         Assert.Equal("English", LanguageSelection(1).strLanguage)
                         Assert.Equal("Japanese", LanguageSelection(12).strLanguage)
                         Assert.Equal(29, LanguageSelection(29).intIndex)
                     End Sub)
    End Sub

    <Fact>
    Public Sub ConnectShowsIdentitySettingsAndVersions()
        ' Each key lands in a control: Rounding=4 selects rounding entry 1, InverseStaff=2 selects
        ' staff entry 2 and Language=3 selects French.
        NewInstrument("Unit=3;Rounding=4;AverageNr=12;InverseStaff=2;Language=3;Contrast=70")
        WithMainForm(Sub(Form)
                         Connect(Form)
                         Assert.Equal("12345678", Form.txtSerialNo.Text)
                         Assert.Equal("Variant", Form.txtProductType.Text)
                         Assert.Equal("Sprinter150", Form.txtProductName.Text)
                         Assert.Equal("P02.05.03", Form.txtFirmwareVer.Text)
                         Assert.True(Form._optUnit_3.Checked)
                         Assert.Equal(1, Form.cboRounding.SelectedIndex)
                         Assert.Equal("12", Form.txtAverageNo.Text)
                         Assert.Equal(2, Form.cboStaffPosition.SelectedIndex)
                         Assert.Equal("French", Form.cboLanguageSelect.Text)
                         Assert.Equal("70", Form.cboContrast.Text)
                         Assert.True(Form.fraDataExport.Visible)
                         Assert.Equal("Font Page Standard", Form.FontView.Nodes(0).Text)
                         ' Under each tree's top node, the first child is the file version and the
                         ' fifth is the manufacturer.
                         Assert.Equal("File Vers: 01.10", Form.FontView.Nodes(0).Nodes(0).Text)
                         Assert.Equal("Manufact.: Sample Maker", Form.FontView.Nodes(0).Nodes(4).Text)
                         Assert.Equal("Layout Standard", Form.LayoutView.Nodes(0).Text)
                         Assert.Equal("File Type: LAYOUT", Form.LayoutView.Nodes(0).Nodes(1).Text)
                     End Sub)
    End Sub

    <Fact>
    Public Sub ContrastOffTheListStillLoadsTheVersions()
        ' 55 is not among the contrast entries, yet both trees must still fill, so connecting goes
        ' on past a value it cannot show.
        NewInstrument("Contrast=55")
        WithMainForm(Sub(Form)
                         Connect(Form)
                         Assert.Equal("Font Page Standard", Form.FontView.Nodes(0).Text)
                         Assert.Equal("Layout Standard", Form.LayoutView.Nodes(0).Text)
                     End Sub)
    End Sub

    <Fact>
    Public Sub InstrumentWithoutASerialGetsTheLastIdentityBack()
        Dim Instrument As String = NewInstrument("ProductName=Sprinter50")
        WithMainForm(Sub(Form)
                         Connect(Form)
                         ' Serial, type and name are cut out of the stored file; the second
                         ' Connect must write back the ones it read the first time, as the first
                         ' three lines.
                         IO.File.WriteAllText(IO.Path.Combine(Instrument, "INSTRUMENT.INI"), Saved(Instrument).Replace("12345678", "").Replace("Variant", "").Replace("Sprinter50", ""))
                         Connect(Form)
                         Assert.StartsWith("SerialNo=12345678" & vbLf & "ProductType=Variant" & vbLf & "ProductName=Sprinter50" & vbLf, Saved(Instrument))
                     End Sub)
    End Sub

    <Fact>
    Public Sub ConnectWithoutAnInstrumentFails()
        ' Points the instrument folder at a path that holds no instrument, so the connection fails
        ' with the message below.
        Environment.SetEnvironmentVariable("INSTRUMENT_DIR", IO.Path.Combine(IO.Path.GetTempPath(), "no-instrument"))
        WithMainForm(Sub(Form)
                         Connect(Form, "USB Connection Failed!")
                         Assert.Equal("", Form.txtSerialNo.Text)
                     End Sub)
    End Sub

    <Fact>
    Public Sub InstrumentWithoutCockpitGetsMessage49()
        NewInstrument("ProductName=Sprinter100")
        WithMainForm(Sub(Form)
                         ' Sprinter100 is not among the names in the message, yet its name and
                         ' font tree still load, and the language frame is disabled.
                         Connect(Form, "Instrument is not a Sprinter 50/Sprinter150/Sprinter250")
                         Assert.Equal("Sprinter100", Form.txtProductName.Text)
                         Assert.False(Form.fraMultiLanguage.Enabled)
                         Assert.Equal("Font Page Standard", Form.FontView.Nodes(0).Text)
                     End Sub)
    End Sub

    <Fact>
    Public Sub CancelAtThePromptConnectsNothing()
        NewInstrument()
        WithMainForm(Sub(Form)
                         ' Cancel at the cable prompt leaves the form unconnected: there is no
                         ' serial and USBConnect stays 0.
                         Call New Script().Answer("Connect USB Cable", "Cancel").Run(AddressOf Form.cmdUSBConnect.PerformClick)
                         Assert.Equal("", Form.txtSerialNo.Text)
                         Assert.Equal(0, USBConnect)
                     End Sub)
    End Sub
End Class
