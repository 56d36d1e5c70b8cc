' Sends instrument settings over USB and records each outcome. Every setting handler checks the
' USBConnect flag, validates its control's value, calls the matching USBSet function and appends a
' success or failure line to the shared strUpdate text, which is mirrored into rtbUpdate. The
' update button clears that log, chains units, language, staff position, rounding, averaging and
' contrast, and then asks the instrument to save. The next-instrument button reconnects and resets
' the controls to defaults. A separate routine writes the serial number, product and firmware
' fields to a timestamped text file.
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Partial Friend Class frmMain
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Has no Handles clause; cmdUpdateInstrument_Click calls it when a language is selected. It
    ''' maps the shown language name to a device index through the LanguageSelection table.
    ''' </summary>
    Private Sub cmdLanguageSelect_Click()
        Dim i As Short
        Dim intNewLan As Integer
        Dim strNewLan As String
        Dim intErg As Integer
        If USBConnect = False Then
            Call Errorhandler(21, "")
            Exit Sub
        End If
        strNewLan = cboLanguageSelect.GetItemText(cboLanguageSelect.SelectedItem)
        For i = 0 To cboLanguageSelect.Items.Count
            If LanguageSelection(i).strLanguage = strNewLan Then
                intNewLan = LanguageSelection(i).intIndex
                ' Pushing i past Items.Count ends the loop at the first matching entry.
                i = cboLanguageSelect.Items.Count + 1
            End If
        Next
        ' Valid device language indexes run from 1 to 29. intNewLan is also still 0 when no table
        ' entry matched, so that case is rejected here with error 45.
        If intNewLan < 1 Or intNewLan > 29 Then
            Call Errorhandler(45, "")
            Exit Sub
        End If
        ' DoEvents lets the form process pending messages, such as repainting the log, before the
        ' USB call.
        System.Windows.Forms.Application.DoEvents()
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        intErg = USBSetLanguage(intNewLan)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        ' A nonzero return from a USBSet call counts as failure throughout this file. The failure
        ' is only logged, so a calling sequence continues with its next step.
        If intErg <> 0 Then
            strUpdate = strUpdate & "Language Update Failed" & vbCrLf
            rtbUpdate.Text = strUpdate
            Exit Sub
        End If
        strUpdate = strUpdate & "Language Update set" & vbCrLf
        rtbUpdate.Text = strUpdate
    End Sub


    ''' <summary>
    ''' Runs mnuUSBConnect_Click with argument 1 while FraVis is 1, then resets FraVis. It then
    ''' returns the controls to defaults: no language, rounding or staff selection, unit option 0,
    ''' average 1 and an empty log.
    ''' </summary>
    Private Sub cmdNextInstrument_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNextInstrument.Click
        FraVis = 1
        Call mnuUSBConnect_Click(1)
        FraVis = 0
        InstrPlus = 0
        cboLanguageSelect.SelectedIndex = -1
        cboRounding.SelectedIndex = -1
        cboStaffPosition.SelectedIndex = -1
        optUnit(0).Checked = True
        txtAverageNo.Text = 1
        rtbUpdate.Text = ""
    End Sub

    ''' <summary>
    ''' Exits without writing when gstrSerNo is empty. The file name uses the current time only to
    ''' the second, so two calls in the same second give the same name, and opening it for Output
    ''' replaces the earlier file.
    ''' </summary>
    Private Sub WriteToFile()
        Dim strFileName As String
        Dim I As Short
        Dim strRes As Object ' Variant
        If gstrSerNo = "" Then Exit Sub
        On Error GoTo errhandler
        strRes = Dir(My.Application.Info.DirectoryPath & "\results", FileAttribute.Directory)
        ' A result shorter than 4 characters means Dir found no results folder, so the folder is
        ' created before writing.
        If Len(Trim(strRes)) < 4 Then
            MkDir(My.Application.Info.DirectoryPath & "\results")
        End If
        strFileName = My.Application.Info.DirectoryPath & "\results\" & Trim(gstrSerNo) & "_" & VB6.Format(Now, "yymmdd_hhmmss") & ".txt"
        I = FreeFile()
        FileOpen(I, strFileName, OpenMode.Output)
        ' TAB(30) starts each value at column 30, so labels and values line up.
        PrintLine(I, "Serial_Number", TAB(30), gstrSerNo)
        PrintLine(I, "Date_Time", TAB(30), VB6.Format(Now, "yyyymmdd_hh:mm:ss"))
        PrintLine(I, "Product_Type", TAB(30), gstrProdType)
        PrintLine(I, "Product_Name", TAB(30), gstrProdName)
        PrintLine(I, "Firmware_Version", TAB(30), gstrFWversion)
        FileClose(I)
        Exit Sub
