Imports System.IO
Imports System.Windows.Forms
Imports Data_Loader
Imports Xunit

Public Class ExportTests
    ''' <summary>
    ''' Tab-separated records: point ID, date, staff and distance in mm, orientation code, time,
    ''' mode code, flag, and elevation and design in mm. Going by the expected rows, orientations 0,
    ''' 1 and 2 read Auto, Inverted and Upright, while modes 3, 55, 102 and 103 read Target,
    ''' BFFB-Mean, CF-D.Elv and CF.
    ''' </summary>
    Private Shared ReadOnly Records() As String = {
        "R1	15.12.2026	1500	20000	2	10:00	2	1	100000	0",
        "T1	15.12.2026	1200	18000	1	10:01	3	0	100300	0",
        "B2	15.12.2026	1500	20000	2	10:02	51	1	100000	0",
        "F2	15.12.2026	1200	20100	2	10:03	52	1	100300	0",
        "F2	15.12.2026	1210	20100	2	10:04	53	1	100290	0",
        "B2	15.12.2026	1510	20000	2	10:05	54	1	99990	0",
        "M2	15.12.2026	0	0	2	10:06	55	1	100300	0",
        "C0	15.12.2026	1500	10000	0	10:07	101	1	100000	100000",
        "C1	15.12.2026	1700	11000	0	10:08	102	0	100200	99800",
        "C2	15.12.2026	1400	12000	0	10:09	103	0	99700	99800"}

    ''' <summary>
    ''' The rows of the report that Excel, as its stand-in, wrote for the sheet whose name starts so.
    ''' </summary>
    Private Shared Function Sheet(ByVal Name As String) As String()
        ' The name is matched as a prefix, and Single throws unless exactly one such report
        ' exists; deleting the report once it is read keeps the next test's search to its own
        ' report.
        Dim Report As String = Directory.GetFiles(Data_Loader.My.MyProject.Application.Info.DirectoryPath, Name & "*.txt").Single()
        Dim Rows() As String = File.ReadAllLines(Report)
        File.Delete(Report)
        Return Rows
    End Function

    <Fact>
    Public Sub ExcelDataListingInMetres()
        NewInstrument("Unit=0", Records)
        WithMainForm(Sub(Form)
                         Connect(Form)
                         Form.cmdDataTransfer.PerformClick()
                         Dim Rows() As String = Sheet("Data-Report")
                         ' Each sheet is written as wide as its widest row, so short title rows
                         ' end in tabs and are trimmed before comparing.
                         Assert.Equal("Sprinter	Data	Listing	Report", Rows(0).TrimEnd(CChar(vbTab)))
                         Assert.Equal("Pt-ID	Date	Staff	Distance	Orientation	Time	Mode	Flag	Elevation	Design	Cut	Fill	Delta Height dH", Rows(2))
                         ' Unit=0 puts [m] under every length column; the empty cells are the
                         ' point ID, date, orientation, time, mode and flag columns.
                         Assert.Equal("		 [m]	 [m]					 [m]	 [m]	 [m]	 [m]	 [m]", Rows(3))
                         Assert.Equal("Ht-Delta", Rows(4).TrimEnd(CChar(vbTab)))
                         ' T1 worked through: staff 1200 mm gives 1.2, distance 18000 gives 18,
                         ' elevation 100300 gives 100.3, and design 0 leaves Design, Cut and Fill
                         ' empty. Its dH of 0.3 agrees with R1's staff of 1500 less T1's 1200.
                         Assert.Equal("T1	15.12.2026	1.2	18	Inverted	10:01	Target	0	100.3				0.3", Rows(6))
                         Assert.Equal("BFFB", Rows(7).TrimEnd(CChar(vbTab)))
                         ' M2's staff and distance of zero print as empty cells. Its dH of 0.3
                         ' agrees with the mean backsight, (1500+1510)/2 = 1505, less the mean
                         ' foresight, (1200+1210)/2 = 1205.
                         Assert.Equal("M2	15.12.2026			Upright	10:06	BFFB-Mean	1	100.3				0.3", Rows(12))
                         ' Elevation above design is Cut: 100.2 − 99.8 gives 0.4. Below design, as
                         ' for C2 with 99.7 − 99.8, the 0.1 goes to Fill.
                         Assert.Equal("C1	15.12.2026	1.7	11	Auto	10:08	CF-D.Elv	0	100.2	99.8	0.4		", Rows(16))
                         Assert.Equal("C2	15.12.2026	1.4	12	Auto	10:09	CF	0	99.7	99.8		0.1	", Rows(18))
                     End Sub)
    End Sub

    <Fact>
    Public Sub AsciiDataListingInFeetAndSixteenths()
        ' Unit=3 writes lengths as feet*inches*sixteenths. T3's distance of 304.5 mm is 11.99 in,
        ' whose 15.8 sixteenths round to 16 and carry through 12 in into a whole foot. T3's dH
        ' agrees with R3's staff of 1500 less T3's 1800, even though its elevation lies 300 mm
        ' above R3's.
        NewInstrument("Unit=3", Records.Concat({
            "R3	15.12.2026	1500	20000	2	10:10	2	1	100000	0",
            "T3	15.12.2026	1800	304.5	1	10:11	3	0	100300	0"}).ToArray())
        Dim Report As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".txt")
        ' A longer file of the name the user picks is replaced, not overwritten in part.
        File.WriteAllText(Report, New String("x"c, 5000))
        WithMainForm(Sub(Form)
                         Connect(Form)
                         ' Cancelling the file dialog writes nothing to the export log box.
                         Call New Script().Dialog("Open", Sub(Dialog) ClickButton(Dialog, "Cancel")).Run(AddressOf Form.cmdAsciiExport.PerformClick)
                         Assert.Equal("", Form.rtbDataExport.Text)
                         Call New Script().Dialog("Open", Sub(Dialog)
                                                              ' The file name box is picked out by its proposed
                                                              ' name, which starts with ASCII_, and is given the
                                                              ' full path of the prepared file.
                                                              Dialog.Controls.OfType(Of ComboBox).First(Function(Box) Box.Text.StartsWith("ASCII_")).Text = Report
                                                              ClickButton(Dialog, "Open")
                                                          End Sub).Run(AddressOf Form.cmdAsciiExport.PerformClick)
                     End Sub)
        Dim Rows() As String = File.ReadAllLines(Report)
        Assert.StartsWith("Sprinter: Ascii Data Report, ", Rows(0))
        Assert.Equal("Pt-ID	Date	Staff	Distance	Orientation	Time	Mode	Flag	Elevation	Design	Cut	Fill	Delta Height dH", Rows(2))
        Assert.Equal("		 [us. ft 1/16]	 [us. ft 1/16]					 [us. ft 1/16]	 [us. ft 1/16]	 [us. ft 1/16]	 [us. ft 1/16]	 [us. ft 1/16]", Rows(3))
        Assert.Equal("Ht-Delta", Rows(4))
        ' 1200 mm is 3.937 ft, which is 3 ft 11.24 in; 0.24 in is 3.9 sixteenths, rounded to 4,
        ' giving 3*11*04. Unlike the Excel listing, the data rows here end in a tab.
        Assert.Equal("T1	15.12.2026	3*11*04	59*00*11	Inverted	10:01	Target	0	329*00*13				0*11*13	", Rows(6))
        Assert.Equal("M2	15.12.2026			Upright	10:06	BFFB-Mean	1	329*00*13				0*11*13	", Rows(12))
        Assert.Equal("C1	15.12.2026	5*06*15	36*01*01	Auto	10:08	CF-D.Elv	0	328*08*14	327*05*02	1*03*12			", Rows(16))
        Assert.Equal("C2	15.12.2026	4*07*02	39*04*07	Auto	10:09	CF	0	327*01*03	327*05*02		0*03*15		", Rows(18))
        ' A distance just under one foot rounds up to 1 ft, and a height difference of -300 mm keeps its sign.
        Assert.Equal("T3	15.12.2026	5*10*14	1*00*00	Inverted	10:11	Target	0	329*00*13				-0*11*13	", Rows.Last())
    End Sub

    <Fact>
    Public Sub FieldBookPutsEachReadingInItsColumn()
        ' P1, with mode 2, is left out of the field book; modes 41 and 61 fill Backsight, 42 and
        ' 62 fill Foresight, and 63 fills Intermediate.
        NewInstrument("Unit=1", {
            "P1	15.12.2026	1523	25340	2	10:00	2	0	100000	0",
            "B1	15.12.2026	1500	20000	2	10:01	41	1	100000	0",
            "F1	15.12.2026	1210	20500	2	10:02	42	1	100290	0",
            "B3	15.12.2026	1500	15000	2	10:03	61	1	100000	0",
            "I3	15.12.2026	1400	12000	2	10:04	63	1	100100	0",
            "F3	15.12.2026	1300	16000	2	10:05	62	1	100200	0"})
        WithMainForm(Sub(Form)
                         Connect(Form)
                         Form.Command1.PerformClick()
                         Dim Rows() As String = Sheet("Field-Book")
                         ' Unit=1 gives international feet at three decimals with trailing zeros
                         ' dropped: 1500 mm gives 4.921, 1210 mm gives 3.97 (3.9698) and 100000 mm
                         ' gives 328.084. The rows are compared whole, padding of the title rows
                         ' included.
                         Assert.Equal(
                             {"Sprinter	Field	Book				",
                              "						",
                              "Pt-ID	Date	Backsight	Intermediate	Foresight	Distance	Elevation",
                              "		 [int. ft]	 [int. ft]	 [int. ft]	 [int. ft]	 [int. ft]",
                              "B1	15.12.2026	4.921			65.617	328.084",
                              "F1	15.12.2026			3.97	67.257	329.035",
                              "B3	15.12.2026	4.921			49.213	328.084",
                              "I3	15.12.2026		4.593		39.37	328.412",
                              "F3	15.12.2026			4.265	52.493	328.74"}, Rows)
                     End Sub)
    End Sub

    <Fact>
    Public Sub ReportsNeedAnInstrumentAndItsMeasurementFile()
        NewInstrument()
        WithMainForm(Sub(Form)
                         Connect(Form)
                         ' With no records given, each report shows the no-data warning and logs a
                         ' cancel; the ASCII export asks for its file before that warning, so its
                         ' script handles the dialog first.
                         For Each Report As Button In {Form.cmdDataTransfer, Form.Command1, Form.cmdAsciiExport}
                             Dim Steps As New Script()
                             If Report Is Form.cmdAsciiExport Then Steps.Dialog("Open", Sub(Dialog) ClickButton(Dialog, "Open"))
                             Steps.Answer("No Data Available to export").Run(AddressOf Report.PerformClick)
                             Assert.Contains("Data export cancelled", Form.rtbDataExport.Text)
                         Next Report
                         Form.cmdNextInstrument.PerformClick()
                         ' After Next Instrument every report stops at the connection check, and
                         ' no script step for a file dialog is needed.
                         For Each Report As Button In {Form.cmdDataTransfer, Form.Command1, Form.cmdAsciiExport}
                             Call New Script().Answer("USB Connection not valid").Run(AddressOf Report.PerformClick)
                         Next Report
                     End Sub)
    End Sub
End Class