errhandler:
        If I > 0 Then FileClose(I)
        MsgBox(Err.Description)
    End Sub

    Private Sub cmdSetAverage_Click()
        Dim intAver As Integer
        Dim intErg As Integer
        If USBConnect = False Then
            Call Errorhandler(21, "")
            Exit Sub
        End If
        ' IsNumeric accepts decimals and CInt then rounds them, so an entry of 3.7 is sent as 4.
        ' Entries of 0, or 100 and above, fail the range check with error 47.
        If Not IsNumeric(txtAverageNo.Text) Then
            Call Errorhandler(9, "")
            Exit Sub
        End If
        intAver = CInt(txtAverageNo.Text)
        If intAver < 1 Or intAver > 99 Then
            Call Errorhandler(47, "")
            Exit Sub
        End If
        System.Windows.Forms.Application.DoEvents()
        intErg = USBSetAverageNr(intAver)
        If intErg <> 0 Then
            strUpdate = strUpdate & "Average Update Failed" & vbCrLf
            rtbUpdate.Text = strUpdate
            Exit Sub
        End If
        strUpdate = strUpdate & "Average Update set" & vbCrLf
        rtbUpdate.Text = strUpdate
    End Sub

    Private Sub cmdStaffPosition_Click()
        Dim intStaff As Integer
        Dim intErg As Integer
        If USBConnect = False Then
            Call Errorhandler(21, "")
            Exit Sub
        End If
        ' The selection index itself is the value sent, so the list order is the device's staff
        ' code order 0 to 2. With nothing selected the index is -1, which raises error 46.
        intStaff = cboStaffPosition.SelectedIndex
        If intStaff < 0 Or intStaff > 2 Then
            Call Errorhandler(46, "")
            Exit Sub
        End If
        System.Windows.Forms.Application.DoEvents()
        intErg = USBSetInverseStaff(intStaff)
        If intErg <> 0 Then
            strUpdate = strUpdate & "Staff Update Failed" & vbCrLf
            rtbUpdate.Text = strUpdate
            Exit Sub
        End If
        strUpdate = strUpdate & "Staff Position set" & vbCrLf
        rtbUpdate.Text = strUpdate
    End Sub

    Private Sub cmdContrast_Click()
        Dim intContr As Integer
        Dim intErg As Integer
        If USBConnect = False Then
            Call Errorhandler(21, "")
            Exit Sub
        End If
        ' The chosen item's text is converted implicitly to Integer, so list entries must be whole
        ' numbers. Values outside 10 to 90 raise error 56.
        intContr = VB6.GetItemString(cboContrast, cboContrast.SelectedIndex)
        If intContr < 10 Or intContr > 90 Then
            Call Errorhandler(56, "")
            Exit Sub
        End If
        System.Windows.Forms.Application.DoEvents()
        intErg = USBSetContrast(intContr)
        If intErg <> 0 Then
            strUpdate = strUpdate & "Display Contrast Failed" & vbCrLf
            rtbUpdate.Text = strUpdate
            Exit Sub
        End If
        strUpdate = strUpdate & "Display Contrast set" & vbCrLf
        rtbUpdate.Text = strUpdate
    End Sub

    ''' <summary>
    ''' Sends the whole configuration in a fixed order and stops early only if setting units or
    ''' rounding fails. The language, staff, average and contrast steps report their own failures,
    ''' and the sequence still reaches the save.
    ''' </summary>
    Private Sub cmdUpdateInstrument_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdUpdateInstrument.Click
        Dim intUnits As Integer
        Dim y As Object ' Variant
        Dim intErg As Integer
        Dim strLanSel As String
        rtbUpdate.Text = ""
        strUpdate = ""
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

        ' Takes the index of the checked unit option among the four. If none is checked, intUnits
        ' stays 0.
        For y = 0 To 3
            If optUnit(y).Checked = True Then intUnits = y
        Next
        ' CStr, as Mono's GetItemText raises where no language is selected.
        strLanSel = CStr(cboLanguageSelect.SelectedItem)
        ' Japanese allows only unit 0, so any other choice is forced back to option 0 and error 55
        ' is reported before sending.
        If strLanSel = "Japanese" Then
            If intUnits <> 0 Then
                intUnits = 0
                optUnit(0).Checked = True
                Call Errorhandler(55, "")
            End If
        End If
        intErg = USBSetUnit(intUnits)
        ' The wait cursor is restored here because the method exits before the save step.
        If intErg <> 0 Then
            Call Errorhandler(50, "")
            Me.Cursor = System.Windows.Forms.Cursors.Default
            Exit Sub
        Else
            strUpdate = strUpdate & "Units set" & vbCrLf
            rtbUpdate.Text = strUpdate
            If cboLanguageSelect.SelectedIndex >= 0 Then
                strUpdate = strUpdate & "Setting Language" & vbCrLf
                rtbUpdate.Text = strUpdate
                Call cmdLanguageSelect_Click()
            End If
            If cboStaffPosition.SelectedIndex >= 0 Then Call cmdStaffPosition_Click()
        End If
        System.Windows.Forms.Application.DoEvents()
        ' Rounding index 1 is sent as code 4. Index 0 and no selection (-1) are both sent as 3, so
        ' rounding is written on every update.
        intUnits = cboRounding.SelectedIndex
        If intUnits = 1 Then
            intUnits = 4
        Else
            intUnits = 3
        End If
        intErg = USBSetRounding(intUnits)
        If intErg <> 0 Then
            Call Errorhandler(50, "")
            Me.Cursor = System.Windows.Forms.Cursors.Default
            Exit Sub
        Else
            strUpdate = strUpdate & "Rounding set" & vbCrLf
            rtbUpdate.Text = strUpdate
            ' The average is sent unconditionally, so an invalid average entry reports its error
            ' while the sequence goes on to contrast and saving.
            Call cmdSetAverage_Click()
            If cboContrast.SelectedIndex >= 0 Then Call cmdContrast_Click()

            strUpdate = strUpdate & "Saving Setings" & vbCrLf
            rtbUpdate.Text = strUpdate
            System.Windows.Forms.Application.DoEvents()
            intErg = USBSaveSettings()
            Me.Cursor = System.Windows.Forms.Cursors.Default
            ' A save result of 0 selects message 51, and any other value selects message 52.
            If intErg = 0 Then
                Call Errorhandler(51, "")
            Else
                Call Errorhandler(52, "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' After connecting through mnuUSBConnect_Click with argument 0, runs the Enter handlers of
    ''' FontView and LayoutView directly with fresh EventArgs, as if each view had been entered.
    ''' </summary>
    Private Sub cmdUSBConnect_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdUSBConnect.Click
        Call mnuUSBConnect_Click(0)
        Call FontView_Enter(FontView, New System.EventArgs())
        Call LayoutView_Enter(LayoutView, New System.EventArgs())
    End Sub

End Class
